Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' The finished products of manufacturing procedures ([VALLATRO_ProcedureFinProduct]: ProcedureID,
''' ProductID, UnitsPerHour, NumberOfPersons, OverheadHours, LabourHours).
''' </summary>
Public Class clsProcedureFinProduct

    Private Const COPY_COLUMNS As String = "[ProductID], [UnitsPerHour], [NumberOfPersons], [OverheadHours], [LabourHours]"

    ''' <summary>
    ''' The first finished product row that sCondition (" WHERE ...") finds; a new one (ID 0) when
    ''' none.
    ''' </summary>
    Public Shared Function GetVALLATRO_ProcedureFinProduct(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As cls_VALLATRO_ProcedureFinProduct
        Dim typFinProduct As New cls_VALLATRO_ProcedureFinProduct
        Try
            Dim dtsFinProduct As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [ID], [UnitsPerHour] FROM [VALLATRO_ProcedureFinProduct] " & sCondition)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFinProduct)
                Case TrueFalseErrorType.False
                    With dtsFinProduct.Tables(0).Rows(0)
                        typFinProduct.ID = CLng(.Item("ID"))
                        If Not IsDBNull(.Item("UnitsPerHour")) Then typFinProduct.UnitsPerHour = CDec(.Item("UnitsPerHour"))
                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFinProduct
    End Function

    ''' <summary>
    ''' Copies the finished products of procedure lFromProcedureID to the procedure in the batch's
    ''' @ProcedureID variable.
    ''' </summary>
    Public Shared Function GetSQL_CopyProcedureFinProduct(ByVal lFromProcedureID As Long, ByVal typConnection As IConnectionVars) As String
        Return " INSERT INTO [VALLATRO_ProcedureFinProduct] ([ProcedureID], " & COPY_COLUMNS & ") " &
               " SELECT @ProcedureID, " & COPY_COLUMNS & " FROM [VALLATRO_ProcedureFinProduct] WHERE [ProcedureID] = " & lFromProcedureID & " " & vbNewLine
    End Function

    ''' <summary>
    ''' The procedure entity carries no finished products: a procedure saved as a new issue of
    ''' another (_OriginalID) takes that procedure's finished products. Runs in the caller's
    ''' transaction.
    ''' </summary>
    Public Shared Function SaveProcedureFinProducts(ByVal typProcedure As cls_VALLATRO_Procedure, ByVal typConnection As IConnectionVars) As Boolean
        Try
            If typProcedure._OriginalID <= 0 OrElse typProcedure._OriginalID = typProcedure.ID Then Return True
            Dim sSQL As String = " DECLARE @ProcedureID BIGINT = @NewProcedureID" & vbNewLine
            sSQL &= " IF NOT EXISTS (SELECT [ID] FROM [VALLATRO_ProcedureFinProduct] WHERE [ProcedureID] = @ProcedureID) " & vbNewLine
            sSQL &= GetSQL_CopyProcedureFinProduct(typProcedure._OriginalID, typConnection)
            Return typConnection.dbcConnector.ExecTransaction(sSQL, New Hashtable From {{"@NewProcedureID", typProcedure.ID}})
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
