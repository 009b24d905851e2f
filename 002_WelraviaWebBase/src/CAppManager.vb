' Reads application settings from the configuration file and exposes them as typed, shared values.
' Nothing is cached, so each property read goes back to AppSettings. DebugUserID adds a per-area
' override on top of a base setting and picks that override from the current request URL.
Imports System.Configuration
Imports Welravia.Library.Utils
Imports Welravia.Web.Utils

Public Class CAppManager

    Public Shared ReadOnly Property DebugUserID As Integer
        Get
            ' The base DebugUserID setting, read with 0 as the fallback, controls everything
            ' below: a value of 0 or less is returned unchanged and no override is looked up.
            Dim intDebugTestUserID As Integer = CLibraryUtils.ForceInt(ConfigurationManager.AppSettings("DebugUserID"), 0)
            If intDebugTestUserID > 0 Then
                If CLibraryUtils.ForceBool(ConfigurationManager.AppSettings("IsLiveSite"), True) = False Then
                    ' If the request cannot be read, for example when there is no current
                    ' HttpContext, the exception is swallowed and the base value is kept.
                    Try
                        With System.Web.HttpContext.Current.Request
                            ' Only the first matching segment counts, so a URL such as
                            ' "/FD-MRS/x.aspx" reads DebugUserID_MRS. Each override is read with
                            ' the base value as its fallback.
                            If .RawUrl.Contains("/FD-HCDM/") Then
                                intDebugTestUserID = CLibraryUtils.ForceInt(ConfigurationManager.AppSettings("DebugUserID_HCDM"), intDebugTestUserID)
                            ElseIf .RawUrl.Contains("/FD-MRS/") Then
                                intDebugTestUserID = CLibraryUtils.ForceInt(ConfigurationManager.AppSettings("DebugUserID_MRS"), intDebugTestUserID)
                            ElseIf .RawUrl.Contains("/FD-CYNODEX/") Then
                                intDebugTestUserID = CLibraryUtils.ForceInt(ConfigurationManager.AppSettings("DebugUserID_CYNODEX"), intDebugTestUserID)
                            ElseIf .RawUrl.Contains("/FD-ADMIN/") Then
                                intDebugTestUserID = CLibraryUtils.ForceInt(ConfigurationManager.AppSettings("DebugUserID_ADMIN"), intDebugTestUserID)
                            End If
                        End With
                    Catch ex As Exception

                    End Try
                End If
            End If
            Return intDebugTestUserID
        End Get
    End Property

    Public Shared ReadOnly Property FilePathBase As String
        Get
            Return ConfigurationManager.AppSettings("FilePath")
        End Get
    End Property

    Public Shared ReadOnly Property MaxRequestLength As Int64
        Get
            Return CLibraryUtils.ForceLng(ConfigurationManager.AppSettings("MaxRequestLength"), 0)
        End Get
    End Property

End Class
