''' <summary>
''' Produces the next common number. GenerateCommonNumber wraps the expression from
''' clsCommonFunctions.GenerateNumber in a SELECT and reads the single AutoNum value. It then
''' records that value in the CommonNumber table with the server's current time. It returns an empty
''' string when the query yields no rows or fails, and errors go to the connection's handler.
''' </summary>
Public Class clsCommonNumber
    Public Shared Function GenerateCommonNumber(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String


        'Returns the next number in the sequence for the Common Number
        'If number then saves into the CommonNumberTable

        Dim ds As DataSet
        Dim dr As DataRow
        Dim sCommonNumber As String = ""

        Dim sSQL As String = ""
        Try

            sSQL = "SELECT (" & clsCommonFunctions.GenerateNumber(typConnection, "COMMON_NUMBER", "", "", True, "", 0, False) & ") AS AutoNum "
            ds = typConnection.dbcConnector.GetDataSet(sSQL)
            ' A number is only read and recorded in the False_ case, when rows are present; an
            ' empty dataset leaves sCommonNumber empty without any message.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)

                Case LANTAVIA.Enums.TrueFalseErrorType.False_
                    'Continue
                    dr = ds.Tables(0).Rows(0)
                    sCommonNumber = dr("AutoNum").ToString

                    sSQL = "INSERT INTO CommonNumber(DocNumber, WhenGenerated) VALUES(" & typConnection.dbcConnector.Str2SQL(sCommonNumber) & ", GetDate())"
                    typConnection.dbcConnector.ExecTransaction(sSQL)

                Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                    'Error

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sCommonNumber

    End Function
End Class
