''' <summary>
''' Passes a connection and a client-preferences group name straight to the clsDefaultValueVar
''' constructor, adding nothing else.
''' </summary>
Public Class clsClientPreferencesGroup
    Inherits clsDefaultValueVar
    Public Sub New(ByVal typConnection As clsConnectionVars, ByVal sClientPreferencesGroupName As String)
        MyBase.New(typConnection, sClientPreferencesGroupName)
    End Sub
End Class
