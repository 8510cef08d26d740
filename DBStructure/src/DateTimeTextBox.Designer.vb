Partial Class DateTimeTextBox
    Inherits AdvancedTextBox.StdTextBox

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        _ttpText.RemoveAll()
        _ttpText.Dispose()

        MyBase.Dispose(disposing)
    End Sub
End Class
