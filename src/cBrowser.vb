' Drives an Internet Explorer window through COM and sends HTTP requests with MSXML's
' ServerXMLHTTP60, storing the URL, status, body and headers of the last call on the instance.
' init must run before Navigate, kill or browser, because they all reach pIeOB through browser.
' httpPost needs no window, so it also works without init. Navigate waits in a DoEvents loop on
' pLockActive, which the OnQuit handler clears, so event delivery and that loop share the flag.
Imports SHDocVw
Imports MSXML2


Public Class cBrowser
    Private pLockActive As Boolean
    Private pLockdown As Boolean
    Private pSuccessCode As String
    Private pDeniedCode As String
    Private pResponseHeaders As String
    Private pOptionUrl As String
    Private pUrl As String
    Private pText As String
    ''' <summary>
    ''' Declared WithEvents so that pIeOB_OnQuit can clear pLockActive when the window closes.
    ''' </summary>
    Private WithEvents pIeOB As InternetExplorer
    Private pStatus As Long

    Public ReadOnly Property browser() As InternetExplorer
        Get
            ' If reading the application fails, for example before init, this shows a message and
            ' the property returns Nothing.
            On Error GoTo bad
            Return pIeOB.Application
bad:
            MsgBox("Some functions may fail because there was missing Internet explorer reference")
        End Get
    End Property

    Public ReadOnly Property isOk() As Boolean
        Get
            ' Only 200 and 201 count as success, so any other 2xx status reads as not ok.
            Return pStatus = 200 Or pStatus = 201
        End Get
    End Property

    Public ReadOnly Property status() As Long
        Get
            Return pStatus
        End Get
    End Property

    Public ReadOnly Property responseHeaders() As String
        Get
            Return pResponseHeaders
        End Get
    End Property

    Public ReadOnly Property optionURL() As String
        Get
            Return pOptionUrl
        End Get
    End Property
    Public ReadOnly Property successCode() As String
        Get
            Return pSuccessCode
        End Get
    End Property

    Public ReadOnly Property deniedCode() As String
        Get
            Return pDeniedCode
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get
            Return pText
        End Get
    End Property

    ''' <summary>
    ''' Holds the last address given to Navigate or httpPost.
    ''' </summary>
    Public ReadOnly Property url() As String
        Get
            Return pUrl
        End Get
    End Property

    Public Function init() As cBrowser
        pIeOB = New InternetExplorer
        Return Me
    End Function

    Public Function Navigate(fn As String,
                              Optional lockDown As Boolean = False,
                              Optional visible As Boolean = True) As cBrowser
        pUrl = fn
        pLockdown = lockDown

        pSuccessCode = Nothing
        pDeniedCode = Nothing
        With browser
            ' Hiding these bars applies only when lockDown is set, and a later call without it
            ' does not restore them.
            If lockDown = True Then
                .AddressBar = False
                .MenuBar = False
                .Resizable = False
            End If
            .Visible = visible

            .Navigate2(pUrl)
            pLockActive = True
            ' In lockdown the ready-state check is skipped, so the loop ends only when OnQuit
            ' clears pLockActive, which means the call blocks until the user closes the window.
            Do
                Application.DoEvents()
                If pLockdown = False Then
                    ' Without lockdown this ends once the page is complete and not busy, for
                    ' example ReadyState COMPLETE with Busy True keeps the loop going.
                    pLockActive = Not (.ReadyState = tagREADYSTATE.READYSTATE_COMPLETE And .Busy = False)
                End If
            Loop Until pLockActive = False
        End With
        Return Me
    End Function
    Public Function httpPost(
          fn As String,
          Optional data As String = Nothing,
          Optional isjson As Boolean = False,
          Optional authHeader As String = Nothing,
          Optional ByVal additionalHeaders As Object = Nothing,
          Optional method As String = "POST") As String
        pUrl = fn
        Dim xhr As ServerXMLHTTP60
        xhr = New ServerXMLHTTP60
        With xhr
            .setOption(SERVERXMLHTTP_OPTION.SXH_OPTION_IGNORE_SERVER_SSL_CERT_ERROR_FLAGS, 0)
            ' With False the call is synchronous, so send blocks and storeResponse reads a finished
            ' response.
            .open(method, pUrl, False)
            If isjson Then
                .setRequestHeader("Content-Type", "application/json")
            Else
                .setRequestHeader("Content-Type", "application/x-www-form-urlencoded")
            End If
            ' VB compares Nothing as an empty string here, so an empty authHeader also sends no
            ' Authorization header.
            If authHeader <> Nothing Then
                xhr.setRequestHeader("Authorization", authHeader)
            End If
            xhr.send(data)
            storeResponse(xhr)
        End With
        httpPost = pText
        xhr = Nothing
    End Function
    ''' <summary>
    ''' Reads the response late-bound through Object, so the fields are set from the finished xhr.
    ''' </summary>
    Private Sub storeResponse(o As Object)
        With o
            pStatus = .status
            pText = .ResponseText
            pResponseHeaders = .GetAllResponseHeaders()
        End With
    End Sub
    Public Sub kill()
        ' Quitting raises OnQuit, which releases a Navigate lockdown wait.
        browser.Quit()
    End Sub
    Public Sub New()
        pLockActive = False
    End Sub
    Public Sub tearDown()
        ' A second call, or a call when init never ran, does nothing.
        If pIeOB IsNot Nothing Then
            kill()
            pIeOB = Nothing
        End If
    End Sub
    Private Sub pIeOB_OnQuit() Handles pIeOB.OnQuit
        pLockActive = False
    End Sub
End Class
