' Decides once per process whether the signature module is installed and caches the answer in
' shared fields. SignatureModuleInstalled triggers InitialiseSignatureModule on first use, and
' UseSignatureModule returns the stored flag only when the module is installed, so setting it to
' True has no visible effect otherwise.
Imports LANTAVIA.Interfaces

Public Class clsSignatureModule

#Region "Variable/Property"
    'Signature Module checks
    Private Shared _typSignatureModule As DBStructure.clsDefaultValueVar
    Private Shared _bSignatureModuleInitialised As Boolean = False
    Private Shared _bUseSignatureModule As Boolean = False
    Private Shared _bSignatureModuleInstalled As Boolean = False
    Public Shared Property UseSignatureModule(typConnection As IConnectionVars) As Boolean
        Get
            UseSignatureModule = False
            If clsSignatureModule.SignatureModuleInstalled(typConnection) Then
                UseSignatureModule = _bUseSignatureModule
            End If
        End Get
        Set(value As Boolean)
            _bUseSignatureModule = value
        End Set
    End Property
    Public Shared ReadOnly Property SignatureModuleInstalled(typConnection As IConnectionVars) As Boolean
        Get
            If Not _bSignatureModuleInitialised Then
                InitialiseSignatureModule(typConnection)
            End If
            Return _bSignatureModuleInstalled
        End Get
    End Property
    Private Shared Sub InitialiseSignatureModule(typConnection As IConnectionVars)
        Try
            If _bSignatureModuleInitialised Then Return

            _typSignatureModule = New clsDefaultValueVar(typConnection, "SIGNATURE_MODULE")
            ' Installed when the USE_SIGNATURE_MODULE value from the SIGNATURE_MODULE group
            ' numerically equals the ID of Yes; Val turns non-numeric text into 0.
            _bSignatureModuleInstalled = Val(_typSignatureModule.GetValue("USE_SIGNATURE_MODULE", LANTAVIA.Enums.EnumReturnValue.Value)) =
                Val(clsYesNoVar.GetValue(typConnection, LANTAVIA.Enums.YesNoType.Yes, LANTAVIA.Enums.ReturnTypes.ID))

            ' Set last, so an exception above leaves it False and the next access retries the
            ' lookup.
            _bSignatureModuleInitialised = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

End Class
