' Gives user controls typed access to their hosting page as a CBasePage, so derived controls use
' its members without casting.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Welravia.Library.Components
Imports Welravia.Library.ErrorManager
Imports Welravia.Library.Utils

Public Class CBaseUserControl
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Referencia a la página utilizada
    ''' </summary>
    Public Shadows ReadOnly Property Page As CBasePage
        Get
            ' CType throws InvalidCastException if the hosting page does not derive from
            ' CBasePage.
            Return CType(MyBase.Page, CBasePage)
        End Get
    End Property

End Class
