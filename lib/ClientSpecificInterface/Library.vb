''' <summary>
''' The client-specific part of the program, which the program hands to
''' DBStructure.Mod_GlobalVariables.Initialise. Its general ledger answers which accounts and
''' locations a client posts its control amounts to.
''' </summary>
Public Class Library
    Public Property GeneralLedger As New clsGeneralLedger
End Class
