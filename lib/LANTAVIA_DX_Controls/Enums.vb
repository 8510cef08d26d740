''' <summary>
''' How a LANTAVIA control or form is used: what an advanced text box shows and searches on
''' (Code, Description), and the opening modes the screens pass around.
''' </summary>
Public Enum DisplayMode
    Code = 0
    Description = 1
    [ReadOnly] = 2
    ReadWrite = 3
    Browse = 4
    Edit = 5
    Lookup = 6
    Search = 7
    SelectMode = 8
    ListBoxOnly = 9
    ListBoxSelectionOnly = 10
    TextEntryOnly = 11
    TextEntryAndListboxSelection = 12
    RESTRICTSELECT = 13
End Enum

''' <summary>The skins a LANTAVIA form or control can wear.</summary>
Public Enum enumTheme
    [Default] = 0
    Silver_Grey = 1
    XP_Light = 2
    Light = 3
    AfterGlass = 4
    Constitient = 5
    Office2010Blue = 6
    Office_2010_Black = 7
    Office_2019 = 8
End Enum

''' <summary>Skin names of the themes, and how a control or form wears one.</summary>
Friend Module modTheme
    ''' <summary>Dresses a control or form in eTheme (the default look for enumTheme.Default).</summary>
    Friend Sub ApplyTheme(ByVal lafLookAndFeel As DevExpress.LookAndFeel.UserLookAndFeel, ByVal eTheme As enumTheme)
        lafLookAndFeel.UseDefaultLookAndFeel = (eTheme = enumTheme.Default)
        lafLookAndFeel.SkinName = SkinName(eTheme)
    End Sub

    Friend Function SkinName(ByVal eTheme As enumTheme) As String
        Select Case eTheme
            Case enumTheme.Silver_Grey : Return "Seven Classic"
            Case enumTheme.XP_Light : Return "Office 2007 Silver"
            Case enumTheme.Light : Return "Office 2013 Light Gray"
            Case enumTheme.AfterGlass : Return "Glass Oceans"
            Case enumTheme.Constitient : Return "Office 2016 Colorful"
            Case enumTheme.Office2010Blue : Return "Office 2010 Blue"
            Case enumTheme.Office_2010_Black : Return "Office 2010 Black"
            Case enumTheme.Office_2019 : Return "Office 2019 Colorful"
            Case Else : Return "DevExpress Style"
        End Select
    End Function
End Module
