' Extends WebClient so one instance shares a single cookie store across its requests and sends the
' previous address as Referer.
Imports System.Net

Public Class CookieAwareWebClient
    Inherits WebClient
    Private cc As CookieContainer = New CookieContainer()
    Private lastPage As String


    Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
        Dim request As WebRequest = MyBase.GetWebRequest(address)
        If TypeOf request Is HttpWebRequest Then
            Dim httpRequest As HttpWebRequest = TryCast(request, HttpWebRequest)
            httpRequest.CookieContainer = cc

            If lastPage IsNot Nothing Then
                httpRequest.Referer = lastPage
            End If
        End If
        ' Recorded after the header is set, so each request's Referer is the prior address, never
        ' its own.
        lastPage = address.ToString()
        Return request
    End Function
End Class
