''' <summary>
''' The base of the LANTAVIA text boxes (StdTextBox, AdvancedTextBox): a TextBox that also holds
''' the shortest text allowed, set and checked by the field validation rules of a screen.
''' </summary>
Public Class BaseTextBox
    Inherits TextBox

    Public Property MinLength As Integer
End Class

''' <summary>The plain text box of the LANTAVIA screens.</summary>
Public Class StdTextBox
    Inherits BaseTextBox
End Class

''' <summary>The plain combo box of the LANTAVIA screens.</summary>
Public Class StdComboBox
    Inherits ComboBox
End Class
