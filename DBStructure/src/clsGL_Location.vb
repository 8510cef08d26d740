' Reads one GL location by ID, taking its Code through the connector's multilingual field
' expression, which joins [FMS_GL_Location_ML] for the handler's current language. Errors and
' exceptions are reported to the connection's error handler, and an empty location (ID 0) is
' returned when nothing is read.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' GL locations ([FMS_GL_Location]: ID, Code, Description; names per language in
''' [FMS_GL_Location_ML]).
''' </summary>
Public Class clsGL_Location

    ''' <summary>
    ''' The location with that ID (an empty one when not found).
    ''' </summary>
    Public Shared Function GetFMS_GL_Location(ByVal lGLLocationID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_GL_Location
        ' Returned on every path, so the caller checks for ID 0 rather than for Nothing.
        Dim typLocation As New cls_FMS_GL_Location
        Try
            ' The LEFT JOIN keeps the location row even when it has no [FMS_GL_Location_ML] row
            ' for the current language.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [FMS_GL_Location].[ID], " & typConnection.dbcConnector.GetSQL_MLField("Code", "FMS_GL_Location", "FMS_GL_Location_ML", "Code") &
                                                                              " FROM [FMS_GL_Location] LEFT JOIN [FMS_GL_Location_ML] ON ([FMS_GL_Location_ML].[GL_LocationID] = [FMS_GL_Location].[ID] AND [FMS_GL_Location_ML].[LanguageID] = @LanguageID)" &
                                                                              " WHERE [FMS_GL_Location].[ID] = @ID", "Table", New Hashtable From {{"@LanguageID", typConnection.chlHandler.Language.CurrentLanguageID}, {"@ID", lGLLocationID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Only ID and Code are filled; Description is not loaded by this query.
                    typLocation.ID = CLng(dtsDataset.Tables(0).Rows(0)("ID"))
                    typLocation.Code = dtsDataset.Tables(0).Rows(0)("Code").ToString
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typLocation
    End Function

End Class
