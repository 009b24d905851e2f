' Base page that adds title, layout, messaging and query-string paging and sorting helpers on top
' of the browser-detection base class. Most members are plain settings with defaults that derived
' pages can change, and the computed members read them when asked. Errors and messages are both
' logged through CUtils and queued in a per-page CPageMessages list. Paging and sorting read
' per-group query keys such as "PN1", "OT1" and "OA1", so several independent lists can share one
' URL.
Imports Welravia.Library.Utils
Imports Welravia.Web.Utils

Public Class CBasePage
    Inherits CBasePageBrowserDetect

    Public PageTitle As String = ""
    Private _pageHeaderTitle As String = ""

    Private m_strError As String = ""

    Private m_objMessages As New CPageMessages


    Private m_blnShowbuttons As Boolean = True
    Private m_strSiteversion As String = "0.0.1"
    Private m_blnCheckUser As Boolean = True
    Public SelectedSection As String = ""
    Private _pageSectionName As String = "N/A"
    Public EnablePageStats As Boolean = True
    Public SubTitle As String = ""
    Public CheckActivation As Boolean = True
    Public CheckPasswordExpiry As Boolean = True
    Public CheckPrivacyTerms As Boolean = True
    Public CheckGeneralTerms As Boolean = True
    Public CheckUserCompletion As Boolean = True
    Public CheckDisclaimer As Boolean = True
    Public ShowEdossierComparisonTool As Boolean = False
    Public CheckDossierStatus As Boolean = True
    Public EnableMobileVersion As Boolean = False
    Public WindowTitle As String = ""
    Private m_intNumDossiers As Integer = -1

    Public SessionTimeoutRedirectPage As String = ""
    Public StepNumber As Integer = 0

    Private _siteID As String = "" 'this is used to manage site specific things

    Public Property SiteID As String
        Get
            Return _siteID
        End Get
        Set(value As String)
            _siteID = value
        End Set
    End Property

    ''' <summary>
    ''' SkinID is the skin identifier inherited from the ASP.NET Control base. The path is relative
    ''' to the requesting page, so SkinID "Blue" gives "../skin/Blue/".
    ''' </summary>
    Public ReadOnly Property SkinPath As String
        Get
            Return "../skin/" & SkinID & "/"
        End Get
    End Property

    ''' <summary>
    ''' SiteID "North" gives "../skin/Site/North/", and an empty SiteID gives "../skin/Site//".
    ''' </summary>
    Public ReadOnly Property SiteAssetPath As String
        Get
            Return "../skin/Site/" & SiteID & "/"
        End Get
    End Property

    ''' <summary>
    ''' Captured when the page object is constructed, so it marks the start of this page instance's
    ''' lifetime.
    ''' </summary>
    Public TimeLoadStart As Date = Date.Now
    Private _layoutType As enLayoutType = enLayoutType.NA

    Public Property PageHeaderTitle As String
        Get
            ' Nothing is checked first because VB string comparison treats Nothing as equal to "",
            ' which would otherwise return PageTitle. A value of Nothing therefore stays Nothing,
            ' while "" falls back to PageTitle.
            If _pageHeaderTitle Is Nothing Then Return Nothing
            If _pageHeaderTitle = "" Then Return PageTitle
            Return _pageHeaderTitle
        End Get
        Set(value As String)
            _pageHeaderTitle = value
        End Set
    End Property

    Public Property SiteVersion As String
        Get
            Return m_strSiteversion
        End Get
        Set(value As String)
            m_strSiteversion = value
        End Set
    End Property

    Public Property PageSectionName As String
        Get
            Return _pageSectionName
        End Get
        Set(value As String)
            _pageSectionName = value
        End Set
    End Property

    Public Property CheckUser As Boolean
        Get
            Return m_blnCheckUser
        End Get
        Set(value As Boolean)
            m_blnCheckUser = value
        End Set
    End Property

    Public Property ShowButtons As Boolean
        Get
            Return m_blnShowbuttons
        End Get
        Set(value As Boolean)
            m_blnShowbuttons = value
        End Set
    End Property

    Public ReadOnly Property IsLoggedIn As Boolean
        Get
            ' Logged in means the session UserID, read through ForceLng with 0 as the fallback, is
            ' greater than zero.
            Return CLibraryUtils.ForceLng(Session("UserID"), 0) > 0
        End Get
    End Property

    Public Function EncodeHTML(str As String) As String
        Return CUtils.HtmlEncode(str)
    End Function


    Public Function GetPopupLink(Url As String, Optional ByVal intWidth As Integer = 0, Optional ByVal intHeight As Integer = 0) As String
        ' A URL without a query string gets "?" so the appended parameters follow it. For example,
        ' "a.aspx" with width 400 and height 300 becomes
        ' "a.aspx?&amp;KeepThis=true&amp;TB_iframe=true&amp;height=300&amp;width=400" before path
        ' encoding. Width and height default to 0.
        If Not Url.Contains("?") Then Url += "?"
        Return "javascript:tb_popup('" & Server.UrlPathEncode(Url & "&amp;KeepThis=true&amp;TB_iframe=true&amp;height=" & intHeight.ToString & "&amp;width=" & intWidth.ToString) & "');"
    End Function

    ''' <summary>
    ''' The layout is worked out once and cached in _layoutType, with NA marking "not yet computed".
    ''' When EnableMobileVersion is false the device checks are skipped and Regular is returned.
    ''' </summary>
    Public ReadOnly Property LayoutTypeID As enLayoutType
        Get
            If _layoutType = enLayoutType.NA Then
                If EnableMobileVersion Then

                    _layoutType = enLayoutType.Regular

                    'detect mobile devices (excluding tablets).
                    If DetectMobileLong() Then
                        _layoutType = enLayoutType.Mobile
                    End If

                    'detect tablets
                    If DetectTierTablet() Then
                        _layoutType = enLayoutType.Mobile
                    End If

                Else
                    _layoutType = enLayoutType.Regular
                End If

            End If
            Return _layoutType
        End Get


    End Property


#Region "Page Messages"

    Public ReadOnly Property Messages As CPageMessages
        Get
            Return m_objMessages
        End Get
    End Property

    Public Overridable Sub AddError(ex As System.Exception, logLevel As enLogLevel)
        ' ThreadAbortException is kept out of the log because ASP.NET raises it for
        ' Response.Redirect and Response.End. Its message is still queued for display.
        If Not TypeOf ex Is Threading.ThreadAbortException Then
            CUtils.LogMessage("USER_ERROR", ex.ToString.Replace(vbCrLf, "<br/>"), logLevel)
        End If
        Messages.Add(New cPageMessage(ex.Message, cPageMessageType.UserError))
    End Sub

    Public Overridable Sub AddError(ex As System.Exception)
        AddError(ex, enLogLevel.ErrorCondition)
    End Sub

    Public Sub AddMessage(ByVal strMsg As String, ByVal level As cPageMessageType)
        ' Only Message goes to the log as USER_MSG at Message. Every other level is logged as
        ' USER_ERROR at ErrorCondition.
        If level = cPageMessageType.Message Then
            CUtils.LogMessage("USER_MSG", strMsg.Replace(vbCrLf, "<br/>"), enLogLevel.Message)
        Else
            CUtils.LogMessage("USER_ERROR", strMsg.Replace(vbCrLf, "<br/>"), enLogLevel.ErrorCondition)
        End If
        Messages.Add(New cPageMessage(strMsg, level))
    End Sub


    ''' <summary>
    ''' Unlike the two-argument form, this overload always logs and displays the text as a user
    ''' error.
    ''' </summary>
    Public Sub AddMessage(ByVal strMsg As String)
        CUtils.LogMessage("USER_ERROR", strMsg.Replace(vbCrLf, "<br/>"), enLogLevel.ErrorCondition)
        Messages.Add(New cPageMessage(strMsg, cPageMessageType.UserError))
    End Sub

    Private Sub Page_Error(sender As Object, e As EventArgs) Handles Me.Error
    End Sub


#End Region

#Region "Sorting and Paging"
    ''' <summary>
    ''' Reads the page number for one ordering group from "PN&lt;group&gt;". The literal "END" jumps
    ''' to the last page, which requires the item count.
    ''' </summary>
    Public Function PageNumber(intOrderGroup As Integer, Optional ByVal intNumItems As Integer = -1) As Integer
        Dim strVal As String = Request.QueryString("PN" & intOrderGroup)
        Dim intPageNum As Integer = 1
        If strVal = "END" Then
            If intNumItems = -1 Then
                Throw New Exception("Attempt to go to the end of paging but 'Number of Items' was not provided.")
            End If
            ' The division is floating-point before rounding up: 101 items / 50 per page = 2.02,
            ' which gives page 3. Zero items gives 0, which the next check turns into page 1.
            intPageNum = Math.Ceiling(intNumItems / PageSize)
        Else
            intPageNum = CLibraryUtils.ForceInt(Request.QueryString("PN" & intOrderGroup), 1)
        End If
        ' Page 0 becomes 1, but negative values pass through unchanged.
        If intPageNum = 0 Then intPageNum = 1
        Return intPageNum
    End Function

    ''' <summary>
    ''' Fixed at 50 rows, and also used by the END calculation in PageNumber.
    ''' </summary>
    Public ReadOnly Property PageSize As Integer
        Get
            Return 50
        End Get

    End Property
    Public ReadOnly Property PageNumIndexToShow As Integer
        Get
            Return 11
        End Get

    End Property

    Public ReadOnly Property PageShowPrevNext As Boolean
        Get
            Return True
        End Get

    End Property


    ''' <summary>
    ''' OT&lt;group&gt; holds the sort column as a string. SortGetOrderTypeInt reads the same key as
    ''' an integer, and OA&lt;group&gt; holds the ascending flag.
    ''' </summary>
    Public Function SortGetOrderType(intOrderGroup As Integer, strDefaultOrderType As String) As String
        Return CLibraryUtils.ForceString(Request.QueryString("OT" & intOrderGroup), strDefaultOrderType)
    End Function

    Public Function SortGetOrderTypeInt(intOrderGroup As Integer, intDefaultOrderType As Integer) As Integer
        Return CLibraryUtils.ForceInt(Request.QueryString("OT" & intOrderGroup), intDefaultOrderType)
    End Function

    Public Function SortGetOrderAsc(intOrderGroup As Integer, blnIsDefaultAsc As Boolean) As Boolean
        Return CLibraryUtils.ForceBool(Request.QueryString("OA" & intOrderGroup), blnIsDefaultAsc)
    End Function

    Public Function SortPrepareHeaderLink(intOrderGroup As Integer, strHeading As String, intOrderTypeId As Integer, blnIsDefault As Boolean, blnIsDefaultAsc As Boolean) As String
        ' The integer order type is converted to a string, with "0" as the fallback, before the
        ' call is passed on to CUtils.
        Return CUtils.SortPrepareHeaderLink(intOrderGroup, strHeading, CLibraryUtils.ForceString(intOrderTypeId, "0"), blnIsDefault, blnIsDefaultAsc)

    End Function

    Public Function BuildPageString(intOrderGroup As Integer, _
            intCurPage As Integer, _
            intPageSize As Integer, _
            intNumItems As Integer, _
            blnShowPrevNext As Boolean, intNumPageNumToShow As Integer) As String
        Return CUtils.BuildPageString(intOrderGroup, intCurPage, intPageSize, intNumItems, blnShowPrevNext, intNumPageNumToShow)
    End Function

#End Region

    ''' <summary>
    ''' Shadows the page's Request so the paging and sorting helpers above read the request straight
    ''' from the current HttpContext.
    ''' </summary>
    Public Shadows ReadOnly Property Request As System.Web.HttpRequest
        Get
            Return System.Web.HttpContext.Current.Request
        End Get
    End Property


End Class
