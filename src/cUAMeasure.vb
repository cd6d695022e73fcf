''' <summary>
''' Sends app-view hits to the Google Analytics collect endpoint as form posts through
''' cBrowser.httpPost, with no browser window needed. postAppView builds the shared payload and
''' sends it with sc=start, and postAppKill reuses that payload with sc=end. Any error in
''' postAppView sets pOptOut, which stops every later post.
''' </summary>
Public Class cUAMeasure
    Dim pUACode As String
    Dim pBrowser As cBrowser
    Dim pID As String
    Dim pPostData As String
    Dim pUrl As String
    Dim pVersion As String
    Dim pName As String
    Dim pOptOut As Boolean
    Public ReadOnly Property UACode As String
        Get
            Return pUACode
        End Get
    End Property
    Public ReadOnly Property id As String
        Get
            Return pID
        End Get
    End Property
    Public ReadOnly Property browser As cBrowser
        Get
            Return pBrowser
        End Get
    End Property


    Public Function postAppView(page As String) As cUAMeasure
        On Error GoTo bad
        ' Each value is URL-encoded, and the payload without sc is kept in pPostData so
        ' postAppKill can send the matching end hit.
        If pOptOut = False Then
            pPostData = "v=1&tid=" & Net.WebUtility.UrlEncode(pUACode) & "&cid=" & Net.WebUtility.UrlEncode(pID) & "&t=appview&an=" & Net.WebUtility.UrlEncode(pName) & "&av=" & Net.WebUtility.UrlEncode(pVersion) & "&cd=" & Net.WebUtility.UrlEncode(page)
            pBrowser.httpPost(pUrl, pPostData & "&sc=start")
        End If
        Return Me
bad:
        pOptOut = True
        Return Me
    End Function
    Public Function postAppKill() As cUAMeasure
        If pOptOut = False Then
            ' If postAppView never ran, pPostData is Nothing and the body is only "&sc=end".
            pBrowser.httpPost(pUrl, pPostData & "&sc=end")
        End If
        Return Me
    End Function
    Public Sub New()
        pBrowser = New cBrowser
        ' A New expression never yields Nothing, so this starts as False.
        pOptOut = (pBrowser Is Nothing)
        If pOptOut = False Then
            pUrl = "http://www.google-analytics.com/collect"
            pID = UA.getUserHash()
            pUACode = UA.getUACode()
            pVersion = UA.getVersion()
            pName = UA.getName
        End If
    End Sub
    Public Sub tearDown()
        If pBrowser IsNot Nothing Then
            pBrowser.tearDown()
            pBrowser = Nothing
        End If
    End Sub
End Class
