Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' QA question sets ([QA_QuestionSet]); their questions are the lines ([QA_QuestionSetLine]:
''' QuestionSetID, LineNo, QuestionID) joined to [QA_Question].
''' </summary>
Public Class clsQA_QuestionSet

    ''' <summary>
    ''' The questions of one set in line order: QuestionSetID, LineNo, QuestionID, Code, Question,
    ''' AnswerType. An empty table when the set has none.
    ''' </summary>
    Public Shared Function GetQA_QuestionSetQuestions(ByVal lQuestionSetID As Long, ByVal typConnection As IConnectionVars) As DataSet
        Dim dtsQuestions As DataSet = Nothing
        Try
            Dim sSQL As String = " SELECT [QSL].[QuestionSetID], [QSL].[LineNo], [QSL].[QuestionID] "
            sSQL &= ", [QA_Question].[Code], [QA_Question].[Question], [QA_Question].[AnswerType] "
            sSQL &= " FROM [QA_QuestionSetLine] [QSL] "
            sSQL &= " INNER JOIN [QA_Question] ON [QA_Question].[ID] = [QSL].[QuestionID] "
            sSQL &= " WHERE [QSL].[QuestionSetID] = @QuestionSetID"
            sSQL &= " ORDER BY [QSL].[LineNo] "
            dtsQuestions = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@QuestionSetID", lQuestionSetID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsQuestions) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsQuestions
    End Function

End Class
