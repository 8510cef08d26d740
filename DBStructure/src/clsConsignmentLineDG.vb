' Maps the dangerous-goods detail rows of consignment lines to and from cls_TMS_ConsignmentLineDG
' objects, using SQL text built by concatenation and run through typConnection.dbcConnector. Reads
' go through GetSQL_TMS_ConsignmentLineDG, which wraps a join to the consignment line table so
' callers can filter on ConsignmentID; Populate_TMS_ConsignmentLineDG then copies one DataView row
' into an object. Writes use the insert, update and delete builders, either run singly or chosen
' per item by SaveConsignmentLineDGs. PopulateLineDGClasses and SaveConsignmentLineDGs work as a
' pair, since rows loaded with no DG class come back marked deleted so the next save removes them.
' Exceptions are caught and passed to chlHandler.Err_Handler.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Has only Shared functions, so it is used without an instance and keeps no state between calls.
''' </summary>
Public Class clsConsignmentLineDG

    ''' <summary>
    ''' Reads row iRow as counted through the view's current RowFilter and sort, not the table's row
    ''' order, which is why PopulateLineDGClasses can pass an index taken from its filtered view.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentLineDG(ByVal dtvLines As DataView, ByVal typConnection As IConnectionVars, Optional iRow As Integer = 0) As cls_TMS_ConsignmentLineDG
        Dim typTMS_ConsignmentLineDG As New cls_TMS_ConsignmentLineDG
        Try

            ' A missing view or table is reported with the connector's last error, and the blank
            ' object is returned.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                ' Past the last visible row, the new object comes back unfilled with no error. For
                ' example, iRow 0 on an empty view gives 0 > -1. GetTMS_ConsignmentLineDG depends
                ' on this when its search finds nothing.
                If iRow > dtvLines.Count - 1 Then
                    Return typTMS_ConsignmentLineDG
                End If

                Dim drData As DataRowView = dtvLines.Item(iRow)


                ' Numeric and flag columns are assigned straight from the Object, while the two
                ' text columns go through ToString. A DBNull in a numeric column throws into the
                ' Catch, leaving the fields set before it filled.
                typTMS_ConsignmentLineDG.ID = drData.Item("ID")
                typTMS_ConsignmentLineDG.ConsignmentLineID = drData.Item("ConsignmentLineID")
                typTMS_ConsignmentLineDG.DGClassID = drData.Item("DGClassID")
                typTMS_ConsignmentLineDG.DGUNIDNumber = drData.Item("DGUNIDNumber").ToString()
                typTMS_ConsignmentLineDG.DGWeight = drData.Item("DGWeight")
                typTMS_ConsignmentLineDG.LimitedDGQuantityFlag = drData.Item("LimitedDGQuantityFlag")
                typTMS_ConsignmentLineDG.SubsidiaryDGClassID = drData.Item("SubsidiaryDGClassID")
                typTMS_ConsignmentLineDG.DGShippingDesc = drData.Item("DGShippingDesc").ToString()
                typTMS_ConsignmentLineDG.DGPackGroupID = drData.Item("DGPackGroupID")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ConsignmentLineDG
    End Function

    ''' <summary>
    ''' Runs one UPDATE keyed on the object's ID and returns the connector's success flag. A False
    ''' result is also reported using the connector's last error.
    ''' </summary>
    Public Shared Function UpdateTMS_ConsignmentLineDG(ByVal typTMS_ConsignmentLineDG As cls_TMS_ConsignmentLineDG, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_TMS_ConsignmentLineDG(typTMS_ConsignmentLineDG, typConnection)

            blnReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            If blnReturn = False Then
                'Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function
    ''' <summary>
    ''' Writes decWeight to the [Weight] column of the row whose ID is lConsignmentLineDGID, with
    ''' both numbers placed directly into the SQL text, and returns the connector's success flag.
    ''' </summary>
    Public Shared Function UpdateWeight(lConsignmentLineDGID As Long, decWeight As Decimal, typConnection As IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim sSQL As String = " UPDATE [TMS_ConsignmentLineDG] "
            sSQL &= " SET [Weight] = " & decWeight
            sSQL &= " WHERE [ID] = " & lConsignmentLineDGID

            blnReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            If blnReturn = False Then
                'Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' ID is left out of the insert and is not read back, so the object keeps its old ID after a
    ''' successful insert.
    ''' </summary>
    Public Shared Function InsertTMS_ConsignmentLineDG(ByVal typTMS_ConsignmentLineDG As cls_TMS_ConsignmentLineDG, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_TMS_ConsignmentLineDG(typTMS_ConsignmentLineDG, typConnection)

            blnReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            If blnReturn = False Then
                'Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Writes each DG item of one line with its own ExecTransaction call and returns False at the
    ''' first failing statement, without trying the rest. An empty collection returns True without
    ''' touching the database.
    ''' </summary>
    Public Shared Function SaveConsignmentLineDGs(ByVal typConsignmentLine As cls_TMS_ConsignmentLine, lConsignmentID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim hshLines As New Hashtable
            For Each typLineDG As cls_TMS_ConsignmentLineDG In typConsignmentLine.ConsignmentLinesDG
                ' This has to run before the SQL is built, because both the insert and update
                ' builders write ConsignmentLineID from the item. The parent line's ID must
                ' already be assigned, or 0 is written.
                typLineDG.ConsignmentLineID = typConsignmentLine.ID 'In case the consignment line is a new record and thus has an ID of 0.
                ' The deleted flag is tested before ID, so an existing item (ID > 0) that was
                ' removed gets deleted rather than updated.
                If typLineDG._IsDeleted = True Then
                    'Delete
                    sSQL = GetSQL_Delete_TMS_ConsignmentLineDG(typLineDG.ID, typConnection)
                ElseIf typLineDG.ID > 0 Then
                    'Update
                    sSQL = GetSQL_Update_TMS_ConsignmentLineDG(typLineDG, typConnection)
                Else
                    'Create
                    sSQL = GetSQL_Insert_TMS_ConsignmentLineDG(typLineDG, typConnection)
                End If

                If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds ConsignmentLinesDG for every line of the consignment from one view. It loads that
    ''' view with a single ConsignmentID query only when the caller passes none. The view's
    ''' RowFilter is changed and stays set to the last line's filter afterwards.
    ''' </summary>
    Public Shared Function PopulateLineDGClasses(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars, Optional ByVal dtvDGClasses As DataView = Nothing) As Boolean
        Try

            ' This single WHERE works because the derived table exposes ConsignmentID from the
            ' joined line. For example, consignment 42 appends "WHERE ConsignmentID = 42" after
            ' the alias.
            If dtvDGClasses Is Nothing Then dtvDGClasses = typConnection.dbcConnector.GetDataView(clsConsignmentLineDG.GetSQL_TMS_ConsignmentLineDG("WHERE " & "ConsignmentID" & " = " & typConsignment.ID, typConnection))
            For Each typConsignmentLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                ' Clearing first discards any in-memory items not yet saved, including ones
                ' already marked deleted.
                typConsignmentLine.ConsignmentLinesDG.Clear()
                ' Narrowing the view to one line's rows makes iIndex count within that line,
                ' matching how Populate picks rows by view position. A line with ID 0 matches
                ' nothing and ends up with an empty list.
                dtvDGClasses.RowFilter = "ConsignmentLineID" & " = " & typConsignmentLine.ID
                For iIndex As Integer = 0 To dtvDGClasses.Count - 1
                    ' A row with a DG class above zero becomes a live item. A row with no class
                    ' but a stored ID is loaded marked deleted, so the next save removes it. A row
                    ' with neither is skipped.
                    If dtvDGClasses.Item(iIndex).Item("DGClassID") > 0 Then
                        Dim typConsignmentDG As cls_TMS_ConsignmentLineDG = clsConsignmentLineDG.Populate_TMS_ConsignmentLineDG(dtvDGClasses, typConnection, iIndex)
                        typConsignmentLine.ConsignmentLinesDG.Add(typConsignmentDG)
                    ElseIf dtvDGClasses.Item(iIndex).Item("ID") > 0 Then
                        Dim typConsignmentDG As cls_TMS_ConsignmentLineDG = clsConsignmentLineDG.Populate_TMS_ConsignmentLineDG(dtvDGClasses, typConnection, iIndex)
                        typConsignmentDG._IsDeleted = True
                        typConsignmentLine.ConsignmentLinesDG.Add(typConsignmentDG)
                    End If
                Next
            Next

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Numeric fields are appended in their VB string form, and the two text fields go through
    ''' Str2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentLineDG(ByVal typTMS_ConsignmentLineDG As cls_TMS_ConsignmentLineDG, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typTMS_ConsignmentLineDG
                strSQL = " INSERT INTO [TMS_ConsignmentLineDG] "
                strSQL &= " ( "
                strSQL &= "  [ConsignmentLineID] "
                strSQL &= ", [DGClassID] "
                strSQL &= ", [DGUNIDNumber] "
                strSQL &= ", [DGWeight] "
                strSQL &= ", [LimitedDGQuantityFlag] "
                strSQL &= ", [SubsidiaryDGClassID] "
                strSQL &= ", [DGShippingDesc] "
                strSQL &= ", [DGPackGroupID] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .ConsignmentLineID
                strSQL &= ", " & .DGClassID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                strSQL &= ", " & .DGWeight
                strSQL &= ", " & .LimitedDGQuantityFlag
                strSQL &= ", " & .SubsidiaryDGClassID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                strSQL &= ", " & .DGPackGroupID
                strSQL &= " ) "
            End With
        Catch ex As Exception
            ' The fallback is an executable statement naming this method, so a caller such as
            ' SaveConsignmentLineDGs runs it in place of the failed insert instead of receiving an
            ' empty string.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Every column, including ConsignmentLineID, is rewritten, so the object must hold all current
    ''' values and not only the changed ones.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentLineDG(ByVal typTMS_ConsignmentLineDG As cls_TMS_ConsignmentLineDG, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typTMS_ConsignmentLineDG
                strSQL = " UPDATE [TMS_ConsignmentLineDG] "
                strSQL &= " SET "
                strSQL &= "  [ConsignmentLineID] = " & .ConsignmentLineID
                strSQL &= ", [DGClassID] = " & .DGClassID
                strSQL &= ", [DGUNIDNumber] = " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                strSQL &= ", [DGWeight] = " & .DGWeight
                strSQL &= ", [LimitedDGQuantityFlag] = " & .LimitedDGQuantityFlag
                strSQL &= ", [SubsidiaryDGClassID] = " & .SubsidiaryDGClassID
                strSQL &= ", [DGShippingDesc] = " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                strSQL &= ", [DGPackGroupID] = " & .DGPackGroupID
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With
        Catch ex As Exception
            ' Same fallback as the insert builder, naming this method instead.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function
    ''' <summary>
    ''' Builds a delete by primary key. For example, 17 gives " DELETE [TMS_ConsignmentLineDG] WHERE
    ''' [ID] = 17".
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentLineDG(lConsignmentLineDGID As Long, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [TMS_ConsignmentLineDG] WHERE [ID] = " & lConsignmentLineDGID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Aliasing the derived table with the DG table's own name lets sCondition filter on
    ''' ConsignmentID and on the DG columns alike. sCondition is appended verbatim, so it must carry
    ''' its own WHERE keyword, or be empty to return all rows.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ConsignmentLineDG(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT * FROM ("
            strSQL &= " SELECT "
            strSQL &= "  " & "[TMS_ConsignmentLineDG].[ID] "
            strSQL &= ", " & "[TMS_ConsignmentLineDG].[ConsignmentLineID] "
            strSQL &= ", " & "[TMS_ConsignmentLineDG].[DGClassID] "
            strSQL &= ", " & "[TMS_ConsignmentLineDG].[DGUNIDNumber] "
            strSQL &= ", " & "[TMS_ConsignmentLineDG].[DGWeight] "
            strSQL &= ", " & "[TMS_ConsignmentLineDG].[LimitedDGQuantityFlag] "
            strSQL &= ", " & "[TMS_ConsignmentLineDG].[SubsidiaryDGClassID] "
            strSQL &= ", " & "[TMS_ConsignmentLineDG].[DGShippingDesc] "
            strSQL &= ", " & "[TMS_ConsignmentLineDG].[DGPackGroupID] "
            ' ConsignmentID is carried only for filtering, since Populate_TMS_ConsignmentLineDG
            ' does not read it.
            strSQL &= ", " & "[TMS_ConsignmentLine].[ConsignmentID] "

            strSQL &= " FROM " & "[TMS_ConsignmentLineDG] "
            strSQL &= " INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_ConsignmentLineDG.ConsignmentLineID "
            strSQL &= ") AS TMS_ConsignmentLineDG "
            strSQL &= sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Delegates to the search-clause overload. An ID that matches nothing gives an object with
    ''' default field values.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentLineDG(ByVal lConsignmentLineDGID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_ConsignmentLineDG
        Dim typTMS_ConsignmentLineDG As New cls_TMS_ConsignmentLineDG

        Try

            typTMS_ConsignmentLineDG = clsConsignmentLineDG.GetTMS_ConsignmentLineDG(" WHERE [ID] = " & lConsignmentLineDGID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ConsignmentLineDG
    End Function

    ''' <summary>
    ''' Only the first row of the result is used, so further matches are ignored. With no match,
    ''' Populate's blank object is returned.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentLineDG(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_ConsignmentLineDG
        Dim typTMS_ConsignmentLineDG As New cls_TMS_ConsignmentLineDG

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_ConsignmentLineDG(sSearchClause, typConnection)

            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            typTMS_ConsignmentLineDG = clsConsignmentLineDG.Populate_TMS_ConsignmentLineDG(New DataView(dstData.Tables(0)), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ConsignmentLineDG
    End Function

    ''' <summary>
    ''' Of DatasetIsEmpty's outcomes, Error is reported and gives an empty list, True gives an empty
    ''' list silently, and False yields one item per row in query order.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentLineDGList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_ConsignmentLineDG)
        Dim lstReturn As New List(Of cls_TMS_ConsignmentLineDG)
        Try
            Dim sSQL As String = GetSQL_TMS_ConsignmentLineDG(sSearchClause, typConnection)
            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case TrueFalseErrorType.Error
                    'Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim dtvRecords As New DataView(dstData.Tables(0))

                    ' The table's row count equals the view's count here because the new view has
                    ' no filter or sort.
                    For iIndex As Integer = 0 To dstData.Tables(0).Rows.Count - 1
                        lstReturn.Add(clsConsignmentLineDG.Populate_TMS_ConsignmentLineDG(dtvRecords, typConnection, iIndex))
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstReturn
    End Function

End Class
