''' <summary>
''' Reads the pallet loads (WMS_PalletLoad) with their lines.
''' </summary>
Public Class clsPalletLoad

    ''' <summary>
    ''' The pallet load with this ID and its lines; a new load (ID 0) when none.
    ''' </summary>
    Public Shared Function GetWMS_PalletLoad(ByVal lPalletLoadID As Long, ByVal typConnection As IConnectionVars) As cls_WMS_PalletLoad
        Dim typPalletLoad As New cls_WMS_PalletLoad
        Try
            Dim dtsLoad As DataSet = typConnection.dbcConnector.GetDataSet("SELECT * FROM [WMS_PalletLoad] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", lPalletLoadID}})
            ' DatasetIsEmpty gives three outcomes. True (no row) matches no Case, so the unfilled
            ' load is returned.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsLoad)
                Case TrueFalseErrorType.Error
                    ' The connector's last exception is reported, not thrown, and the unfilled
                    ' load is still returned.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim drwLoad As DataRow = dtsLoad.Tables(0).Rows(0)
                    With typPalletLoad
                        ' Val reads leading numeric text, so a DBNull cell (ToString gives "")
                        ' becomes 0 instead of throwing.
                        .ID = Val(drwLoad("ID").ToString)
                        .LoadNo = drwLoad("LoadNo").ToString
                        .CustomerID = Val(drwLoad("CustomerID").ToString)
                        .EnteredByID = Val(drwLoad("EnteredByID").ToString)
                        .NumPallets = Val(drwLoad("NumPallets").ToString)
                        ' A null date keeps the property's default value.
                        If Not IsDBNull(drwLoad("EnteredDate")) Then .EnteredDate = CDate(drwLoad("EnteredDate"))
                        ' This must follow the ID assignment, because the lines are looked up by
                        ' the ID just read.
                        .PalletLines = clsPalletLoadLine.GetPalletLoadLines(.ID, typConnection)
                    End With
            End Select
        Catch ex As Exception
            ' If the lines lookup fails, the caller still gets the header fields filled so far.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPalletLoad
    End Function

End Class
