''' <summary>
''' Reads and writes PromotionPriceCustExclusion rows, each holding a promotion ID with customer,
''' customer group and delivery run IDs, using the same builder-and-connector pattern as the
''' alternative-product class. Insert and Update run one statement through ExecSQL with no
''' transaction calls of their own. SavePromotionPriceCustExclusions deletes a promotion's rows and
''' inserts its CustExclusions list again through ExecTransaction, leaving begin and commit to the
''' caller. Populate_PromotionPriceCustExclusion turns one DataView row into an entity. When a
''' builder fails, it keeps whatever text it had built so far.
''' </summary>
Public Class clsPromotionPriceCustExclusion
#Region "Populate Data"

    ''' <summary>
    ''' Fills an entity from row iRow. A Nothing view or table reports the connector's last error.
    ''' An iRow beyond the view returns a default entity without any report. A column that fails to
    ''' convert is reported, and the partly filled entity is still returned.
    ''' </summary>
    Public Shared Function Populate_PromotionPriceCustExclusion(ByVal dtvLines As DataView, ByVal iRow As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_PromotionPriceCustExclusion
        Dim typPromotionPriceCustExclusion As New LANTAVIA.Entities.cls_PromotionPriceCustExclusion

        Try
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            ElseIf dtvLines.Count > iRow Then
                With dtvLines.Item(iRow)
                    typPromotionPriceCustExclusion.ID = .Item("ID")
                    typPromotionPriceCustExclusion.PromotionPriceID = .Item("PromotionPriceID")
                    typPromotionPriceCustExclusion.CustomerID = .Item("CustomerID")
                    typPromotionPriceCustExclusion.CustomerGroupID = .Item("CustomerGroupID")
                    typPromotionPriceCustExclusion.DeliveryRunID = .Item("DeliveryRunID")
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typPromotionPriceCustExclusion
    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Executes the UPDATE through ExecSQL and makes no begin, commit or rollback call here. On
    ''' False it reports the connector's stored error and leaves that error in place.
    ''' </summary>
    Public Shared Function UpdatePromotionPriceCustExclusion(ByVal typPromotionPriceCustExclusion As LANTAVIA.Entities.cls_PromotionPriceCustExclusion, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bResult As Boolean = False

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_Update_PromotionPriceCustExclusion(typPromotionPriceCustExclusion, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(strSQL)

            If Not bResult Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bResult
    End Function
#End Region


#Region "Insert"
    ''' <summary>
    ''' Same as the update path, but with the INSERT text. The new row's ID is not read back into
    ''' the entity.
    ''' </summary>
    Public Shared Function InsertPromotionPriceCustExclusion(ByVal typPromotionPriceCustExclusion As LANTAVIA.Entities.cls_PromotionPriceCustExclusion, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bResult As Boolean = False

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_Insert_PromotionPriceCustExclusion(typPromotionPriceCustExclusion, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(strSQL)

            If Not bResult Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bResult
    End Function
#End Region

#Region "SQL..."
#Region "Get..."
#Region "SQL Inserts"
    ''' <summary>
    ''' ID is omitted, so the table must supply it, and values go in unquoted. For example,
    ''' PromotionPriceID 12, CustomerID 0, CustomerGroupID 3 and DeliveryRunID 0 end the text with
    ''' VALUES (  12, 0, 3, 0 ). On an exception the error is reported and the text built up to that
    ''' point is returned as is.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PromotionPriceCustExclusion(ByVal typPromotionPriceCustExclusion As LANTAVIA.Entities.cls_PromotionPriceCustExclusion, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typPromotionPriceCustExclusion
                strSQL = " INSERT INTO [PromotionPriceCustExclusion] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [PromotionPriceID] "
                strSQL = strSQL & ", [CustomerID] "
                strSQL = strSQL & ", [CustomerGroupID] "
                strSQL = strSQL & ", [DeliveryRunID] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  " & .PromotionPriceID
                strSQL = strSQL & ", " & .CustomerID
                strSQL = strSQL & ", " & .CustomerGroupID
                strSQL = strSQL & ", " & .DeliveryRunID
                strSQL = strSQL & " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL
    End Function
#End Region

#Region "SQL Updates"
    ''' <summary>
    ''' Rewrites all four data columns, PromotionPriceID included, for the row matching ID. For
    ''' example, ID 9 ends the text with "WHERE  [ID]  = 9".
    ''' </summary>
    Public Shared Function GetSQL_Update_PromotionPriceCustExclusion(ByVal typPromotionPriceCustExclusion As LANTAVIA.Entities.cls_PromotionPriceCustExclusion, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typPromotionPriceCustExclusion
                strSQL = " UPDATE [PromotionPriceCustExclusion] "
                strSQL = strSQL & " SET "
                strSQL = strSQL & "  [PromotionPriceID] = " & .PromotionPriceID
                strSQL = strSQL & ", [CustomerID] = " & .CustomerID
                strSQL = strSQL & ", [CustomerGroupID] = " & .CustomerGroupID
                strSQL = strSQL & ", [DeliveryRunID] = " & .DeliveryRunID
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " [ID] "
                strSQL = strSQL & " = "
                strSQL = strSQL & .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL
    End Function
#End Region
#End Region

#Region "Get SQL..."

    ''' <summary>
    ''' Targets every exclusion of one promotion by PromotionPriceID, which lets
    ''' SavePromotionPriceCustExclusions rebuild the set from scratch.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PromotionPriceCustExclusion(ByVal lPromotionPriceID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [PromotionPriceCustExclusion] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [PromotionPriceID] = " & lPromotionPriceID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' sCondition follows "FROM [PromotionPriceCustExclusion] " exactly as given, so it must carry
    ''' its own WHERE. The empty default returns every row.
    ''' </summary>
    Public Shared Function GetSQL_PromotionPriceCustExclusion(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                           Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [PromotionPriceID] "
            strSQL = strSQL & ", [CustomerID] "
            strSQL = strSQL & ", [CustomerGroupID] "
            strSQL = strSQL & ", [DeliveryRunID] "
            strSQL = strSQL & " FROM [PromotionPriceCustExclusion] "
            strSQL = strSQL & sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL
    End Function
#End Region

    ''' <summary>
    ''' Clears the promotion's exclusions, then inserts each item of CustExclusions after stamping
    ''' typPromotionPrice.ID onto it. Statements go through ExecTransaction with no begin or commit
    ''' here, so the caller owns the transaction. The caller must roll back when False comes back,
    ''' since the delete or earlier inserts may already have run within it.
    ''' </summary>
    Public Shared Function SavePromotionPriceCustExclusions(ByVal typPromotionPrice As LANTAVIA.Entities.cls_PromotionPrice, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""


            strSQL = GetSQL_Delete_PromotionPriceCustExclusion(typPromotionPrice.ID, typConnection)
            Dim bResult As Boolean = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bResult Then
                For Each custExclusion As LANTAVIA.Entities.cls_PromotionPriceCustExclusion In typPromotionPrice.CustExclusions
                    custExclusion.PromotionPriceID = typPromotionPrice.ID
                    strSQL = GetSQL_Insert_PromotionPriceCustExclusion(custExclusion, typConnection)
                    bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                    ' The first failed insert ends the loop with False. An empty list leaves True
                    ' after the delete. A Nothing list throws into the catch, which reports the
                    ' error and returns False without a rollback.
                    If Not bResult Then Exit For
                Next
            End If

            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
    End Function

#End Region

End Class
