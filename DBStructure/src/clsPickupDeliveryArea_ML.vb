''' <summary>
''' The translated code and description of pickup/delivery areas (PickupDeliveryArea_ML), one row
''' per area and language.
''' </summary>
Public Class clsPickupDeliveryArea_ML

    ''' <summary>
    ''' Writes the area's code and description for the current language (adding the row when the
    ''' language has none), in the caller's open transaction.
    ''' </summary>
    Public Shared Function Update_PickupDeliveryArea_ML(ByVal typArea As cls_PickupDeliveryArea, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim htParameters As New Hashtable From {{"@ID", typArea.ID}, {"@LanguageID", typConnection.chlHandler.Language.CurrentLanguageID},
                                                   {"@Code", If(typArea.Code, "")}, {"@Description", If(typArea.Description, "")}}
            Dim sSQL As String = "IF EXISTS (SELECT 1 FROM [PickupDeliveryArea_ML] WHERE [PickupDeliveryAreaID] = @ID AND [LanguageID] = @LanguageID)" & vbNewLine &
                                 "  UPDATE [PickupDeliveryArea_ML] SET [Code] = @Code, [Description] = @Description WHERE [PickupDeliveryAreaID] = @ID AND [LanguageID] = @LanguageID" & vbNewLine &
                                 "ELSE" & vbNewLine &
                                 "  INSERT INTO [PickupDeliveryArea_ML] ([PickupDeliveryAreaID], [LanguageID], [Code], [Description]) VALUES (@ID, @LanguageID, @Code, @Description)"
            Return If(typConnection.dbcConnector.IsInTransaction, typConnection.dbcConnector.ExecTransaction(sSQL, htParameters), typConnection.dbcConnector.ExecSQL(sSQL, htParameters))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
