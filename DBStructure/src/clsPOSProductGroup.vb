' Maps rows of the POSProductGroup table to cls_POSProductGroup objects and back by building SQL
' text and handing it to the connector on the supplied IConnectionVars. Reads go from
' GetPOSProductGroup or GetPOSProductGroups to GetSQL_POSProductGroup, then to the connector's
' GetDataSet, then to the Populate_ functions. Writes go from Insert, Update or Delete to the
' matching GetSQL_ builder, then to ExecTransaction between BeginTransaction and
' CommitTransaction. No state is kept between calls. Every method catches its own exceptions and
' passes them to chlHandler.Err_Handler, so callers get defaults (a blank object, an empty list,
' False or "") rather than exceptions.
Imports DBConnector
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsPOSProductGroup

	''' <summary>
    ''' Populate the ProductGroup object with values from the dataset
    ''' </summary>
    ''' <param name="dtsDataset"></param>
    ''' <param name="iRow"></param>
    ''' <returns>The Populated cls_POSProductGroup object</returns>
    ''' <remarks>Single Record Usage Only</remarks>
    Public Shared Function Populate_POSProductGroup(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSProductGroup

        ' Created before the Try, so a blank object comes back when the dataset is empty, when the
        ' connector reports an error, or when reading a column fails.
        Dim typPOSProductGroup As New cls_POSProductGroup

        Try

            ' Only the Error and False outcomes are handled. A True result (an empty dataset)
            ' skips population and returns the default object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' iRow defaults to 0, so callers that pass nothing get the first row of the
                    ' first table. An iRow past the last row throws and is handled by the Catch.
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' Column values arrive as Object and are converted implicitly to the
                        ' property types. A DBNull in any of these columns throws, and the object
                        ' is returned partly filled.
                        typPOSProductGroup.ID = .Item("ID")
						typPOSProductGroup.POSProductID = .Item("POSProductID")
						typPOSProductGroup.POSGroupID = .Item("POSGroupID")
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSProductGroup

    End Function


    ''' <summary>
    ''' Populate the ProductGroup object with values from the dataset
    ''' </summary>
    ''' <param name="dtsDataset"></param>
    ''' <returns>The Populated List of cls_POSProductGroup object</returns>
    ''' <remarks>Multiple Record Usage Only</remarks>
    Public Shared Function Populate_POSProductGroups(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_POSProductGroup)

        ' Starts empty, so an empty dataset or a reported error returns an empty list. An
        ' exception mid-loop returns only the rows read before the failure.
        Dim typPOSProductGroups As New List(Of cls_POSProductGroup)

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each dtrDataRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typitem As New cls_POSProductGroup With {
							.ID = dtrDataRow.Item("ID")
						}
                        With dtrDataRow
                            typitem.ID = .Item("ID")
							typitem.POSProductID = .Item("POSProductID")
							typitem.POSGroupID = .Item("POSGroupID")
                            ' The Add comes after all three columns are converted, so a row that
                            ' fails conversion is never appended, and the loop stops there.
                            typPOSProductGroups.Add(typitem)
                        End With
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSProductGroups

    End Function

    ''' <summary>
    ''' Updates the POSProductGroup Record
    ''' </summary>
    ''' <param name="typPOSProductGroup">cls_POSProductGroup Object</param>
    ''' <returns>True/False</returns>
    ''' <remarks>ByVal</remarks>
    Public Shared Function UpdatePOSProductGroup(ByVal typPOSProductGroup As cls_POSProductGroup, ByVal typConnection As IConnectionVars) As Boolean

        ' Starts False, so an exception before the commit makes the method return False.
        Dim bolReturn As Boolean = False

        Try
            Dim strSQL As String = ""
            Call typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Update_POSProductGroup(typPOSProductGroup, typConnection)
            bolReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' The commit runs only after a successful execute, and its own result replaces
            ' bolReturn, so a failed commit also counts as failure.
            If bolReturn = True Then
                bolReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            ' This one check covers both a failed execute and a failed commit. It rolls back, then
            ' reports the exception stored on the connector.
            If bolReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' Any exception after BeginTransaction also rolls back, so the transaction begun above
            ' is not left open.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolReturn

    End Function
    ''' <summary>
    ''' Insert a POSProductGroup record for the cls_POSProductGroup object Provided
    ''' </summary>
    ''' <param name="typPOSProductGroup">cls_POSProductGroup Object</param>
    ''' <returns>True/False</returns>
    ''' <remarks>ByVal</remarks>
    Public Shared Function InsertPOSProductGroup(ByVal typPOSProductGroup As cls_POSProductGroup, ByVal typConnection As IConnectionVars) As Boolean

        Dim bolReturn As Boolean = False

        Try
            Dim strSQL As String = ""
            Call typConnection.dbcConnector.BeginTransaction()
            ' ID is not part of the insert; only POSProductID and POSGroupID are sent.
            strSQL = GetSQL_Insert_POSProductGroup(typPOSProductGroup, typConnection)
            bolReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bolReturn = True Then
                bolReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            If bolReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Unlike the update path, this clears the connector's stored exception once it has
                ' been reported.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolReturn

    End Function
    ''' <summary>
    ''' Delete a POSProductGroup record for the cls_POSProductGroup object Provided
    ''' </summary>
    ''' <param name="typPOSProductGroup">cls_POSProductGroup Object</param>
    ''' <returns>True/False</returns>
    ''' <remarks>ByVal</remarks>
    Public Shared Function DeletePOSProductGroup(ByVal typPOSProductGroup As cls_POSProductGroup, ByVal typConnection As IConnectionVars) As Boolean

        Dim bolReturn As Boolean = False

        Try
            Dim strSQL As String = ""
            Call typConnection.dbcConnector.BeginTransaction()
            ' The ID alone identifies the row to remove; the other fields of the object are
            ' ignored.
            strSQL = GetSQL_Delete_POSProductGroup(typPOSProductGroup, typConnection)
            bolReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bolReturn = True Then
                bolReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            If bolReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                Call typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Clears the stored exception after reporting, as the insert path does.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolReturn

    End Function
    ''' <summary>
    ''' SQL to Insert the POSProductGroup Object
    ''' </summary>
    ''' <param name="typPOSProductGroup">cls_POSProductGroup Object</param>
    ''' <returns>The SQL Command as a String</returns>
    ''' <remarks>ByVal</remarks>
    Public Shared Function GetSQL_Insert_POSProductGroup(ByVal typPOSProductGroup As cls_POSProductGroup, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try
            With typPOSProductGroup
                ' With POSProductID 12 and POSGroupID 3 this yields INSERT INTO [POSProductGroup]
                ' ( [POSProductID], [POSGroupID] ) VALUES ( 12, 3 ), apart from spacing.
                strSQL = " INSERT INTO [POSProductGroup] "
                strSQL += " ( "
                strSQL += "  [POSProductID] "
                strSQL += ", [POSGroupID] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                ' The values are concatenated as unquoted text, so the statement is valid only
                ' while both properties hold numbers.
                strSQL += "  " & .POSProductID
                strSQL += ", " & .POSGroupID
                strSQL += " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' The empty string marks a failed build. The Insert, Update and Delete methods pass
            ' whatever comes back straight to ExecTransaction.
            strSQL = ""
        End Try

        Return strSQL

    End Function
    ''' <summary>
    ''' SQL to Update the POSProductGroup Object
    ''' </summary>
    ''' <param name="typPOSProductGroup">cls_POSProductGroup Object</param>
    ''' <returns>The SQL Command as a String</returns>
    ''' <remarks>ByVal</remarks>
    Public Shared Function GetSQL_Update_POSProductGroup(ByVal typPOSProductGroup As cls_POSProductGroup, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try
            With typPOSProductGroup
                ' With ID 7, POSProductID 12 and POSGroupID 3 this yields UPDATE [POSProductGroup]
                ' SET [POSProductID] = 12, [POSGroupID] = 3 WHERE [ID] = 7. Filtering on ID alone
                ' limits the change to that one row.
                strSQL = " UPDATE [POSProductGroup] "
                strSQL += " SET "
                strSQL += "  [POSProductID] = " & .POSProductID
                strSQL += ", [POSGroupID] = " & .POSGroupID
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try

        Return strSQL

    End Function
    ''' <summary>
    ''' SQL to Delete the POSProductGroup Object
    ''' </summary>
    ''' <param name="typPOSProductGroup">cls_POSProductGroup Object</param>
    ''' <returns>The SQL Command as a String</returns>
    ''' <remarks>ByVal</remarks>
    Public Shared Function GetSQL_Delete_POSProductGroup(ByVal typPOSProductGroup As cls_POSProductGroup, ByVal typConnection As IConnectionVars) As String

        Dim strSQL As String = ""

        Try
            ' This uses the DELETE form without FROM. ID 7 gives DELETE [POSProductGroup] WHERE
            ' [ID] = 7.
            strSQL = " DELETE [POSProductGroup] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & typPOSProductGroup.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Return a SQL Statement for the POSProductGroup Object
    ''' </summary>
    ''' <returns>String SQL Select Statement</returns>
    ''' <remarks>ByVal</remarks>
    Public Shared Function GetSQL_POSProductGroup(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL += "  [PPG].[ID] "
            strSQL += ", [PPG].[POSProductID] "
            strSQL += ", [PPG].[POSGroupID] "
            strSQL += " FROM [POSProductGroup] [PPG] "
            ' sCondition is placed between FROM and GROUP BY, so it must be empty or a WHERE
            ' clause. An ORDER BY passed here would come before GROUP BY and break the statement.
            ' The default "" selects every row.
            strSQL += sCondition
            ' Grouping on all three selected columns collapses rows that are identical in every
            ' column into one.
            strSQL += " GROUP BY "
            strSQL += "  [PPG].[ID] "
            strSQL += ", [PPG].[POSProductID] "
            strSQL += ", [PPG].[POSGroupID] "
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Returns a cls_POSProductGroup Object populated for the given POSProductGroupID
    ''' </summary>
    ''' <param name="lPOSProductGroupID">POSProductGroup ID</param>
    ''' <returns>Single cls_POSProductGroup Object</returns>
    ''' <remarks>ByVal</remarks>
    Public Shared Function GetPOSProductGroup(ByVal lPOSProductGroupID As Long, ByVal typConnection As IConnectionVars) As cls_POSProductGroup

        Dim typPOSProductGroup As New cls_POSProductGroup

        Try
            ' Builds the clause from the numeric ID and calls the String overload of the same
            ' name; for example, 7 gives " WHERE [ID] = 7".
            typPOSProductGroup = GetPOSProductGroup(" WHERE [ID] = " & lPOSProductGroupID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSProductGroup

    End Function

    ''' <summary>
    ''' Returns the cls_POSProductGroup Object populated from aserach string
    ''' </summary>
    ''' <param name="sSearchClause">Search String</param>
    ''' <returns>Single cls_POSProductGroup Object</returns>
    ''' <remarks>ByVal</remarks>
    Public Shared Function GetPOSProductGroup(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_POSProductGroup

        Dim typPOSProductGroup As New cls_POSProductGroup

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_POSProductGroup(typConnection, sSearchClause)
            ' Row 0 is always read, so when the clause matches several rows only the first one
            ' returned is used. When it matches none, a blank object comes back.
            typPOSProductGroup = Populate_POSProductGroup(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSProductGroup

    End Function

    ''' <summary>
    ''' Returns a List of cls_POSProductGroup Objects populated from asearch string
    ''' </summary>
    ''' <param name="sSearchClause">Search String</param>
    ''' <returns>List of cls_POSProductGroup Objects</returns>
    ''' <remarks>ByVal</remarks>
    Public Shared Function GetPOSProductGroups(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_POSProductGroup)

        Dim typPOSProductGroups As New List(Of cls_POSProductGroup)

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_POSProductGroup(typConnection, sSearchClause)
            ' A clause that matches nothing gives an empty list, not an error.
            typPOSProductGroups = Populate_POSProductGroups(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSProductGroups

    End Function

End Class
