Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The steps of manufacturing procedures ([VALLATRO_ProcedureLine]: ProcedureID, LineNumber,
''' LineTypeID, Description, BlockText, ProductID, CommentID, Quantity). Batch cards copy them as
''' their own steps (clsBatchCardProcLine).
''' </summary>
Public Class clsProcedureLine

    Private Const LINE_COLUMNS As String = "[LineNumber], [LineTypeID], [Description], [BlockText], [ProductID], [CommentID], [Quantity]"

    Private Shared _dicProcedureLines As New Dictionary(Of Long, DataView)

    ''' <summary>
    ''' The lines of a procedure in line order, read once for each procedure and then kept.
    ''' </summary>
    Public Shared Function GetProcedureLines_Cached(ByVal lProcedureID As Long, ByVal typConnection As IConnectionVars) As DataView
        Try
            If _dicProcedureLines.ContainsKey(lProcedureID) Then Return _dicProcedureLines(lProcedureID)
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [ID], [ProcedureID], " & LINE_COLUMNS & " FROM [VALLATRO_ProcedureLine] WHERE [ProcedureID] = @ProcedureID ORDER BY [LineNumber] ", "Table", New Hashtable From {{"@ProcedureID", lProcedureID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsLines) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return New DataView(New DataSet().Tables.Add("Table"))
            End If
            Dim dtvLines As New DataView(dtsLines.Tables(0))
            _dicProcedureLines(lProcedureID) = dtvLines
            Return dtvLines
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New DataView(New DataSet().Tables.Add("Table"))
    End Function

    ''' <summary>
    ''' Copies the lines of procedure lFromProcedureID to the procedure in the batch's @ProcedureID
    ''' variable (the copy made just before).
    ''' </summary>
    Public Shared Function GetSQL_CopyProcedureLines(ByVal lFromProcedureID As Long, ByVal typConnection As IConnectionVars) As String
        Return " INSERT INTO [VALLATRO_ProcedureLine] ([ProcedureID], " & LINE_COLUMNS & ") " &
               " SELECT @ProcedureID, " & LINE_COLUMNS & " FROM [VALLATRO_ProcedureLine] WHERE [ProcedureID] = " & lFromProcedureID & " " & vbNewLine
    End Function

    ''' <summary>
    ''' The procedure entity carries no lines: the lines stay with the procedure they were written
    ''' for. A procedure saved as a new issue of another (_OriginalID) takes that procedure's lines;
    ''' the cache of the saved procedure is dropped. Runs in the caller's transaction.
    ''' </summary>
    Public Shared Function SaveProcedureLines(ByVal typProcedure As cls_VALLATRO_Procedure, ByVal typConnection As IConnectionVars) As Boolean
        Try
            _dicProcedureLines.Remove(typProcedure.ID)
            If typProcedure._OriginalID <= 0 OrElse typProcedure._OriginalID = typProcedure.ID Then Return True
            Dim sSQL As String = " DECLARE @ProcedureID BIGINT = @SavedProcedureID" & vbNewLine
            sSQL &= " IF NOT EXISTS (SELECT [ID] FROM [VALLATRO_ProcedureLine] WHERE [ProcedureID] = @ProcedureID) " & vbNewLine
            sSQL &= GetSQL_CopyProcedureLines(typProcedure._OriginalID, typConnection)
            Return typConnection.dbcConnector.ExecTransaction(sSQL, New Hashtable From {{"@SavedProcedureID", typProcedure.ID}})
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
