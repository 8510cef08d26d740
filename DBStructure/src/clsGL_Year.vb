' Reads one [FMS_GL_Year] row into a cls_FMS_GL_Year, and builds the UPDATE text that sets a
' year's status for the caller to run. Errors go to the connection's error handler, and the reader
' returns an empty year (ID 0) when nothing is found.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' GL (financial) years ([FMS_GL_Year]: ID, StartDate, EndDate, YearStatusID (a GL_PERIOD_STATUS
''' parameter)).
''' </summary>
Public Class clsGL_Year

    ''' <summary>
    ''' The year with that ID (an empty one when not found).
    ''' </summary>
    Public Shared Function GetFMS_GL_Year(ByVal lYearID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_GL_Year
        Dim typYear As New cls_FMS_GL_Year
        Try
            ' SELECT * means the table must have the Code and Description columns read below. A
            ' missing column throws inside the mapping, and the fields already set stay in the
            ' returned object.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [FMS_GL_Year] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lYearID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim dtrRow As DataRow = dtsDataset.Tables(0).Rows(0)
                    ' Each nullable column is checked before conversion; a null leaves the field
                    ' at its default (0 or the default Date).
                    If Not IsDBNull(dtrRow("ID")) Then typYear.ID = CLng(dtrRow("ID"))
                    typYear.Code = dtrRow("Code").ToString
                    typYear.Description = dtrRow("Description").ToString
                    If Not IsDBNull(dtrRow("StartDate")) Then typYear.StartDate = CDate(dtrRow("StartDate"))
                    If Not IsDBNull(dtrRow("EndDate")) Then typYear.EndDate = CDate(dtrRow("EndDate"))
                    If Not IsDBNull(dtrRow("YearStatusID")) Then typYear.YearStatusID = CLng(dtrRow("YearStatusID"))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typYear
    End Function

    ''' <summary>
    ''' Sets a year's status (a GL_PERIOD_STATUS parameter ID).
    ''' </summary>
    Public Shared Function GetSQL_Update_YearStatus(ByVal lYearID As Long, ByVal lStatusID As Long, ByVal typConnection As IConnectionVars) As String
        ' Both values are Longs, so they are concatenated without quoting. The trailing newline
        ' lets this statement be appended to other SQL text in one batch.
        Return " UPDATE [FMS_GL_Year] SET [YearStatusID] = " & lStatusID & " WHERE [ID] = " & lYearID & " " & vbNewLine
    End Function

End Class
