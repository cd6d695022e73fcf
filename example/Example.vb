''' <summary>
''' The library's short example: asks for consent with frmGA, then reports its own start and end.
''' </summary>
Module Example
    Sub Main()
        If New frmGA().ShowDialog() <> DialogResult.Yes Then Return
        Dim measure As New cUAMeasure
        measure.postAppView("Main")
        measure.postAppKill()
        measure.tearDown()
    End Sub
End Module
