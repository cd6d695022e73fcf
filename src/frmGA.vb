''' <summary>
''' Dialog asking the user to agree to usage reporting.
''' </summary>
Public Class frmGA

End Class
