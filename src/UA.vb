''' <summary>
''' What cUAMeasure reports: who uses the application, under which tracking id, and what it is.
''' </summary>
Public Module UA
    ''' <summary>
    ''' A stable hex hash of this user on this machine, which does not show the user's name.
    ''' </summary>
    Public Function getUserHash() As String
        Using sha As New Security.Cryptography.SHA256Managed
            Dim hash = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(Environment.MachineName & "\" & Environment.UserName))
            Return BitConverter.ToString(hash).Replace("-", "").ToLower()
        End Using
    End Function

    ''' <summary>
    ''' The analytics tracking id, from the calling application's appSettings key UACode.
    ''' </summary>
    Public Function getUACode() As String
        Return Configuration.ConfigurationManager.AppSettings("UACode")
    End Function

    Public Function getVersion() As String
        Return Application.ProductVersion
    End Function

    Public Function getName() As String
        Return Application.ProductName
    End Function
End Module
