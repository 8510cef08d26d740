''' <summary>
''' The ROUNDING_DIRECTION parameter IDs for rounding up and down (NumField1 holds the
''' enumRoundingDirection value), which frmProductPriceLevels compares the rounding rows with.
''' </summary>
Public Class clsRoundingDirectionVariables

    Public _lRoundingDirectionID_Up As Long
    Public _lRoundingDirectionID_Down As Long

    Public Sub New(ByVal typConnection As IConnectionVars)
        Try
            _lRoundingDirectionID_Up = clsParamVar.GetID(typConnection, "ROUNDING_DIRECTION", enumRoundingDirection.Up, ReturnTypes.NumField1, False)
            _lRoundingDirectionID_Down = clsParamVar.GetID(typConnection, "ROUNDING_DIRECTION", enumRoundingDirection.Down, ReturnTypes.NumField1, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
