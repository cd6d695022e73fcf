' Stand-in for MSXML2's ServerXMLHTTP60, a COM object that can't be had here: it makes the real
' synchronous request with System.Net, through the default proxy, with only the members cBrowser calls.
Imports System.IO
Imports System.Net

Namespace Global.MSXML2
    Public Enum SERVERXMLHTTP_OPTION
        SXH_OPTION_IGNORE_SERVER_SSL_CERT_ERROR_FLAGS = 2
    End Enum

    Public Class ServerXMLHTTP60
        Private pRequest As HttpWebRequest
        Private pHeaders As String
        Public ReadOnly Property status As Integer
        Public ReadOnly Property responseText As String

        Public Sub setOption(opt As SERVERXMLHTTP_OPTION, value As Object)
            ' Only 0 is passed: no certificate error is ignored, as System.Net does by default.
        End Sub

        Public Sub open(method As String, url As String, Optional async As Boolean = False)
            pRequest = WebRequest.Create(url)
            pRequest.Method = method
        End Sub

        Public Sub setRequestHeader(name As String, value As String)
            If String.Equals(name, "Content-Type", StringComparison.OrdinalIgnoreCase) Then
                pRequest.ContentType = value
            Else
                pRequest.Headers(name) = value
            End If
        End Sub

        Public Sub send(Optional body As Object = Nothing)
            If body IsNot Nothing Then
                Dim bytes = Text.Encoding.UTF8.GetBytes(CStr(body))
                Using s = pRequest.GetRequestStream()
                    s.Write(bytes, 0, bytes.Length)
                End Using
            End If
            Dim response As HttpWebResponse
            Try
                response = pRequest.GetResponse()
            Catch ex As WebException When ex.Response IsNot Nothing
                ' An HTTP error answer is stored like any other; only a failed connection throws.
                response = ex.Response
            End Try
            Using reader As New StreamReader(response.GetResponseStream())
                _status = response.StatusCode
                _responseText = reader.ReadToEnd()
                pHeaders = response.Headers.ToString()
            End Using
        End Sub

        Public Function getAllResponseHeaders() As String
            Return pHeaders
        End Function
    End Class
End Namespace
