Imports Welravia.Library.Utils

''' <summary>
''' Tells phones and tablets apart from the request's user agent.
''' </summary>
Public Class CBasePageBrowserDetect
    Inherits System.Web.UI.Page

    Private ReadOnly Property UserAgentLower As String
        Get
            Return CLibraryUtils.ForceString(System.Web.HttpContext.Current.Request.UserAgent).ToLowerInvariant()
        End Get
    End Property

    ''' <summary>
    ''' iPad, Kindle and Silk, PlayBook, Android without "mobile", and agents that say "tablet".
    ''' </summary>
    Public Function DetectTierTablet() As Boolean
        Dim agent As String = UserAgentLower
        For Each token In {"ipad", "tablet", "kindle", "silk", "playbook"}
            If agent.Contains(token) Then Return True
        Next
        Return agent.Contains("android") AndAlso Not agent.Contains("mobile")
    End Function

    ''' <summary>
    ''' Phones and other small mobile devices, not tablets.
    ''' </summary>
    Public Function DetectMobileLong() As Boolean
        If DetectTierTablet() Then Return False
        Dim agent As String = UserAgentLower
        For Each token In {"iphone", "ipod", "android", "windows phone", "blackberry", "opera mini", "symbian", "mobile"}
            If agent.Contains(token) Then Return True
        Next
        Return False
    End Function
End Class
