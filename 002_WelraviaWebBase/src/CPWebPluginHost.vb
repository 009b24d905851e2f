Imports Welravia.Library.Plugin

Public Class CPWebPluginHost
    Implements IPluginHost

    Private m_Description As String = ""

    ''' <summary>
    '''  Identificador único del plugin
    ''' Este valor sera guardado en el proyecto para saber que plugins utiliza.
    ''' </summary>
    Private m_UniqueID As String = System.Guid.NewGuid.ToString

    ''' <summary>
    ''' Versión
    ''' </summary>
    Private m_Version As String = "0.0.1"
    ''' <summary>
    ''' This fixed CampusWeb type is the one CPWebPluginBase.SupportsPluginHost accepts, so every
    ''' plugin built on that base supports this host.
    ''' </summary>
    Private m_HostType As enPluginHostType = enPluginHostType.CampusWeb


    Public Function GetDescription() As String Implements IPluginHost.GetDescription
        Return m_Description
    End Function

    ''' <summary>
    ''' A new GUID is created for each host instance.
    ''' </summary>
    Public Function GetUniqueID() As String Implements IPluginHost.GetUniqueID
        Return m_UniqueID
    End Function

    Public Function GetVersion() As String Implements IPluginHost.GetVersion
        Return m_Version
    End Function

    Public Function HostType() As enPluginHostType Implements IPluginHost.HostType
        Return m_HostType
    End Function
End Class
