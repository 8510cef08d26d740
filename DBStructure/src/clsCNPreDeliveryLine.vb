Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Public Class clsCNPreDeliveryLine

    Public Shared Function Populate_TMS_CNPreDeliveryLine(dtsDataset As DataSet, typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TMS_CNPreDeliveryLine
        'Description: No Description
        'Inputs     : dtsDataset - Dataset of the select fields
        '             iRow - Selected row on the dataset
        'Returns    : 
        'Notes      : 

        Dim drRow As DataRow
        Dim nReturnValue As TrueFalseErrorType
        Dim nNewTMS_CNPreDeliveryLine As New cls_TMS_CNPreDeliveryLine

        Try
            'Check the dataset
            nReturnValue = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            'Checking if the dataset returned error
            If nReturnValue <> TrueFalseErrorType.ErrorOnMethod Then
                'Checking if the dataset is empty, wich means assigned or no records found acording with the serach arguments
                If nReturnValue = TrueFalseErrorType.False Then
                    ' iRow must be a valid row index. An out-of-range value throws, is caught
                    ' below, and a blank object is returned.
                    drRow = dtsDataset.Tables(0).Rows(iRow)

                    With nNewTMS_CNPreDeliveryLine
                        .ID = drRow("ID")
                        .ConsignmentID = drRow("ConsignmentID")
                        .CNPreDeliveryID = drRow("CNPreDeliveryID")
                        ' A NULL date leaves ConfirmedDeliveryDate at the default of a new object.
                        If Not IsDBNull(drRow("ConfirmedDeliveryDate")) Then
                            .ConfirmedDeliveryDate = drRow("ConfirmedDeliveryDate")
                        End If
                        ' ToString turns a NULL Notes value into an empty string.
                        .Notes = drRow("Notes").ToString
                    End With

                    drRow = Nothing
                End If
            Else
                ' On a dataset error, as on an empty result, the caller still gets a new,
                ' unpopulated object, so "not found" and "error" look alike apart from the handler
                ' call.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        'Return the populated object
        Return nNewTMS_CNPreDeliveryLine
    End Function

    Public Shared Function InsertPreDeliveryLines(typCNPreDelivery As cls_TMS_CNPreDelivery, typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean

        Try
            Dim sSQL As String = ""

            ' Each line is given the header's ID before its insert is built, so the pre-advice
            ' must already hold its saved ID.
            For Each CNPreDeliveryLine As cls_TMS_CNPreDeliveryLine In typCNPreDelivery.CNPreDeliveryLines
                ' Insert into PreDeliveryLine table
                CNPreDeliveryLine.CNPreDeliveryID = typCNPreDelivery.ID
                ' This uses = rather than &, so each pass starts a fresh batch holding only this
                ' line's insert and its consignment update.
                sSQL = GetSQL_Insert_TMS_CNPreDeliveryLine(CNPreDeliveryLine, typConnection) & vbNewLine

                ' Update the consignment to reflect the pre-advice outcome

                If typCNPreDelivery.ConfirmationResultID = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", 1, ReturnTypes.NumField1, False) Then

                    sSQL = sSQL & "UPDATE TMS_Consignment SET PreDeliveryCompleted = 1, PreDeliveryBookinDate = " & typConnection.dbcConnector.Date2SQL(CNPreDeliveryLine.ConfirmedDeliveryDate)
                    sSQL = sSQL & ", PreDeliveryRejected = 0 "
                    sSQL = sSQL & " WHERE ID = " & CNPreDeliveryLine.ConsignmentID

                End If

                ' A rejection clears PreDeliveryCompleted but leaves PreDeliveryBookinDate as it
                ' was.
                If typCNPreDelivery.ConfirmationResultID = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", 9, ReturnTypes.NumField1, False) Then

                    sSQL = sSQL & "UPDATE TMS_Consignment SET PreDeliveryCompleted = 0, PreDeliveryRejected = 1 WHERE ID = " & CNPreDeliveryLine.ConsignmentID

                End If

                ' The insert and the consignment update go out together in one ExecTransaction
                ' call per line. Lines handled in earlier passes are not undone here when a later
                ' line fails.
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

                'Update the delivery instructions
                If bReturn Then
                    ' Delivery instructions are updated only after this line's SQL has succeeded,
                    ' so a failed insert never changes the instructions.
                    bReturn = clsCNPreDelivery.UpdateInstructions(CNPreDeliveryLine, typConnection)
                End If

                ' The first failing line stops the loop, and any lines after it are not processed.
                If Not bReturn Then
                    Return bReturn
                End If

            Next

            ' With no lines in CNPreDeliveryLines the loop never runs, so bReturn keeps its
            ' default and the method returns False.
            Return bReturn

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception also ends the loop, and lines already executed in earlier passes
            ' remain.
            Return False
        End Try
    End Function

#Region "Database Manipulation"

    'Description: This class populate the table TMS_CNPreDeliveryLine.
    '             The table TMS_CNPreDeliveryLine is a child table of CNPreDelivery.
    '             The CNPreDelivery contains all the predeliveries with it's content. 
    '             This functions provide the SQL to insert, edit and delete the table.

#Region "Insert CNPreDeliveryLine"
    Public Shared Function GetSQL_Insert_TMS_CNPreDeliveryLine(typTMS_CNPreDeliveryLine As cls_TMS_CNPreDeliveryLine, typConnection As IConnectionVars) As String
        'Description: Function to generate the Insert SQL from an Object
        'Inputs     : Object with the values to be inserted
        'Returns    : SQL
        'Notes      : 

        Dim sSql As String = ""

        Try
            'Map the object
            With typTMS_CNPreDeliveryLine

                'Pre-Defined Insert Sql
                sSql = " INSERT INTO [TMS_CNPreDeliveryLine] "
                sSql = sSql & " ( "
                sSql = sSql & "  [ConsignmentID] "
                sSql = sSql & ", [CNPreDeliveryID] "
                sSql = sSql & ", [ConfirmedDeliveryDate] "
                sSql = sSql & ", [Notes] "
                sSql = sSql & " ) "
                sSql = sSql & " VALUES "
                sSql = sSql & " ( "
                sSql = sSql & "  " & .ConsignmentID
                sSql = sSql & ", " & .CNPreDeliveryID
                sSql = sSql & ", " & typConnection.dbcConnector.Date2SQL(.ConfirmedDeliveryDate)
                sSql = sSql & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSql = sSql & " ) "
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An empty string signals failure, and callers get no other sign.
            sSql = ""
        End Try
        'Return the generated SQL
        Return sSql
    End Function
#End Region

#Region "Update CNPreDeliveryLine"
    Public Shared Function GetSQL_Update_TMS_CNPreDeliveryLine(typTMS_CNPreDeliveryLine As cls_TMS_CNPreDeliveryLine, typConnection As IConnectionVars) As String
        'Description: Function to generate the Update SQL from an Object
        'Inputs     : Object with the values to be update
        'Returns    : SQL
        'Notes      : 

        Dim sSql As String = ""

        Try
            'Map the object
            With typTMS_CNPreDeliveryLine

                'Pre-Defined Update Sql
                sSql = " UPDATE [TMS_CNPreDeliveryLine] "
                sSql = sSql & " SET "
                ' Every column is rewritten, so the object must carry the current ConsignmentID
                ' and CNPreDeliveryID as well as the fields being changed.
                sSql = sSql & "  [ConsignmentID] = " & .ConsignmentID
                sSql = sSql & ", [CNPreDeliveryID] = " & .CNPreDeliveryID
                sSql = sSql & ", [ConfirmedDeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.ConfirmedDeliveryDate)
                sSql = sSql & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSql = sSql & " WHERE "
                sSql = sSql & " [ID] "
                sSql = sSql & " = "
                sSql = sSql & .ID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSql = ""
        End Try
        'Return the generated SQL
        Return sSql
    End Function
#End Region

#Region "Delete CNPreDeliveryLine"
    Public Shared Function GetSQL_Delete_TMS_CNPreDeliveryLine(typTMS_CNPreDeliveryLine As cls_TMS_CNPreDeliveryLine, typConnection As IConnectionVars) As String
        'Description: This SQL is only made with the primary keys
        'Inputs     : Object with the ID of the record to be deleted
        'Returns    : Delete SQL
        'Notes      : 

        Dim sSql As String = ""

        Try
            'Pre-Defined Delete Sql
            sSql = " DELETE [TMS_CNPreDeliveryLine] "
            sSql = sSql & " WHERE "
            sSql = sSql & " [ID] = " & typTMS_CNPreDeliveryLine.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSql = ""
        End Try
        'Return the generated SQL
        Return sSql
    End Function
#End Region

#End Region

#Region "SELECT SQL"

    Public Shared Function GetSQL_TMS_CNPreDeliveryLine(typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        'Description: Function to generate the SQL from the Table 
        'Inputs     : Optional condition (SQL)
        'Returns    : SQL - SELECT
        'Notes      : The optional condition is appended to the SQL

        Dim sSqlStr As String = ""

        Try
            'Pre-Defined Select Sql

            sSqlStr = " SELECT "
            sSqlStr = sSqlStr & "  [ID] "
            sSqlStr = sSqlStr & ", [ConsignmentID] "
            sSqlStr = sSqlStr & ", [CNPreDeliveryID] "
            sSqlStr = sSqlStr & ", [ConfirmedDeliveryDate] "
            sSqlStr = sSqlStr & ", [Notes] "
            sSqlStr = sSqlStr & " FROM [TMS_CNPreDeliveryLine] "
            ' The condition is appended as given, so it must begin with a space and its own
            ' keyword. An empty condition selects every row.
            sSqlStr = sSqlStr & sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSqlStr = ""
        End Try

        Return sSqlStr

    End Function

    Public Shared Function GetTMS_CNPreDeliveryLine(lTMS_CNPreDeliveryLineID As Long, typConnection As IConnectionVars) As cls_TMS_CNPreDeliveryLine
        'Description: Function to generate populated return Table_Entity based on the id
        '             Will return a Table_Entity object
        'Inputs     : ID - of the record to be returned
        '             typConnection - Is the object holding the connection variables
        'Returns    : cls_TMS_CNPreDeliveryLine object
        'Notes      : 

        Dim typReturn As New cls_TMS_CNPreDeliveryLine

        Try
            ' The leading space keeps WHERE apart from the table name when it is appended.
            typReturn = GetTMS_CNPreDeliveryLine(" WHERE [ID] = " & lTMS_CNPreDeliveryLineID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function

    Public Shared Function GetTMS_CNPreDeliveryLine(sSearchClause As String, typConnection As IConnectionVars) As cls_TMS_CNPreDeliveryLine
        'Description: Function to generate populated return Table_Entity based on the SearchClause
        '             Will return a Table_Entity object
        'Inputs     : SearchClause - SQL piece with the search condition
        '             typConnection - Is the object holding the connection variables
        'Returns    : TMS_CNPreDeliveryLine object
        'Notes      : 

        Dim typReturn As New cls_TMS_CNPreDeliveryLine

        Try
            Dim sSelectSql As String = ""

            sSelectSql = GetSQL_TMS_CNPreDeliveryLine(typConnection, sSearchClause)

            ' Only the first returned row is mapped, because iRow defaults to 0. Any further
            ' matches are ignored.
            typReturn = Populate_TMS_CNPreDeliveryLine(typConnection.dbcConnector.GetDataSet(sSelectSql), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function

#End Region

End Class
