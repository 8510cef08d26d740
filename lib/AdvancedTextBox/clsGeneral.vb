Imports System.Data.Common

''' <summary>Shared helpers of the lookup boxes and listings.</summary>
Public Class clsGeneral

    ''' <summary>
    ''' Runs sSQL on a new connection of the connector (an IDatabaseInterface, late-bound) with
    ''' its values as parameters, given as name/value pairs, and returns the first table.
    ''' </summary>
    Public Shared Function GetDataTable(ByVal oConnector As Object, ByVal sSQL As String, ByVal ParamArray oNamesAndValues() As Object) As DataTable
        Dim conDB As DbConnection = CType(oConnector.GetNewConnection(), DbConnection)
        Dim bOpened As Boolean = False
        Try
            If conDB.State <> ConnectionState.Open Then
                conDB.Open()
                bOpened = True
            End If
            Using cmdQuery As DbCommand = conDB.CreateCommand()
                cmdQuery.CommandText = sSQL
                For i As Integer = 0 To oNamesAndValues.Length - 2 Step 2
                    If sSQL.IndexOf(CStr(oNamesAndValues(i)), StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                    Dim prmValue As DbParameter = cmdQuery.CreateParameter()
                    prmValue.ParameterName = CStr(oNamesAndValues(i))
                    prmValue.Value = If(oNamesAndValues(i + 1), DBNull.Value)
                    cmdQuery.Parameters.Add(prmValue)
                Next
                Dim dtbResult As New DataTable("Table")
                Using rdrRows As DbDataReader = cmdQuery.ExecuteReader()
                    dtbResult.Load(rdrRows)
                End Using
                Return dtbResult
            End Using
        Finally
            If bOpened Then conDB.Close()
        End Try
    End Function

End Class
