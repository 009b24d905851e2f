' Builds the browser window title for master pages from title fields on the content page, which
' must derive from CBasePage for the cast in Page to succeed.
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports Welravia.Library.Utils

Public Class CBaseMasterPage
    Inherits MasterPage

    Public ReadOnly Property Page As CBasePage
        Get
            Return CType(MyBase.Page, CBasePage)
        End Get
    End Property


    Protected Function GetWindowTitle() As String
        ' A non-empty WindowTitle replaces the PageTitle/SubTitle pair. For example, "App" with
        ' "Users" and "Edit" gives "App : Users - Edit".
        If CLibraryUtils.ForceString(Page.WindowTitle).Length = 0 Then
            Return ConfigurationManager.AppSettings("AppName") & " : " & Page.PageTitle & CStr(IIf(CLibraryUtils.ForceString(Page.SubTitle).Length > 0, " - " & CLibraryUtils.ForceString(Page.SubTitle), ""))
        Else
            Return ConfigurationManager.AppSettings("AppName") & " : " & Page.WindowTitle
        End If
    End Function

End Class
