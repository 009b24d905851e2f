Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports Welravia.Library.Plugin

Public MustInherit Class CPWebPluginBase
    Implements IPlugin


#Region "Propiedades"

    ''' <summary>
    ''' Descripción por defecto
    ''' </summary>
    Private m_Description As String = ""

    ''' <summary>
    ''' Nombre por defecto
    ''' </summary>
    Private m_Name As String = ""

    ''' <summary>
    '''  Identificador único del plugin
    ''' Este valor sera guardado en el proyecto para saber que plugins utiliza.
    ''' </summary>
    Private m_UniqueID As String = System.Guid.NewGuid.ToString

    ''' <summary>
    ''' Versión
    ''' </summary>
    Private m_Version As String = "0.0.1"

#End Region


#Region "Métodos obligatorios"

    Public Function GetDescription() As String Implements IPlugin.GetDescription
        Return m_Description
    End Function

    Public Function GetName() As String Implements IPlugin.GetName
        Return m_Name
    End Function

    ''' <summary>
    ''' A new GUID is created for each instance, so two instances of one plugin report different
    ''' ids.
    ''' </summary>
    Public Function GetUniqueID() As String Implements IPlugin.GetUniqueID
        Return m_UniqueID
    End Function

    Public Function GetVersion() As String Implements IPlugin.GetVersion
        Return m_Version
    End Function

    ''' <summary>
    ''' Only hosts that report CampusWeb are accepted, and a Nothing host throws
    ''' NullReferenceException.
    ''' </summary>
    Public Function SupportsPluginHost(host As IPluginHost) As Boolean Implements IPlugin.SupportsPluginHost
        Return host.HostType() = enPluginHostType.CampusWeb
    End Function

#End Region

#Region "Niveles de datos"

    Public Sub LoadDataFromForm(ByVal form As HtmlForm)

    End Sub

    ''' <summary>
    ''' Derived plugins must supply Settings, since this base class keeps no value for it.
    ''' </summary>
    Public MustOverride Property Settings As String Implements IPlugin.Settings

#End Region

End Class
