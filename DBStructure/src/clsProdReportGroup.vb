' Reads, writes and rebuilds the rows that link a product to its reporting groups, each row
' holding an ID, a GroupID and a ProductID. The GetSQL_ functions build SQL text from field
' values, and the other functions run it through the connector in IConnectionVars, whose handler
' reports each caught error. PopulateReportingGroups turns the grid's dataset into an array of
' group entries on the product. SaveProductGroups then writes that array by deleting every row for
' the product and inserting one row per entry. Reading goes through GetSQL_ProdReportGroup, which
' joins the Param tables to add language-specific group code and description columns.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports System.ComponentModel
Imports DevExpress.XtraTab
Imports DevExpress.XtraEditors
Imports LANTAVIA

''' <summary>
''' Holds only shared functions and no fields, so each call depends solely on its arguments and the
''' connection passed in.
''' </summary>
Public Class clsProdReportGroup

#Region " For ProdReportGroup "

    ''' <summary>
    ''' Populates a ProdReportGroup format from a dataset
    ''' </summary>
    ''' <param name="dtsDataset">Dataset of ProdReportGroup table data</param>
    ''' <param name="lRow">Optional parameter : Row of dataset from which to populate (0-based)</param>
    ''' <remarks>If no row is specified, the row 0 is assumed</remarks>
    ''' <history>11/02/10 - Created
    ''' </history>
    Public Shared Function Populate_ProdReportGroup(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, _
                                           Optional ByVal lRow As Long = 0) As cls_ProdReportGroup

        ' This object is returned even when the dataset is empty or in error, so callers get a
        ' freshly constructed object rather than Nothing.
        Dim typProdReportGroup As New cls_ProdReportGroup

        Try
            'Make sure Dataset is exploitable
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' On Error the connector's last exception is reported and the blank object is
                ' still returned.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _
                                                      typConnection.dbcConnector.GetErrorException, vbCritical)
                ' Only a False result from DatasetIsEmpty, meaning the dataset has data, fills the
                ' object; a True result falls through and leaves it blank.
                Case TrueFalseErrorType.False
                    ' The Long row index is narrowed with CInt for the Rows indexer; a row past
                    ' the end of the table, such as lRow = 2 on a two-row table, throws and lands
                    ' in the Catch.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typProdReportGroup.ID = CLng(.Item("ID"))
                        typProdReportGroup.GroupID = CLng(.Item("GroupID"))
                        typProdReportGroup.ProductID = CLng(.Item("ProductID"))
                    End With
            End Select

        Catch excError As Exception
            ' Properties are set one at a time, so if converting ProductID throws, the returned
            ' object already carries the ID and GroupID read before it.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try

        Return typProdReportGroup

    End Function

    ''' <summary>
    ''' Updates ProdReportGroup data
    ''' </summary>
    ''' <param name="typProdReportGroup">ProdReportGroup structure to update - Data should have been Validated before calling this sub</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <remarks>No validation is performed in this function</remarks>
    ''' <history>
    ''' 11/02/10 - Created
    ''' </history>
    Public Shared Function UpdateProdReportGroup(ByVal typProdReportGroup As cls_ProdReportGroup, _
                                 ByVal typConnection As IConnectionVars) As Boolean

        Dim blnSuccess As Boolean = False
        Dim sSQL As String = ""

        Try
            'Prepare SQL statement using current field values
            sSQL = GetSQL_Update_ProdReportGroup(typProdReportGroup, typConnection)

            'Execute SQL statement
            blnSuccess = typConnection.dbcConnector.ExecSQL(sSQL)

            ' On failure the connector's transaction is rolled back before the error is reported,
            ' unlike the insert path, which only reports.
            If Not blnSuccess Then
                Call typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)

            End If

        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exc, vbCritical)
        End Try

        ' This is the ExecSQL result; an exception leaves it False.
        Return blnSuccess

    End Function

    ''' <summary>
    ''' Inserts a ProdReportGroup in Database
    ''' </summary>
    ''' <param name="typProdReportGroup">ProdReportGroup structure to insert - Data should have been Validated before calling this sub</param>
    ''' <returns>TRUE if insert is successful</returns>
    ''' <history>
    ''' 11/02/10 - Created
    ''' </history>
    Public Shared Function InsertProdReportGroup(ByVal typProdReportGroup As cls_ProdReportGroup, _
                                           ByVal typConnection As IConnectionVars) As Boolean

        Dim blnSuccess As Boolean = False
        Dim sSQL As String = ""

        Try
            'Prepare SQL statement using current field values
            sSQL = GetSQL_Insert_ProdReportGroup(typProdReportGroup, typConnection)

            'Execute SQL statement
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                blnSuccess = True
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exc, vbCritical)
        End Try

        Return blnSuccess

    End Function

    ''' <summary>
    ''' Gets SQL to insert a ProdReportGroup in Database (insert SQL without Where clause)
    ''' </summary>
    ''' <param name="typProdReportGroup">ProdReportGroup structure</param>
    ''' <history>
    ''' 11/02/10 - Created
    ''' </history>
    Public Shared Function GetSQL_Insert_ProdReportGroup(ByVal typProdReportGroup As cls_ProdReportGroup, _
                                 ByVal typConnection As IConnectionVars) As String

        GetSQL_Insert_ProdReportGroup = ""

        Try
            With typProdReportGroup

                ' ID is left out of the column list, so the new row's ID is not taken from the
                ' object.
                GetSQL_Insert_ProdReportGroup = " INSERT INTO [ProdReportGroup] "
                GetSQL_Insert_ProdReportGroup &= " ( "
                GetSQL_Insert_ProdReportGroup &= "  [GroupID] "
                GetSQL_Insert_ProdReportGroup &= ", [ProductID] "
                GetSQL_Insert_ProdReportGroup &= " ) "
                GetSQL_Insert_ProdReportGroup &= " VALUES "
                GetSQL_Insert_ProdReportGroup &= " ( "
                ' Values are concatenated unquoted as numbers; GroupID 5 and ProductID 12 give
                ' "VALUES (  5, 12 )".
                GetSQL_Insert_ProdReportGroup &= "  " & .GroupID
                GetSQL_Insert_ProdReportGroup &= ", " & .ProductID
                GetSQL_Insert_ProdReportGroup &= " ) "

            End With

        Catch excError As Exception
            ' On an exception the text returned is an EXEC of LogCriticalError naming this method,
            ' so a caller that executes it runs that procedure instead of an insert.
            GetSQL_Insert_ProdReportGroup = "EXEC LogCriticalError '" & _
                                      System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Gets SQL to Update ProdReportGroup data
    ''' </summary>
    ''' <param name="typProdReportGroup">ProdReportGroup structure to update - Data should have been Validated before calling this sub</param>
    ''' <remarks>No validation is performed in this function</remarks>
    ''' <history>
    ''' 11/02/10 - Created
    ''' </history>
    Public Shared Function GetSQL_Update_ProdReportGroup(ByVal typProdReportGroup As cls_ProdReportGroup, _
                                         ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String

        GetSQL_Update_ProdReportGroup = ""

        Try
            With typProdReportGroup

                'Prepare SQL statement using current field values
                sSQL = " UPDATE [ProdReportGroup] "
                sSQL &= " SET "

                ' With GroupID 5, ProductID 12 and ID 7 the statement becomes "UPDATE
                ' [ProdReportGroup] SET [GroupID] = 5, [ProductID] = 12 WHERE [ID] = 7", changing
                ' at most the one row with that ID.
                sSQL &= "  [GroupID] = " & .GroupID
                sSQL &= ", [ProductID] = " & .ProductID

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

                ' The result is assigned only after the whole statement is built, so a failure
                ' midway leaves it empty until the Catch replaces it.
                GetSQL_Update_ProdReportGroup = sSQL

            End With

        Catch excError As Exception
            ' Same fallback as the insert builder: the caller receives an EXEC LogCriticalError
            ' statement instead of an update.
            GetSQL_Update_ProdReportGroup = "EXEC LogCriticalError '" & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Gets SQL to delete a list of ProdReportGroup entries matching the specified Product ID
    ''' </summary>
    ''' <param name="lProductID">Product ID</param>
    ''' <returns>SQL Statement</returns>
    ''' <history>13/10/11</history>
    Public Shared Function GetSQL_Delete_ProdReportGroup(ByVal lProductID As Long, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [ProdReportGroup] "
            sSQL &= " WHERE "
            ' Removes every link row of the product, not one row; for product 12 this gives "
            ' DELETE [ProdReportGroup]  WHERE  [ProductID] = 12". SaveProductGroups runs it before
            ' re-inserting the entries.
            sSQL &= " [ProductID] = " & lProductID
        Catch exc As Exception
            sSQL = "EXEC LogCriticalError '" & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exc, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Gets SQL to to Select a ProdReportGroup from ProdReportGroup table
    ''' </summary>
    ''' <param name="sCondition">If not provided, all records will be selected</param>
    ''' <history>
    ''' 11/02/10 -- Created
    ''' </history>
    Public Shared Function GetSQL_ProdReportGroup(ByVal typConnection As IConnectionVars, _
                Optional ByVal sCondition As String = "") As String

        GetSQL_ProdReportGroup = ""

        Try

            'Prepare SQL statement
            GetSQL_ProdReportGroup = " SELECT "
            GetSQL_ProdReportGroup &= "  [ProdReportGroup].[ID] "
            GetSQL_ProdReportGroup &= ", [ProdReportGroup].[GroupID] "
            GetSQL_ProdReportGroup &= ", [ProdReportGroup].[ProductID] "
            ' The column text comes from clsCommonFunctions.GetSQL_MLField, given the field name,
            ' the Param and Param_ML aliases and the result alias; the GroupCode alias is the
            ' column PopulateReportingGroups checks.
            GetSQL_ProdReportGroup &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Group", "P_Group_ML", "GroupCode")
            GetSQL_ProdReportGroup &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_Group", "P_Group_ML", "GroupDesc")

            GetSQL_ProdReportGroup &= " FROM [ProdReportGroup] "

            ' LEFT JOINs keep link rows whose group has no Param row or no translation, so every
            ' ProdReportGroup row still appears.
            GetSQL_ProdReportGroup &= " LEFT JOIN Param AS P_Group ON P_Group.ID = ProdReportGroup.GroupID "
            GetSQL_ProdReportGroup &= " LEFT JOIN Param_ML AS P_Group_ML ON (P_Group_ML.ParamID = P_Group.ID "
            ' The language filter sits in the ON clause rather than a WHERE, so a missing
            ' translation yields null language columns instead of dropping the row.
            GetSQL_ProdReportGroup &= " AND P_Group_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"

            ' The condition is appended verbatim after the joins, so it must bring its own clause
            ' keyword, as in "WHERE ProductID = 12"; an empty condition selects all rows.
            GetSQL_ProdReportGroup &= sCondition

        Catch excError As Exception
            GetSQL_ProdReportGroup = "EXEC LogCriticalError '" & _
                                  System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Deletes a ProdReportGroup in Database
    ''' </summary>
    ''' <param name="lID">ID id of Record to delete</param>
    ''' <returns>True if deletion is successful</returns>
    ''' <history>
    ''' 11/02/10 - Created
    ''' </history>
    Public Shared Function DeleteProdReportGroup(ByVal lID As Long, ByVal typConnection As IConnectionVars) As Boolean

        Dim sSQL As String = ""

        Try
            'Prepare SQL statement
            sSQL = " DELETE FROM [ProdReportGroup] "
            sSQL &= " WHERE ID = " & lID

            ' A False from ExecSQL is returned as is without calling the handler; only exceptions
            ' are reported, and they yield False.
            DeleteProdReportGroup = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, vbCritical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The search clause is passed straight to GetSQL_ProdReportGroup and only row 0 of the result
    ''' is used; no match gives a blank object.
    ''' </summary>
    Public Shared Function GetProdReportGroup(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_ProdReportGroup

        Dim typProdReportGroup As New cls_ProdReportGroup

        Try
            Dim sSQL As String = ""

            'Make a SQL statement using proper SQL
            sSQL = GetSQL_ProdReportGroup(typConnection, sSearchClause)

            'Populate ProdReportGroup using dataset values
            typProdReportGroup = Populate_ProdReportGroup(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try

        Return typProdReportGroup

    End Function

    ''' <summary>
    ''' Replaces all of the product's group links. Every row for the product is deleted, then one
    ''' row is inserted per entry in ReportingGroups, each statement run through ExecTransaction on
    ''' its own.
    ''' </summary>
    Public Shared Function SaveProductGroups(ByVal typProduct As cls_Product, ByVal typConnection As IConnectionVars) As Boolean

        Try
            Dim blnSuccess As Boolean
            Dim sSQL As String = ""

            'First : Delete all Product Groups
            sSQL = GetSQL_Delete_ProdReportGroup(typProduct.ID, typConnection)

            blnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' If the delete fails, no inserts are attempted.
            If Not blnSuccess Then Return False

            'No report group
            If typProduct.ReportingGroups Is Nothing Then Return True

            'No report group
            If typProduct.ReportingGroups.Length = 0 Then Return True

            Dim intIdx As Integer
            For intIdx = 0 To typProduct.ReportingGroups.Length - 1
                ' ProductID is overwritten on each entry in the product's own array, so entries
                ' built before the product had its ID are written against it.
                typProduct.ReportingGroups(intIdx).ProductID = typProduct.ID
                sSQL = GetSQL_Insert_ProdReportGroup(typProduct.ReportingGroups(intIdx), typConnection)
                blnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                ' The first failing insert stops the loop; the delete and earlier inserts are not
                ' undone here.
                If Not blnSuccess Then Exit For

            Next intIdx

            ' The result is the outcome of the last statement run.
            Return blnSuccess

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    Public Shared Function GetProductGroups(ByVal lProductID As Long, ByVal typConnection As IConnectionVars) As DataView

        Try
            Dim dtsSupplierGroup As DataSet
            Dim dtvProductGroup As DataView = Nothing
            Dim sSQL As String = ""

            ' For product 12 the condition becomes "WHERE ProductID = 12".
            sSQL = GetSQL_ProdReportGroup(typConnection, "WHERE ProductID = " & lProductID)

            dtsSupplierGroup = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only Error ends with Nothing; both empty and non-empty datasets get a DataView, so a
            ' product with no groups yields an empty view.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSupplierGroup)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _
                                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else

                    gcmlFunction.SetDefault(dtsSupplierGroup, "")

                    dtvProductGroup = New DataView(dtsSupplierGroup.Tables(0))
            End Select

            Return dtvProductGroup

        Catch exc As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exc, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception, which has already been reported.
        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds typProduct.ReportingGroups from the rows bound to the grid and returns False on a
    ''' data error, a validation error or an exception.
    ''' </summary>
    Public Shared Function PopulateReportingGroups(ByVal grdReportGroup As LANTAVIAGrid.XtraDBGrid, ByVal typProduct As cls_Product, ByVal typConnection As IConnectionVars) As Boolean

        Try
            Dim intIdx As Integer
            Dim intPreviousLen As Integer
            Dim dtsSupplierGroup As DataSet

            With grdReportGroup
                'Colum indexes
                Dim strGroupCode As String = CStr(.TableStyles(0).GridColumnStyles(.ColIndex("GroupCode")).HeaderText)
            End With

            ' The array is reset before the rebuild, so if a later row fails validation the
            ' product keeps only the entries added before that row.
            typProduct.ReportingGroups = New cls_ProdReportGroup() {}

            'Get suppler groups data table
            dtsSupplierGroup = (CType(grdReportGroup.DataSource, DataView)).Table.DataSet
            Call gcmlFunction.MakeDefault(dtsSupplierGroup, "")

            ' Only Error aborts; an empty dataset runs the loop zero times and returns True with
            ' an empty array.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSupplierGroup)
                Case TrueFalseErrorType.Error : Return False
            End Select

            With dtsSupplierGroup.Tables(0)
                For intIdx = 0 To .Rows.Count - 1
                    With .Rows(intIdx)
                        'Update Group
                        'Reminder : In supplier, the group field is a Combobox
                        If .Item("GroupCode").ToString <> "" And .Item("GroupID") = 0 Then
                            Call clsCommonFunctions.ShowCellError("stdInvalid", grdReportGroup, "GroupCode", intIdx, typConnection)
                            Return False
                        End If

                        ' Rows with GroupID 0 and a blank code are skipped; rows with GroupIDs 5,
                        ' 0 and 9 give an array of two entries.
                        If .Item("GroupID") > 0 Then
                            intPreviousLen = typProduct.ReportingGroups.Length
                            With typProduct
                                ' ReDim Preserve with upper bound intPreviousLen grows the array
                                ' by one while keeping earlier entries, so the new slot is at
                                ' index intPreviousLen.
                                ReDim Preserve .ReportingGroups(intPreviousLen)
                            End With
                            ' Populate_ProdReportGroup reads table 0 of the same dataset at
                            ' intIdx, so each entry matches the row being checked; its ID is
                            ' copied too, but the insert SQL does not use it.
                            typProduct.ReportingGroups(intPreviousLen) = clsProdReportGroup.Populate_ProdReportGroup(dtsSupplierGroup, typConnection, intIdx)

                        End If

                    End With
                Next intIdx
            End With

            Return True

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region 'ProdReportGroup Data Access

End Class
