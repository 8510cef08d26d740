' Builds a list of cls_TMS_Consignment objects from a dataset, reloading each row through
' GetConsignment by its ID; the connection supplies both the emptiness check and error reporting.
Option Explicit On
Imports System.Reflection
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Partial Public Class clsConsignment
    Implements AdvancedTextBox.iGetDetails
    Public Shared Function Populate_TMS_Consignments(dstDataset As System.Data.DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_TMS_Consignment)
        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                ' An empty dataset returns Nothing, not an empty list.
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False
                    Dim lstDO As New List(Of cls_TMS_Consignment)

                    ' Only the first table is read, and each row needs an ID column.
                    For Each oneRow As DataRow In dstDataset.Tables(0).Rows
                        Dim oneDO As New cls_TMS_Consignment
                        oneDO = GetConsignment(oneRow("ID"), typConnection)
                        lstDO.Add(oneDO)
                    Next

                    Return lstDO

                Case TrueFalseErrorType.Error
                    ' Reports the connector's stored error, then returns Nothing.
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            ' Any exception, including one from GetConsignment, discards the partial list and
            ' returns Nothing.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
