''' <summary>
''' Reads the vehicle types (TMS_VehicleType).
''' </summary>
Public Class clsVehicleType

    ''' <summary>
    ''' The vehicle type with this ID, its code and description in the current language; a new one
    ''' (ID 0) when none.
    ''' </summary>
    Public Shared Function GetTMS_VehicleType(ByVal lVehicleTypeID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_VehicleType
        ' This entity is returned as it is when the query fails, finds no row or throws, so
        ' callers can tell "not found" by its default ID.
        Dim typType As New cls_TMS_VehicleType
        Try
            ' The generated Code fragment must produce the MLCode column and end with its own
            ' comma, because the ISNULL expression follows without one. Description falls back to
            ' the base text when the type has no row for the language.
            Dim sSQL As String = "SELECT VT.*, " & typConnection.chlHandler.GenerateMLFieldStatement("Code", "VT", "VT_ML", "MLCode") &
                                 " ISNULL([VT_ML].[Description], [VT].[Description]) AS [MLDescription] FROM [TMS_VehicleType] AS VT " &
                                 " LEFT JOIN [TMS_VehicleType_ML] AS VT_ML ON VT_ML.[VehicleTypeID] = VT.[ID] AND VT_ML.[LanguageID] = @LanguageID" &
                                 " WHERE VT.[ID] = @ID"
            Dim dtsTypes As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@LanguageID", sysInfo.CurrentLanguageID}, {"@ID", lVehicleTypeID}})
            ' Only the False case (a non-empty result) reads data, and it uses row 0 alone. An
            ' empty result leaves the new entity untouched.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTypes)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim drwType As DataRow = dtsTypes.Tables(0).Rows(0)
                    ' Num turns a missing column or a NULL into 0 instead of throwing. Val reads
                    ' only the leading number of the text, so "12.5" gives 12.5.
                    Dim Num = Function(sColumn As String) Val(If(drwType.Table.Columns.Contains(sColumn), drwType(sColumn).ToString, ""))
                    With typType
                        .ID = Num("ID")
                        ' MLCode and MLDescription are read without the Num guard, so a missing
                        ' column throws here, after ID is already set.
                        .Code = drwType("MLCode").ToString
                        .Description = drwType("MLDescription").ToString
                        .Tyres = Num("Tyres")
                        .Spares = Num("Spares")
                        .KGCapacity = Num("KGCapacity")
                        .CubicCapacity = Num("CubicCapacity")
                        .ContainerCapacity = Num("ContainerCapacity")
                        .PreTripQuestionSetID = Num("PreTripQuestionSetID")
                        .PrimeMoverFlag = Num("PrimeMoverFlag")
                        .AverageDistance = Num("AverageDistance")
                        .CasualFlag = Num("CasualFlag")
                        .CategoryID = Num("CategoryID")
                        .ManifestStartQuSetID = Num("ManifestStartQuSetID")
                        .ManifestCompleteQuSetID = Num("ManifestCompleteQuSetID")
                        .Active = Num("Active")
                        .EnteredByID = Num("EnteredByID")
                        .LastUserID = Num("LastUserID")
                    End With
            End Select
        Catch ex As Exception
            ' The entity goes back with whatever fields were filled before the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typType
    End Function

End Class
