' Builds SQL text for the AMS_Product_ML table and runs the save and existence checks for it. Each
' row holds Code, Description, Manufacturer, Brand and Model for one product in one language,
' keyed by AMS_ProductID and LanguageID. Update_AMS_Product_ML first calls IsExist_AMS_Product_ML,
' which reuses the SELECT builder with a WHERE condition. It then picks the UPDATE or INSERT
' builder and executes the resulting string in a transaction. Every member is Shared, takes the
' connection as a parameter and keeps no state between calls.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA_DX_Controls


Public Class clsAMS_Product_ML


#Region "Querys"
#Region "CRUD"
    ''' <summary>
    ''' Fills AMS_ProductID with the product's own ID and LanguageID with sysInfo.CurrentLanguageID,
    ''' so the new row belongs to the current language. Text fields go through Str2SQL, while the
    ''' two IDs are concatenated as plain numbers.
    ''' </summary>
    Public Shared Function GetSQL_Insert_AMS_Product_ML(ByVal typAMS_Product As cls_AMS_Product, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typAMS_Product
                sSQL = " INSERT INTO [AMS_Product_ML] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [Manufacturer] "
                sSQL &= ", [Brand] "
                sSQL &= ", [Model] "
                sSQL &= ", [AMS_ProductID] "
                sSQL &= ", [LanguageID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Manufacturer)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Brand)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Model)
                sSQL &= ", " & .ID
                sSQL &= ", " & sysInfo.CurrentLanguageID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' When an exception occurs, the query is replaced by a call to LogCriticalError
            ' carrying this method's name, and the error is reported through the handler. Whoever
            ' executes the returned string then runs the logging call instead of a partly built
            ' statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                  ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Changes only the descriptive columns and leaves both key columns alone. For product 42 in
    ''' language 1, the tail reads WHERE [AMS_ProductID] = 42 AND [LanguageID] = 1, so only that one
    ''' translation row is touched.
    ''' </summary>
    Public Shared Function GetSQL_Update_AMS_Product_ML(ByVal typAMS_Product As cls_AMS_Product, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typAMS_Product
                sSQL = " UPDATE [AMS_Product_ML] "
                sSQL &= " SET "
                sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [Manufacturer] = " & typConnection.dbcConnector.Str2SQL(.Manufacturer)
                sSQL &= ", [Brand] = " & typConnection.dbcConnector.Str2SQL(.Brand)
                sSQL &= ", [Model] = " & typConnection.dbcConnector.Str2SQL(.Model)


                sSQL &= " WHERE "
                sSQL &= " [AMS_ProductID] "
                sSQL &= " = "
                sSQL &= .ID
                sSQL &= " AND [LanguageID] = " & sysInfo.CurrentLanguageID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                  ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Public Shared Function GetSQL_Delete_AMS_Product_ML(ByVal typAMS_Product As cls_AMS_Product, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' Filters on the product ID alone, so the rows for every language of that product
            ' match, not just the current one.
            sSQL = " DELETE [AMS_Product_ML] "

            sSQL &= " WHERE "
            sSQL &= " [AMS_ProductID] = " & typAMS_Product.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                  ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region
#Region "Others"
    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must carry its own leading space and
    ''' keyword, as IsExist_AMS_Product_ML does with " WHERE ...". With the default empty string,
    ''' every row of the table is selected.
    ''' </summary>
    Public Shared Function GetSQL_AMS_Product_ML(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [Code] "
            sSQL &= ", [Description] "
            sSQL &= ", [Manufacturer] "
            sSQL &= ", [Brand] "
            sSQL &= ", [Model] "
            sSQL &= ", [AMS_ProductID] "
            sSQL &= ", [LanguageID] "
            sSQL &= " FROM [AMS_Product_ML] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                  ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region
#End Region
#Region "Functions"
    ''' <summary>
    ''' Returns True only when the chosen statement commits. A failed transaction is reported with
    ''' the connector's last exception and returns False, and so does an exception thrown here.
    ''' </summary>
    Public Shared Function Update_AMS_Product_ML(ByVal typAMS_Product As cls_AMS_Product, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            ' The existence check reads the language from the handler, while the builders read
            ' sysInfo.CurrentLanguageID. Both must hold the same ID for an existing row to take
            ' the UPDATE branch and be written to that same row.
            If (IsExist_AMS_Product_ML(typAMS_Product.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection)) Then
                sSQL = GetSQL_Update_AMS_Product_ML(typAMS_Product, typConnection)
            Else
                sSQL = GetSQL_Insert_AMS_Product_ML(typAMS_Product, typConnection)
            End If

            ' If a builder threw, sSQL holds the LogCriticalError call, and that call is what this
            ' transaction executes.
            If typConnection.dbcConnector.ExecTransaction(sSQL) Then
                bReturn = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Selects the rows matching both keys and turns the connector's three-way emptiness result
    ''' into a Boolean.
    ''' </summary>
    Public Shared Function IsExist_AMS_Product_ML(ByVal lAMS_ProductID As Long, ByVal iLanguageID As Integer, ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim dbsDataSet As DataSet
            Dim sCondition As String = ""

            sCondition = " WHERE [AMS_ProductID] = " & lAMS_ProductID
            sCondition &= " AND [LanguageID] = " & iLanguageID
            sSQL = GetSQL_AMS_Product_ML(typConnection, sCondition)

            dbsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' A False result from DatasetIsEmpty means at least one row came back, so the row
            ' exists. An Error is reported and counts as not existing, which sends
            ' Update_AMS_Product_ML down the INSERT branch.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dbsDataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    bReturn = False
                Case TrueFalseErrorType.False
                    bReturn = True
                Case TrueFalseErrorType.True
                    bReturn = False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
#End Region
End Class
