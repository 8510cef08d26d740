' Maps property set lines between entity objects and the QA_PropertySetLine table by building SQL
' text and handing it to the connector held in typConnection. Saving replaces all stored lines of
' a set: one delete by PropertySetID runs first, then one insert per line in list order. Loading
' runs a SELECT that also joins master properties and category parameters, clears the entity's
' Lines list and rebuilds it row by row through Populate_QA_PropertySetLine. The single-line get,
' insert and update methods wrap the same SQL builders. Errors go to typConnection.chlHandler, and
' each builder returns an EXEC LogCriticalError call instead of its statement when building
' throws.
Imports System.Reflection

Public Class clsQA_PropertySetLine

    ''' <summary>
    ''' Returns False at once if the delete fails. If an insert fails, the loop stops, so the lines
    ''' before it were already sent and the later ones are not. With an empty Lines list only the
    ''' delete runs, and its result is returned.
    ''' </summary>
    Public Shared Function SavePropertySetLines(ByVal typPropertySet As LANTAVIA.Entities.cls_QA_PropertySet,
                                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim bSuccess As Boolean
            sSQL = GetSQL_Delete_QA_PropertySetLines(typPropertySet.ID, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bSuccess = False Then Return False
            For index As Integer = 0 To typPropertySet.Lines.Count - 1
                ' Stamps each line with the set's ID before its insert is built, so the new rows
                ' belong to the set just cleared. The line's own ID is not part of the insert.
                typPropertySet.Lines(index).PropertySetID = typPropertySet.ID
                sSQL = GetSQL_Insert_QA_PropertySetLine(typPropertySet.Lines(index), typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bSuccess = False Then Exit For
            Next

            ' Holds the result of the last statement that ran, which is the delete's result when
            ' Lines is empty.
            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Zero matching rows still returns True and leaves Lines empty. If GetDataSet throws, Lines is
    ''' left untouched because the Clear comes after it.
    ''' </summary>
    Public Shared Function LoadPropertySetLines(ByVal typPropertySet As LANTAVIA.Entities.cls_QA_PropertySet,
                                                ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            ' The condition is appended after the joins, so the filter applies to the PSL alias's
            ' PropertySetID column.
            sSQL = GetSQL_QA_PropertySetLine(typConnection, " WHERE [PropertySetID] = " & typPropertySet.ID)
            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            typPropertySet.Lines.Clear()
            For index As Integer = 0 To dts.Tables(0).Rows.Count - 1
                ' Each row index is passed separately, and Populate checks the whole dataset for
                ' emptiness again on every call.
                Dim Obj As LANTAVIA.Entities.cls_QA_PropertySetLine = Populate_QA_PropertySetLine(dts, typConnection, index)
                typPropertySet.Lines.Add(Obj)
            Next

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Always returns a new entity. When DatasetIsEmpty returns T, the connector's stored exception
    ''' is reported and the entity keeps its default values. Any result other than T or F also
    ''' leaves the defaults.
    ''' </summary>
    Public Shared Function Populate_QA_PropertySetLine(ByVal dtsDataset As DataSet,
                                                       ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                       Optional ByVal iRow As Integer = 0) As LANTAVIA.Entities.cls_QA_PropertySetLine
        Dim typQA_PropertySetLine As New LANTAVIA.Entities.cls_QA_PropertySetLine

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.T
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.F
                    ' Populate Each Field
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' Fields are assigned in this order, so a failing cast leaves the fields
                        ' before it filled. Property, Description and CategoryText come from LEFT
                        ' JOINs. When no master property or category matches, these are DBNull and
                        ' the CStr call throws into the Catch, which leaves ID through
                        ' DisplayOrder already set.
                        typQA_PropertySetLine.ID = CLng(.Item("ID"))
                        typQA_PropertySetLine.PropertySetID = CLng(.Item("PropertySetID"))
                        typQA_PropertySetLine.LineNo = CInt(.Item("LineNo"))
                        typQA_PropertySetLine.MasterPropertyID = CLng(.Item("MasterPropertyID"))
                        typQA_PropertySetLine.DisplayOrder = CInt(.Item("DisplayOrder"))
                        typQA_PropertySetLine._Property = CStr(.Item("Property"))
                        typQA_PropertySetLine._Description = CStr(.Item("Description"))
                        typQA_PropertySetLine._CategoryText = CStr(.Item("CategoryText"))
                    End With
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typQA_PropertySetLine
    End Function

    ''' <summary>
    ''' Uses ExecSQL rather than ExecTransaction. Because bSuccess starts as False, an exception
    ''' also makes the method return False.
    ''' </summary>
    Public Shared Function UpdateQA_PropertySetLine(ByVal typQA_PropertySetLine As LANTAVIA.Entities.cls_QA_PropertySetLine,
                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_QA_PropertySetLine(typQA_PropertySetLine, typConnection)
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If (bSuccess = False) Then
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name,
                     typConnection.dbcConnector.GetErrorException,
                     MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function


    ''' <summary>
    ''' PropertySetID must already be set on the line, since, unlike SavePropertySetLines, nothing
    ''' stamps it here.
    ''' </summary>
    Public Shared Function InsertQA_PropertySetLine(ByVal typQA_PropertySetLine As LANTAVIA.Entities.cls_QA_PropertySetLine,
                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_QA_PropertySetLine(typQA_PropertySetLine, typConnection)
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If (bSuccess = False) Then
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name,
                     typConnection.dbcConnector.GetErrorException,
                     MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Numbers are turned into text by the &amp; operator. For example, PropertySetID 7, LineNo 1,
    ''' MasterPropertyID 42 and DisplayOrder 3 give "VALUES (  7, 1, 42, 3 )". The ID column is left
    ''' out.
    ''' </summary>
    Public Shared Function GetSQL_Insert_QA_PropertySetLine(ByVal typQA_PropertySetLine As LANTAVIA.Entities.cls_QA_PropertySetLine,
            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typQA_PropertySetLine
                sSQL = " INSERT INTO [QA_PropertySetLine] "
                sSQL += " ( "
                sSQL += "  [PropertySetID] "
                sSQL += ", [LineNo] "
                sSQL += ", [MasterPropertyID] "
                sSQL += ", [DisplayOrder] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .PropertySetID
                sSQL += ", " & .LineNo
                sSQL += ", " & .MasterPropertyID
                sSQL += ", " & .DisplayOrder
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' The caller receives a call to LogCriticalError carrying this method's name in place
            ' of the intended INSERT, and it runs that text like any other statement.
            sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites all four data columns of the row picked by ID. For example, ID 15 ends the text
    ''' with "WHERE  [ID]  = 15".
    ''' </summary>
    Public Shared Function GetSQL_Update_QA_PropertySetLine(ByVal typQA_PropertySetLine As LANTAVIA.Entities.cls_QA_PropertySetLine,
                    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typQA_PropertySetLine
                sSQL = " UPDATE [QA_PropertySetLine] "
                sSQL += " SET "
                sSQL += "  [PropertySetID] = " & .PropertySetID
                sSQL += ", [LineNo] = " & .LineNo
                sSQL += ", [MasterPropertyID] = " & .MasterPropertyID
                sSQL += ", [DisplayOrder] = " & .DisplayOrder
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Removes every line of one set and is the first step of SavePropertySetLines. For example,
    ''' lPropertySetID 7 gives " DELETE [QA_PropertySetLine]  WHERE  [PropertySetID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_Delete_QA_PropertySetLines(ByVal lPropertySetID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [QA_PropertySetLine] "
            sSQL += " WHERE "
            sSQL += " [PropertySetID] = " & lPropertySetID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes a single line, matched by its ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_QA_PropertySetLine(ByVal typQA_PropertySetLine As LANTAVIA.Entities.cls_QA_PropertySetLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [QA_PropertySetLine] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typQA_PropertySetLine.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


    ''' <summary>
    ''' The aliases here are the column names Populate_QA_PropertySetLine reads. sCondition is
    ''' appended verbatim after the last join, so it must start with a space and its own WHERE. An
    ''' empty condition selects every line.
    ''' </summary>
    Public Shared Function GetSQL_QA_PropertySetLine(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "PSL.[ID] "
            sSQL += ",PSL.[PropertySetID] "
            sSQL += ",PSL.[LineNo] "
            sSQL += ",PSL.[MasterPropertyID] "
            sSQL += ",PSL.[DisplayOrder] "
            sSQL += ",MP.[Property] "
            sSQL += ",MP.[Description] "
            sSQL += ",PRM_CAT.Code AS [CategoryText] "
            sSQL += " FROM [QA_PropertySetLine] PSL "
            sSQL += " LEFT JOIN [QA_MasterProperties] MP ON MP.ID = PSL.[MasterPropertyID] "
            ' Only Param rows of the QA_PROPERTY_CATEGORY_GROUP group are joined, so a Code from
            ' another parameter group sharing the ID is never used as CategoryText.
            sSQL += " LEFT JOIN [Param] PRM_CAT ON MP.[CategoryPID] = PRM_CAT.ID AND PRM_CAT.[Param] = 'QA_PROPERTY_CATEGORY_GROUP' "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


    ''' <summary>
    ''' Only the first row of the result is used, even when the clause matches several rows. The
    ''' clause goes straight to GetSQL_QA_PropertySetLine, so it needs the same leading space and
    ''' WHERE. On an exception the new default entity is returned.
    ''' </summary>
    Public Shared Function GetQA_PropertySetLine(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_QA_PropertySetLine
        Dim typQA_PropertySetLine As New LANTAVIA.Entities.cls_QA_PropertySetLine
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_QA_PropertySetLine(typConnection, sSearchClause)
            typQA_PropertySetLine = Populate_QA_PropertySetLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typQA_PropertySetLine
    End Function
End Class
