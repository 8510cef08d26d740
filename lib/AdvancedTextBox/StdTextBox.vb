''' <summary>The plain text box of the LANTAVIA screens.</summary>
Public Class StdTextBox
    Inherits TextBox
End Class

''' <summary>The plain combo box of the LANTAVIA screens.</summary>
Public Class StdComboBox
    Inherits ComboBox
End Class
