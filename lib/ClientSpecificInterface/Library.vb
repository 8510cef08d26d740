Imports LANTAVIA.Interfaces

''' <summary>
''' The client-specific part of the program, which the program hands to
''' DBStructure.Mod_GlobalVariables.Initialise. Its general ledger answers which accounts and
''' locations a client posts its control amounts to.
''' </summary>
Public Class Library
    Public Property GeneralLedger As clsGeneralLedger

    ''' <summary>
    ''' typConnection is the program's connection; the general ledger reads the client's control
    ''' accounts through it.
    ''' </summary>
    Public Sub New(ByVal typConnection As IConnectionVars)
        GeneralLedger = New clsGeneralLedger(typConnection)
    End Sub
End Class
