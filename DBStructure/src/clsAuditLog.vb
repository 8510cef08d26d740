' Builds and runs INSERTs into [AuditLog]. GetSQLAuditLog is the core: it gathers the user, local
' IP address, machine name, application version and current language from the connection. It then
' either fills a caller's parameter table or writes the values into the SQL text so the statement
' can be batched. AuditLog runs that statement at once, inside or outside the caller's
' transaction, while GetSQL_InsertConsignmentDeliveryAuditLog returns a delivery entry for a
' batch. GetComparisonResult produces before/after text of changed properties.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Writes the [AuditLog] rows (who did what to which record, from which PC); the columns are the
''' ones clsServerQueue.LabelVerificationAndReservations inserts directly.
''' </summary>
Public Class clsAuditLog

    ''' <summary>
    ''' Inserts one audit row. With bWithinTxn the caller owns the open transaction; else the
    ''' row is written on its own.
    ''' </summary>
    Public Shared Function AuditLog(ByVal eSource As ENumAuditLog_SourceName,
                                    ByVal eAction As EnumAuditLog_Action,
                                    ByVal sReferenceCode As String,
                                    ByVal sDescription As String,
                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                    Optional ByVal bWithinTxn As Boolean = False) As Boolean
        ' Stays False unless the execute call reports success; an exception also leaves it False.
        Dim bReturn As Boolean = False
        Try
            Dim htParameters As New Hashtable
            ' Passing a new Hashtable makes GetSQLAuditLog use parameters. ReferenceID is fixed at
            ' 0 here, so only sReferenceCode identifies the record.
            Dim sSQL As String = GetSQLAuditLog(eSource, eAction, sReferenceCode, sDescription, typConnection, 0, htParameters)

            ' ExecTransaction runs the statement on the transaction the caller has opened, so
            ' committing or rolling back is left to the caller.
            If bWithinTxn Then
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            Else
                bReturn = typConnection.dbcConnector.ExecSQL(sSQL, htParameters)
            End If
            ' A failed execute is reported with the connector's last error, and False is still
            ' returned to the caller.
            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' The INSERT of one audit row, to be appended to a caller's batch. lReferenceID is the
    ''' record's key where the caller has one (0 = none). With htParameters the values are taken
    ''' as parameters, else they are written into the text.
    ''' </summary>
    Public Shared Function GetSQLAuditLog(ByVal eSource As ENumAuditLog_SourceName,
                                          ByVal eAction As EnumAuditLog_Action,
                                          ByVal sReferenceCode As String,
                                          ByVal sDescription As String,
                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                          Optional ByVal lReferenceID As Long = 0,
                                          Optional ByVal htParameters As Hashtable = Nothing) As String
        ' Stays empty if GetLocalIPAddress or the version lookup throws, because both run before
        ' any text is built.
        Dim sSQL As String = ""
        Try
            Dim sIPAddress As String = clsCommonFunctions.GetLocalIPAddress(typConnection, clsCommonFunctions.enumIPAddressType.SysPrefDefault)
            Dim sPCName As String = System.Environment.MachineName
            Dim sVersion As String = typConnection.chlHandler._sApplicationVersion

            sSQL = " INSERT INTO [AuditLog] ([UserID], [AuditTime], [SourceEnum], [ActionEnum], [SourceIPAddress], [SourcePCName], [ReferenceCode], [ReferenceID], [LangID], [VersionNumber], [Description]) "
            ' This branch only fills the caller's table under fixed key names, so one Hashtable
            ' carries the values of one audit insert. That same table must then be passed to the
            ' execute call together with this text.
            If htParameters IsNot Nothing Then
                sSQL &= " VALUES (@UserID, GETDATE(), @SourceEnum, @ActionEnum, @SourceIPAddress, @SourcePCName, @ReferenceCode, @ReferenceID, @LangID, @VersionNumber, @Description) "
                htParameters("@UserID") = typConnection.chlHandler.UserID
                htParameters("@SourceEnum") = CInt(eSource)
                htParameters("@ActionEnum") = CInt(eAction)
                ' Nothing is replaced by empty text, so no parameter value is Nothing.
                htParameters("@SourceIPAddress") = If(sIPAddress, "")
                htParameters("@SourcePCName") = sPCName
                htParameters("@ReferenceCode") = If(sReferenceCode, "")
                htParameters("@ReferenceID") = lReferenceID
                htParameters("@LangID") = typConnection.chlHandler.Language.CurrentLanguageID
                htParameters("@VersionNumber") = If(sVersion, "")
                htParameters("@Description") = If(sDescription, "")
            Else
                ' Numbers are written as they are, strings go through Str2SQL for quoting, and the
                ' statement ends with a line break so several inserts can be joined into one
                ' batch.
                sSQL &= " VALUES (" & typConnection.chlHandler.UserID
                sSQL &= ", GETDATE()"
                sSQL &= ", " & CInt(eSource)
                sSQL &= ", " & CInt(eAction)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(sIPAddress)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(sPCName)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(sReferenceCode)
                sSQL &= ", " & lReferenceID
                sSQL &= ", " & typConnection.chlHandler.Language.CurrentLanguageID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(sVersion)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(sDescription)
                sSQL &= ") " & vbNewLine
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The audit row that says a consignment was delivered, with the item lines of the delivery.
    ''' </summary>
    Public Shared Function GetSQL_InsertConsignmentDeliveryAuditLog(ByVal lConsignmentID As Long,
                                                                    ByVal lstCNItemLineIDs As List(Of Long),
                                                                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sDescription As String = "Delivered"
        If lstCNItemLineIDs IsNot Nothing AndAlso lstCNItemLineIDs.Count > 0 Then
            sDescription &= " - Item Lines: " & String.Join(", ", lstCNItemLineIDs)
        End If
        ' The consignment ID is used both as ReferenceCode text and as ReferenceID. No Hashtable
        ' is passed, so the values are written inline for batching.
        Return GetSQLAuditLog(ENumAuditLog_SourceName.TMS_Consignment, EnumAuditLog_Action.Delivered, CStr(lConsignmentID), sDescription, typConnection, lConsignmentID)
    End Function

    ''' <summary>
    ''' One line "Name: old -> new" for each public property whose value differs between the
    ''' two objects (the same entity before and after an edit), leaving out the properties named
    ''' in sIgnoreFields (comma separated), as clsCommonFunctions.EqualClassValues does.
    ''' </summary>
    Public Shared Function GetComparisonResult(ByVal oOriginal As Object,
                                               ByVal oCurrent As Object,
                                               ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                               ByVal sIgnoreFields As String) As String
        Dim sbResult As New System.Text.StringBuilder
        Try
            ' A missing current object gives empty text. A missing original instead makes every
            ' non-empty simple value show as a change from empty.
            If oCurrent Is Nothing Then Return ""
            Dim lstIgnore As New List(Of String)
            ' Names to ignore are trimmed and upper-cased, so matching ignores case: " code ,
            ' Name" skips Code and NAME.
            For Each sField As String In If(sIgnoreFields, "").Split(","c)
                If sField.Trim <> "" Then lstIgnore.Add(sField.Trim.ToUpper)
            Next
            For Each pInfo As System.Reflection.PropertyInfo In oCurrent.GetType.GetProperties(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
                ' Write-only and indexed properties are skipped because GetValue cannot read them
                ' without an index.
                If Not pInfo.CanRead OrElse pInfo.GetIndexParameters.Length > 0 OrElse lstIgnore.Contains(pInfo.Name.ToUpper) Then Continue For
                Dim oNew As Object = pInfo.GetValue(oCurrent, Nothing)
                Dim oOld As Object = Nothing
                ' The old value is read only when the original is an instance of the property's
                ' declaring type. oOriginal may therefore be another class, and any property it
                ' lacks counts as empty.
                If oOriginal IsNot Nothing AndAlso pInfo.DeclaringType.IsInstanceOfType(oOriginal) Then oOld = pInfo.GetValue(oOriginal, Nothing)
                ' Only plain values are compared; lists and child objects are left out.
                If Not IsSimpleValue(oNew) OrElse Not IsSimpleValue(oOld) Then Continue For
                Dim sOld As String = If(oOld Is Nothing, "", oOld.ToString)
                Dim sNew As String = If(oNew Is Nothing, "", oNew.ToString)
                ' Values are compared as text, so Decimal 1.50 against 1.5 counts as a change; a
                ' change from 3 to 5 adds the line "Quantity: 3 -> 5".
                If sOld <> sNew Then
                    sbResult.AppendLine(pInfo.Name & ": " & sOld & " -> " & sNew)
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sbResult.ToString
    End Function

    ''' <summary>
    ''' Nothing counts as simple, so a property that changes between Nothing and a value is still
    ''' compared.
    ''' </summary>
    Private Shared Function IsSimpleValue(ByVal oValue As Object) As Boolean
        If oValue Is Nothing Then Return True
        Dim tType As Type = oValue.GetType
        Return tType.IsPrimitive OrElse tType.IsEnum OrElse TypeOf oValue Is String OrElse TypeOf oValue Is Date OrElse TypeOf oValue Is Decimal
    End Function

End Class
