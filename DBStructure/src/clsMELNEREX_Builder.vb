' Loads a builder row from [MELNEREX_Builder] with its view and field rows, and deletes all three
' in one transaction. PopulateFields copies matching columns into any object's public fields by
' reflection, so the entity classes need no per-column mapping. GetMELNEREXBuilder loads the
' header, then the views, then the fields. It links each view to the view it joins and each field
' to its view through a dictionary keyed by view ID. Deletion goes through DeleteInTransaction,
' which runs a list of statements against one @ID.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Reads and deletes the Data Wizard builders ([MELNEREX_Builder] with their views
''' [MELNEREX_Builder_View] and fields [MELNEREX_Builder_Field]): the query a report or form runs.
''' </summary>
Public Class clsMELNEREX_Builder

    ''' <summary>
    ''' Sets each public field of oTarget from the row's column of the same name (a DBNull or a
    ''' missing column leaves the field as it is).
    ''' </summary>
    Friend Shared Sub PopulateFields(ByVal oTarget As Object, ByVal drwRow As DataRow)
        For Each fldInfo As System.Reflection.FieldInfo In oTarget.GetType.GetFields(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)
            ' Read-only fields cannot be set, and fields with no matching column are left alone.
            If fldInfo.IsInitOnly OrElse Not drwRow.Table.Columns.Contains(fldInfo.Name) Then Continue For
            Dim oValue As Object = drwRow(fldInfo.Name)
            If IsDBNull(oValue) Then Continue For
            Dim tType As Type = fldInfo.FieldType
            If tType.IsEnum Then
                ' Val reads the text before the enum is built, so a stored "3" gives the enum
                ' member with value 3. A value with no named member is still stored as that
                ' number.
                fldInfo.SetValue(oTarget, [Enum].ToObject(tType, CLng(Val(oValue.ToString))))
            ElseIf tType Is GetType(String) Then
                fldInfo.SetValue(oTarget, oValue.ToString)
            ElseIf tType Is GetType(Date) Then
                fldInfo.SetValue(oTarget, CDate(oValue))
            ElseIf tType Is GetType(Boolean) Then
                fldInfo.SetValue(oTarget, CBool(oValue))
            ElseIf tType.IsPrimitive OrElse tType Is GetType(Decimal) Then
                ' ChangeType converts between numeric sizes, for example an Int32 column into a
                ' Long field. Field types not covered by any branch stay untouched.
                fldInfo.SetValue(oTarget, Convert.ChangeType(oValue, tType))
            End If
        Next
    End Sub

    ''' <summary>The builder with its views (joined to one another) and fields; a new builder (ID 0) when none is found.</summary>
    Public Shared Function GetMELNEREXBuilder(ByVal lID As Long, ByVal typConnection As IConnectionVars) As cls_MELNEREX_Builder
        Dim typBuilder As New cls_MELNEREX_Builder(typConnection)
        Try
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [MELNEREX_Builder] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                ' After reporting an error, or when no row is found, the caller gets the new
                ' builder unchanged.
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return typBuilder
                Case TrueFalseErrorType._True
                    Return typBuilder
            End Select
            PopulateFields(typBuilder, dtsData.Tables(0).Rows(0))
            ' The loaded ID and TypeID are also kept in the _Orig_ fields.
            typBuilder._Orig_ID = typBuilder.ID
            typBuilder._Orig_TypeID = typBuilder.TypeID

            Dim dicViews As New Dictionary(Of Long, cls_MELNEREX_Builder_View)
            ' Rows come back in ViewOrder, with ID breaking ties, so Views keeps that order.
            Dim dtsViews As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [MELNEREX_Builder_View] WHERE [MELNEREXBuilderID] = @ID ORDER BY [ViewOrder], [ID]", "Table", New Hashtable From {{"@ID", lID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsViews) = TrueFalseErrorType._False Then
                For Each drwView As DataRow In dtsViews.Tables(0).Rows
                    Dim typView As New cls_MELNEREX_Builder_View
                    PopulateFields(typView, drwView)
                    typBuilder.Views.Add(typView)
                    dicViews(typView.ID) = typView
                Next
                ' Joins are resolved in a second pass, once every view is in the dictionary, so a
                ' view can join to one that appears later in the order. An ID with no loaded view
                ' leaves JoinToDBObject as it was.
                For Each typView As cls_MELNEREX_Builder_View In typBuilder.Views
                    If dicViews.ContainsKey(typView.JoinToViewID) Then typView.JoinToDBObject = dicViews(typView.JoinToViewID)
                Next
            End If

            Dim dtsFields As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [MELNEREX_Builder_Field] WHERE [MELNEREXBuilderID] = @ID ORDER BY [FieldOrder], [ID]", "Table", New Hashtable From {{"@ID", lID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsFields) = TrueFalseErrorType._False Then
                For Each drwField As DataRow In dtsFields.Tables(0).Rows
                    Dim typField As New cls_MELNEREX_Builder_Field
                    PopulateFields(typField, drwField)
                    ' A field whose view ID was not loaded is still added, but without a parent.
                    If dicViews.ContainsKey(typField.MELNEREXBuilderViewID) Then typField._ParentObject = dicViews(typField.MELNEREXBuilderViewID)
                    typBuilder.Fields.Add(typField)
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBuilder
    End Function

    ''' <summary>Deletes the builder with its fields and views, in one transaction.</summary>
    Public Shared Function DeleteBuilder(ByVal lID As Long, ByVal typConnection As IConnectionVars) As Boolean
        ' Field and view rows are deleted before the builder row, so no child row is left pointing
        ' to a deleted builder.
        Return DeleteInTransaction(lID, {"DELETE FROM [MELNEREX_Builder_Field] WHERE [MELNEREXBuilderID] = @ID", "DELETE FROM [MELNEREX_Builder_View] WHERE [MELNEREXBuilderID] = @ID", "DELETE FROM [MELNEREX_Builder] WHERE [ID] = @ID"}, typConnection)
    End Function

    ''' <summary>Runs the statements, each taking lID as @ID, in one transaction; False (rolled back) when lID is not above 0 or a statement fails.</summary>
    Friend Shared Function DeleteInTransaction(ByVal lID As Long, ByVal sStatements() As String, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' An ID of 0 or below returns before any transaction begins.
            If lID <= 0 Then Return False
            Dim htParameters As New Hashtable From {{"@ID", lID}}
            bReturn = typConnection.dbcConnector.BeginTransaction()
            For Each sSQL As String In sStatements
                ' After the first failure the remaining statements are skipped, but the loop still
                ' runs to its end.
                If bReturn Then bReturn = typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            Next
            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
            ' A failed begin, statement or commit rolls back everything done so far and reports
            ' the connector's last error.
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bReturn = False
        End Try
        Return bReturn
    End Function

End Class
