' Maps the Widget table to cls_Widget entities by building SQL text through string concatenation,
' reading result rows into entities and writing entities back inside a transaction. Reads run
' GetWidget, then GetSQL_Widget, then the connector's GetDataSet, then Populate_Widget. Writes run
' InsertWidget or UpdateWidget, which open a transaction, execute the text from the matching
' GetSQL_ builder, let clsWidgetLine.SaveWidgetLines replace the widget's lines on the same
' connector, and then commit or roll back. Apart from AddGST, each method catches exceptions,
' hands them to Err_Handler and then returns a default value: an unfilled entity, False, or
' fallback SQL text. GetDetails serves the iGetDetails lookup and reaches the database through the
' handler's DatabaseObject instead of an IConnectionVars.
Option Strict On

Imports DBConnector
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports AdvancedTextBox

Public Class clsWidget
    Implements iGetDetails

#Region " Populate "

    ''' <summary>fills a given Widget Entity Object with Values from the DB</summary>
    ''' <param name="dtvView">the view to get the values from</param>
    ''' <param name="lRow">the row of the view to use</param>
    ''' <param name="typConnection">the connection to work on</param>
    Public Shared Function Populate_Widget(ByVal dtvView As DataView, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_Widget
        ' Created before the Try so that the caller always gets an object back, even when the view
        ' is missing, the row is out of range or a cast throws part way through.
        Dim typWidget As New cls_Widget
        Try

            ' A missing view or table raises no exception here, so the connector's last stored
            ' error is reported in its place.
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            ElseIf dtvView.Count > lRow Then

                ' Only reached when the row exists. With a one-row view and lRow = 1, Count 1 > 1
                ' is false, so the entity comes back unfilled and nothing is reported.
                With dtvView.Item(CInt(lRow))

                    typWidget.ID = CLng(.Item("ID"))
                    typWidget.Code = .Item("Code").ToString
                    typWidget.Description = .Item("Description").ToString
                    ' Active is stored as an integer column and cast to YesNoType. A DBNull in
                    ' Active, ID or either user ID column makes the cast throw, which leaves the
                    ' entity partly filled.
                    typWidget.Active = CType(CInt(.Item("Active")), YesNoType)
                    typWidget.EnteredByID = CLng(.Item("EnteredByID"))
                    ' Only the two date columns tolerate DBNull. A null date leaves the property
                    ' at the value a new cls_Widget has.
                    If Not IsDBNull(.Item("DateEntered")) Then
                        typWidget.DateEntered = CDate(.Item("DateEntered"))
                    End If
                    typWidget.LastUserID = CLng(.Item("LastUserID"))
                    If Not IsDBNull(.Item("LastUpdated")) Then
                        typWidget.LastUpdated = CDate(.Item("LastUpdated"))
                    End If

                End With

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Callers cannot tell an error from a genuinely empty result except by inspecting the
        ' returned values.
        Return typWidget 'return value

    End Function

#End Region

#Region " Save & Delete "

    ''' <summary>updates a given Widget together with its lines</summary>
    ''' <param name="typWidget">the Widget-Entity object to save</param>
    ''' <param name="typConnection"></param>
    Public Shared Function UpdateWidget(ByVal typWidget As cls_Widget, ByVal typConnection As IConnectionVars) As Boolean
        ' The flag starts False and is passed along the chain, so each later step runs only if
        ' every earlier one succeeded.
        Dim blnReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            ' The header update and the line rewrite share this one transaction, so a failed line
            ' insert also undoes the header change.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = clsWidget.GetSQL_Update_Widget(typWidget, typConnection)

            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnReturn Then
                ' SaveWidgetLines deletes all existing lines for typWidget.ID and inserts
                ' typWidget.Lines again through ExecTransaction, so it must run after
                ' BeginTransaction and before the commit.
                blnReturn = clsWidgetLine.SaveWidgetLines(typWidget, typConnection)
            End If

            If blnReturn Then
                blnReturn = typConnection.dbcConnector.CommitTransaction()
            End If

            ' This branch also covers a failed commit, in which case a rollback is still
            ' attempted. The stored connector error is cleared after it is reported, so it cannot
            ' be reported again by a later call.
            If Not blnReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()

            End If

        Catch ex As Exception
            blnReturn = False
            ' Exceptions roll back the transaction as well, but the connector's stored error is
            ' left uncleared on this path.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>inserts a given Widget together with its lines</summary>
    ''' <param name="typWidget">the Widget-Entity object to insert</param>
    ''' <param name="typConnection"></param>
    Public Shared Function InsertWidget(ByVal typWidget As cls_Widget, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        ' The ID is captured before anything else so that it can be restored on any failure,
        ' because a successful header insert overwrites it before the lines are saved.
        Dim lPrevID As Long = typWidget.ID
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = clsWidget.GetSQL_Insert_Widget(typWidget, typConnection)
            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnReturn Then
                ' The new identity has to be on the entity before SaveWidgetLines runs, because
                ' that method stamps it into each line's WidgetID. For example, an entity with ID
                ' 0 whose insert yields identity 57 gets its lines saved with WidgetID 57.
                typWidget.ID = typConnection.dbcConnector.Identity
            End If

            If blnReturn Then
                blnReturn = clsWidgetLine.SaveWidgetLines(typWidget, typConnection)
            End If

            If blnReturn Then
                blnReturn = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnReturn Then
                ' If, in the example above, a line insert fails, the ID goes back from 57 to 0 and
                ' the rolled-back header row is not referenced.
                typWidget.ID = lPrevID
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()

            End If

        Catch ex As Exception
            blnReturn = False
            typWidget.ID = lPrevID
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

#End Region

#Region "SQL Functions"

    ''' <summary>returns a string to insert a new record into Widget</summary>
    ''' <param name="typWidget">the entityobject to save</param>
    ''' <param name="typConnection"></param>
    Public Shared Function GetSQL_Insert_Widget(ByVal typWidget As cls_Widget, ByVal typConnection As IConnectionVars) As String
        ' Code and Description go through the connector's Str2SQL. Active and LastUserID are
        ' concatenated as they stand.
        Dim sSQL As String = ""

        Try
            With typWidget
                sSQL = " INSERT INTO [Widget] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [Active] "
                sSQL &= ", [EnteredByID] "
                sSQL &= ", [DateEntered] "
                sSQL &= ", [LastUserID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & typWidget.Active
                ' EnteredByID comes from the handler's current UserID and not from the entity, so
                ' the inserting user is always recorded regardless of typWidget.EnteredByID.
                sSQL &= ", " & typConnection.chlHandler.UserID
                ' Both timestamps are set by the database clock through GetDate(). The entity's
                ' DateEntered and LastUpdated are ignored on insert.
                sSQL &= ", GetDate() "
                sSQL &= ", " & typWidget.LastUserID
                sSQL &= ", getdate() "
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' On failure the caller still receives executable text that runs LogCriticalError with
            ' this method's name, instead of an empty string. The same fallback applies to the
            ' other Widget builders.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return sSQL
        End Try
        Return sSQL
    End Function

    ''' <summary>returns a string to update a record in Widget</summary>
    ''' <param name="typWidget">the entityobject to save</param>
    ''' <param name="typConnection"></param>
    Public Shared Function GetSQL_Update_Widget(ByVal typWidget As cls_Widget, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typWidget
                sSQL = " UPDATE [Widget] "
                sSQL &= " SET "
                sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [Active] = " & typWidget.Active
                ' The update leaves EnteredByID and DateEntered untouched, so the creation details
                ' survive every save. Only LastUpdated is refreshed from the database clock.
                sSQL &= ", [LastUserID] = " & typWidget.LastUserID
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The WHERE clause is keyed only on ID, so an entity whose ID matches no row
                ' updates nothing.
                sSQL &= typWidget.ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return sSQL
        End Try
        Return sSQL
    End Function

    ''' <summary>returns a string to delete a record in Widget</summary>
    ''' <param name="typWidget">the entityobject to save</param>
    ''' <param name="typConnection"></param>
    Public Shared Function GetSQL_Delete_Widget(ByVal typWidget As cls_Widget, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' A builder only: nothing in this class executes the delete, and deleting a widget
            ' here does not touch its WidgetLine rows.
            sSQL = " DELETE [Widget] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typWidget.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return sSQL
        End Try
        Return sSQL
    End Function

    ''' <summary>returns a string to select one or all records from Widget</summary>
    ''' <param name="typConnection"></param>
    ''' <param name="sCondition">WHERE... part of the SQL String</param>
    Public Shared Function GetSQL_Widget(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [Code] "
            sSQL &= ", [Description] "
            sSQL &= ", [Active] "
            sSQL &= ", [EnteredByID] "
            sSQL &= ", [DateEntered] "
            sSQL &= ", [LastUserID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= " FROM [Widget] "
            ' The condition is appended directly after FROM [Widget], so it must begin with a
            ' space and WHERE. The default empty string selects every row.
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return sSQL
        End Try
        Return sSQL
    End Function

    ''' <summary>Returns a populated Widget Entity Object</summary>
    ''' <param name="lWidgetID">the ID of the Widget</param>
    ''' <param name="typConnection">Actual Connection</param>
    Public Shared Function GetWidget(ByVal lWidgetID As Long, ByVal typConnection As IConnectionVars) As cls_Widget
        Dim typWidget As New cls_Widget
        Try
            ' Delegates to the string overload. For example, an ID of 12 produces the clause "
            ' WHERE [ID] = 12".
            typWidget = GetWidget(" WHERE [ID] = " & lWidgetID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWidget
    End Function
    ''' <summary>Returns a populated Widget Entity Object</summary>
    ''' <param name="sSearchClause">the Condition to find the Widget-Record</param>
    ''' <param name="typConnection">Actual Connection</param>
    Public Shared Function GetWidget(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_Widget
        Dim typWidget As New cls_Widget
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            sSQL = GetSQL_Widget(typConnection, sSearchClause)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An error is reported, but execution continues. If the dataset has no table, the
            ' exception from Tables(0) is caught and reported a second time.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            ' Only row 0 is read. When several rows match, the others are ignored, and when none
            ' match, the entity comes back unfilled.
            typWidget = Populate_Widget(New DataView(dtsDataset.Tables(0)), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWidget
    End Function

    ''' <summary>checks if the given code allready exists</summary>
    ''' <param name="sCode">the code to check</param>
    ''' <param name="lExceptID">ignores the record with this ID</param>
    ''' <param name="typConnection">the Connection to work on</param>
    ''' <returns>True if exists else false</returns>
    Public Shared Function IsExist_Widget(ByVal sCode As String, ByVal lExceptID As Long, typConnection As IConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            ' The record with lExceptID is excluded so that an edited widget does not count as a
            ' duplicate of itself. For example, if ID 5 holds code "A1", checking "A1" while
            ' excepting 5 gives False, while excepting 0 gives True.
            sSQL = clsWidget.GetSQL_Widget(typConnection, " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty returning False means that rows were found, so the answer inverts:
            ' any match means the code exists.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' A failed query also returns False, which is the same answer as "no
                    ' duplicate".
                    Return False

                Case TrueFalseErrorType.False
                    Return True

                Case TrueFalseErrorType.True
                    Return False

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

#End Region

#Region "Interfaces"

    ''' <summary>
    ''' looks up a single Widget by ID, code or description
    ''' </summary>
    ''' <param name="lID">the ID to search for, returns the found ID</param>
    ''' <param name="sCode">the code to search for, returns the found code</param>
    ''' <param name="sDescription">the description to search for, returns the found description</param>
    ''' <param name="sSearch1">not used</param>
    ''' <param name="sSearch2">not used</param>
    ''' <param name="eSearch">the field to search by</param>
    ''' <param name="chlHandler">the handler to work on</param>
    ''' <returns>True if exactly one record was found</returns>

    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails

        Try

            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            ' Searches by code or description wrap the select in a derived table limited to two
            ' rows. Two rows are enough to detect an ambiguous match without reading every
            ' duplicate.
            If eSearch <> eSearchField.ID Then
                sSQL &= " SELECT TOP 2 * FROM ("
            End If
            sSQL &= " SELECT "

            sSQL &= "  [ID] "
            sSQL &= ", Code "
            sSQL &= ", Description"
            sSQL &= " FROM [Widget] "

            If eSearch = eSearchField.ID Then

                sSQL &= " WHERE [Widget].[ID] = " & lID
            Else
                ' The alias keeps the outer WHERE able to use the plain column names Code and
                ' Description.
                sSQL &= " ) As [Widget] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL &= " Code = " & DirectCast(chlHandler.DatabaseObject, IDatabaseInterface).Str2SQL(sCode)

                    Case eSearchField.Description
                        sSQL &= " Description = " & DirectCast(chlHandler.DatabaseObject, IDatabaseInterface).Str2SQL(sDescription)

                End Select
            End If

            dtsDataset = DirectCast(chlHandler.DatabaseObject, IDatabaseInterface).GetDataSet(sSQL)

            Select Case DirectCast(chlHandler.DatabaseObject, IDatabaseInterface).DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, DirectCast(chlHandler.DatabaseObject, IDatabaseInterface).GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    Return False

                Case TrueFalseErrorType.False

                    ' A second row means the search value is not unique, for example two widgets
                    ' with the description "Blue". In that case the method returns False and
                    ' leaves the ByRef arguments unchanged.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    ' On a single match, all three ByRef arguments are overwritten with the stored
                    ' values, so a caller who searched by code also gets back the ID and the
                    ' description.
                    sCode = dtsDataset.Tables(0).Rows(0).Item("Code").ToString
                    sDescription = dtsDataset.Tables(0).Rows(0).Item("Description").ToString
                    lID = CLng(dtsDataset.Tables(0).Rows(0).Item("ID"))

                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

#End Region

    ''' <summary>
    ''' Returns x increased by one tenth of itself, so 100 gives 100 + 10 = 110 and -50 gives -55.
    ''' The result is a Double, so values such as 0.1 may not come out exact.
    ''' </summary>
    Public Shared Function AddGST(x As Double) As Double
        Return x + x * 0.1
    End Function
End Class
