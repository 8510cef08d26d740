''' <summary>
''' The translated code and name of depots (TMS_Depot_ML), one row per depot and language.
''' </summary>
Public Class clsDepot_ML

    ''' <summary>
    ''' Writes the depot's code and name for the current language (adding the row when the language
    ''' has none), in the caller's open transaction.
    ''' </summary>
    Public Shared Function Update_TMS_Depot_ML(ByVal typDepot As cls_TMS_Depot, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim htParameters As New Hashtable From {{"@ID", typDepot.ID}, {"@LanguageID", typConnection.chlHandler.Language.CurrentLanguageID},
                                                   {"@Code", If(typDepot.Code, "")}, {"@Name", If(typDepot.Name, "")}}
            Dim sSQL As String = "IF EXISTS (SELECT 1 FROM [TMS_Depot_ML] WHERE [DepotID] = @ID AND [LanguageID] = @LanguageID)" & vbNewLine &
                                 "  UPDATE [TMS_Depot_ML] SET [Code] = @Code, [Name] = @Name WHERE [DepotID] = @ID AND [LanguageID] = @LanguageID" & vbNewLine &
                                 "ELSE" & vbNewLine &
                                 "  INSERT INTO [TMS_Depot_ML] ([DepotID], [LanguageID], [Code], [Name]) VALUES (@ID, @LanguageID, @Code, @Name)"
            Return If(typConnection.dbcConnector.IsInTransaction, typConnection.dbcConnector.ExecTransaction(sSQL, htParameters), typConnection.dbcConnector.ExecSQL(sSQL, htParameters))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
