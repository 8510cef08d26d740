' Maps rows of the [POSTextbox] table to cls_POSTextbox objects and writes them back, building the
' SQL text itself and running it through typConnection.dbcConnector. Reads flow from GetPOSTextbox
' or GetPOSTextboxes through GetSQL_POSTextbox and GetDataSet into Populate_POSTextbox(es), which
' also fill ReferenceTypeID from a parameter lookup. Insert, update and delete each call
' BeginTransaction, run their statement, then save or unlink the child data bindings and click
' functions through sibling classes before CommitTransaction. Every method catches its own
' exceptions, reports them through chlHandler.Err_Handler and returns a default (empty object,
' empty list, False or empty string) instead of throwing.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsPOSTextbox

    ''' <summary>
    ''' Builds one cls_POSTextbox from row iRow of the first table. DatasetIsEmpty yields Error,
    ''' True or False, and only False (rows present) fills the object; True leaves a new empty
    ''' instance and Error is reported. An iRow past the last row throws, and the Catch returns the
    ''' object as it was.
    ''' </summary>
    Public Shared Function Populate_POSTextbox(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars,
                                               Optional ByVal iRow As Integer = 0) As cls_POSTextbox
        Dim typPOSTextbox As New cls_POSTextbox
        Try
            Dim eRes As TrueFalseErrorType
            eRes = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eRes <> TrueFalseErrorType.Error Then
                If eRes = TrueFalseErrorType.False Then
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' ID and POSGroupID are assigned from the raw cell, so a DBNull there
                        ' throws into the Catch, while Name and Description use ToString, which
                        ' turns a DBNull into an empty string.
                        typPOSTextbox.ID = .Item("ID")
                        typPOSTextbox.POSGroupID = .Item("POSGroupID")
                        typPOSTextbox.Name = .Item("Name").ToString
                        typPOSTextbox.Description = .Item("Description").ToString
                        ' ReferenceTypeID is not a column of the query; it is the ID of the
                        ' parameter record looked up for ePOSAttributeReference.POSTextbox, the
                        ' same lookup InsertPOSTextbox uses before stamping child rows.
                        typPOSTextbox.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POSTextbox, False).ID
                    End With
                End If
            Else
                ' The dataset check itself failed, so the connector's stored exception is
                ' reported; the caller still gets an empty object and cannot tell this from a
                ' missing row.
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSTextbox
    End Function

    ''' <summary>
    ''' Same field mapping as Populate_POSTextbox, applied to each row of the first table. If a row
    ''' throws, the Catch ends the loop and the list keeps only the rows added before it.
    ''' </summary>
    Public Shared Function Populate_POSTextboxes(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_POSTextbox)
        Dim colPOSTextboxes As New List(Of cls_POSTextbox)
        Try
            Dim eRes As TrueFalseErrorType
            eRes = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eRes <> TrueFalseErrorType.Error Then
                If eRes = TrueFalseErrorType.False Then
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typPOSTextbox As New cls_POSTextbox With {.ID = drwRow.Item("ID")}
                        With drwRow
                            typPOSTextbox.ID = .Item("ID")
                            typPOSTextbox.POSGroupID = .Item("POSGroupID")
                            typPOSTextbox.Name = .Item("Name").ToString
                            typPOSTextbox.Description = .Item("Description").ToString
                            ' The parameter lookup runs once per row although its arguments never
                            ' change, so a result of 20 rows makes 20 lookups.
                            typPOSTextbox.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POSTextbox, False).ID
                        End With
                        colPOSTextboxes.Add(typPOSTextbox)
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return colPOSTextboxes
    End Function

    ''' <summary>
    ''' Rewrites the scalar fields, then passes DataBindingList and ClickFunctionList to the sibling
    ''' classes to save against ID and ReferenceTypeID, so both must already hold stored values, as
    ''' Populate sets them. Only the UPDATE result decides the commit; the child saves return
    ''' nothing that is checked.
    ''' </summary>
    Public Shared Function UpdatePOSTextbox(ByVal typPOSTextbox As cls_POSTextbox, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQLStr As String = GetSQL_Update_POSTextbox(typPOSTextbox, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQLStr)
            ' The child saves run even when the UPDATE returned False; the rollback branch below
            ' then follows.
            clsPOSDataBinding.SavePOSDataBindings(typPOSTextbox.ID, typPOSTextbox.ReferenceTypeID, typConnection, typPOSTextbox.DataBindingList)
            clsPOSClickFunction.SavePOSClickFunctions(typPOSTextbox.ID, typPOSTextbox.ReferenceTypeID, typConnection, typPOSTextbox.ClickFunctionList)
            ' Commit is tried only after a successful UPDATE, and a failed commit also leaves
            ' bReturn False, which leads into the rollback.
            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' Rollback is attempted here as well because the exception can arise at any step after
            ' BeginTransaction.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Inserts the row, takes the new identity as ID, then inserts each attribute, data binding and
    ''' click function pointing at it. Unlike UpdatePOSTextbox, attributes are written here. Child
    ''' inserts run even if the INSERT returned False, and commit or rollback rests only on the
    ''' INSERT result.
    ''' </summary>
    Public Shared Function InsertPOSTextbox(ByVal typPOSTextbox As cls_POSTextbox, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQLStr As String = GetSQL_Insert_POSTextbox(typPOSTextbox, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQLStr)
            ' Identity is read straight after the INSERT and before any child insert, so the
            ' attributes, data bindings and click functions below are keyed to the new row.
            typPOSTextbox.ID = typConnection.dbcConnector.Identity
            ' Set here rather than taken from the caller, so an object built in memory carries the
            ' right reference type before its children are stamped.
            typPOSTextbox.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POSTextbox, False).ID
            'Gravação dos atributos
            For Each typAttribute In typPOSTextbox.AttributeList
                ' These assignments change the caller's child objects, so after the call each
                ' child holds the new textbox ID.
                typAttribute.ReferenceID = typPOSTextbox.ID
                typAttribute.ReferenceTypeID = typPOSTextbox.ReferenceTypeID
                clsPOSAttribute.InsertPOSAttribute(typAttribute, typConnection)
            Next
            For Each typDataBinding In typPOSTextbox.DataBindingList
                typDataBinding.ReferenceID = typPOSTextbox.ID
                typDataBinding.ReferenceTypeID = typPOSTextbox.ReferenceTypeID
                clsPOSDataBinding.InsertPOSDataBinding(typDataBinding, typConnection)
            Next
            For Each typClickFunction In typPOSTextbox.ClickFunctionList
                typClickFunction.ReferenceID = typPOSTextbox.ID
                typClickFunction.ReferenceTypeID = typPOSTextbox.ReferenceTypeID
                clsPOSClickFunction.InsertPOSClickFunction(typClickFunction, typConnection)
            Next
            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The connector's stored error is cleared once reported here.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Issues no DELETE: the row is kept and detached by setting POSGroupID to 0 and rewriting it
    ''' with the update SQL, then the data-binding and click-function links for this ID and
    ''' ReferenceTypeID are removed. The caller's object keeps POSGroupID 0 even if the transaction
    ''' rolls back.
    ''' </summary>
    Public Shared Function DeletePOSTextbox(ByVal typPOSTextbox As cls_POSTextbox, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            typPOSTextbox.POSGroupID = 0
            Dim sSQLStr As String = GetSQL_Update_POSTextbox(typPOSTextbox, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQLStr)
            clsPOSDataBinding.RemovePOSDataBindingLinksForControl(typPOSTextbox.ID, typPOSTextbox.ReferenceTypeID, typConnection)
            clsPOSClickFunction.RemovePOSClickFunctionsLinksForControl(typPOSTextbox.ID, typPOSTextbox.ReferenceTypeID, typConnection)
            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' ID is not listed, so the database assigns it and InsertPOSTextbox reads it back as Identity.
    ''' POSGroupID is appended as bare digits, so a value of 3 appears as the text 3 right after the
    ''' opening parenthesis, while Name and Description pass through Str2SQL to become SQL literals.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSTextbox(ByVal typPOSTextbox As cls_POSTextbox, ByVal typConnection As IConnectionVars) As String
        Dim sReturn As String = ""
        Try
            With typPOSTextbox
                sReturn = " INSERT INTO [POSTextbox] "
                sReturn += " ( "
                sReturn += "  [POSGroupID] "
                sReturn += ", [Name] "
                sReturn += ", [Description] "
                sReturn += " ) "
                sReturn += " VALUES "
                sReturn += " ( "
                sReturn += "  " & .POSGroupID
                sReturn += ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sReturn += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sReturn += " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sReturn = ""
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' The WHERE uses .ID alone, so the object must carry the stored ID; for ID 15 the text ends
    ''' with [ID]  = 15 and only that row changes.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSTextbox(ByVal typPOSTextbox As cls_POSTextbox, ByVal typConnection As IConnectionVars) As String
        Dim sReturn As String = ""
        Try
            With typPOSTextbox
                sReturn = " UPDATE [POSTextbox] "
                sReturn += " SET "
                sReturn += "  [POSGroupID] = " & .POSGroupID
                sReturn += ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sReturn += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sReturn += " WHERE "
                sReturn += " [ID] "
                sReturn += " = "
                sReturn &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sReturn = ""
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Builds a DELETE keyed only by ID; for ID 15 the text is DELETE [POSTextbox] WHERE [ID] = 15
    ''' with the spacing of the pieces joined.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSTextbox(ByVal typPOSTextbox As cls_POSTextbox, ByVal typConnection As IConnectionVars) As String
        Dim sReturn As String = ""
        Try
            sReturn = " DELETE [POSTextbox] "
            sReturn += " WHERE "
            sReturn += " [ID] = " & typPOSTextbox.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sReturn = ""
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' sCondition is inserted verbatim between FROM and GROUP BY, so it must carry its own leading
    ''' space and WHERE and cannot hold ORDER BY or GROUP BY. The empty default returns every row.
    ''' Callers write unqualified [ID] and [Name], which resolve because only one table is in the
    ''' FROM. The GROUP BY repeats all selected columns, so identical rows collapse to one.
    ''' </summary>
    Public Shared Function GetSQL_POSTextbox(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sReturn As String = ""
        Try
            sReturn = " SELECT "
            sReturn += "  [PT].[ID] "
            sReturn += ", [PT].[POSGroupID] "
            sReturn += ", [PT].[Name] "
            sReturn += ", [PT].[Description] "
            sReturn += " FROM [POSTextbox] [PT] "
            sReturn += sCondition
            sReturn += " GROUP BY "
            sReturn += "  [PT].[ID] "
            sReturn += ", [PT].[POSGroupID] "
            sReturn += ", [PT].[Name] "
            sReturn += ", [PT].[Description] "
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sReturn = ""
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Turns the ID into a WHERE clause; an unknown ID yields an empty object, not Nothing.
    ''' </summary>
    Public Shared Function GetPOSTextbox(ByVal lPOSTextboxID As Long, ByVal typConnection As IConnectionVars) As cls_POSTextbox
        Dim typPOSTextbox As New cls_POSTextbox
        Try
            typPOSTextbox = GetPOSTextbox(" WHERE [ID] = " & lPOSTextboxID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSTextbox
    End Function

    ''' <summary>
    ''' Only the first row of the result is mapped, even when the clause matches several.
    ''' </summary>
    Public Shared Function GetPOSTextbox(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_POSTextbox
        Dim typPOSTextbox As New cls_POSTextbox
        Try
            Dim sSQLStr As String = GetSQL_POSTextbox(typConnection, sSearchClause)
            typPOSTextbox = Populate_POSTextbox(typConnection.dbcConnector.GetDataSet(sSQLStr), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSTextbox
    End Function

    ''' <summary>
    ''' Same query path as GetPOSTextbox, but every matching row is mapped; errors and no matches
    ''' both give an empty list.
    ''' </summary>
    Public Shared Function GetPOSTextboxes(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_POSTextbox)
        Dim typPOSTextboxs As New List(Of cls_POSTextbox)
        Try
            Dim sSQLStr As String = GetSQL_POSTextbox(typConnection, sSearchClause)
            typPOSTextboxs = Populate_POSTextboxes(typConnection.dbcConnector.GetDataSet(sSQLStr), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSTextboxs
    End Function

    ''' <summary>
    ''' Tells whether another row already has Name equal to sCode, skipping the row whose ID is
    ''' lExceptID so a record being edited does not match itself; renaming textbox 7 passes 7. A
    ''' False from DatasetIsEmpty means rows exist, hence True. A failed query returns False, the
    ''' same answer as "no such name".
    ''' </summary>
    Public Shared Function IsExist_POSTextbox(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQLStr As String = GetSQL_POSTextbox(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQLStr)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

End Class
