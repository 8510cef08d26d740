' Maps rows of the POSScreen table to cls_POSScreen objects and writes them back. The Get
' functions build a SELECT through GetSQL_POSScreen, run it on the connection's dbcConnector and
' pass the DataSet to the Populate functions. Insert and Update build their statement through the
' matching GetSQL function and run it inside a transaction that is committed only when execution
' succeeds. Errors go to the connection's chlHandler rather than being thrown, so callers get a
' default object, a partial or empty list, False or an empty string. InitialisePOSScreen
' separately reads parameter rows into the telephone type IDs of cls_POSScreen's shared Debtor and
' LoyaltyCustomer and into the instance's layby withheld percentage.
Option Explicit On

Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.InterfacesWin

Public Class clsPOSScreen

#Region "Functions - Populates"
    ''' <summary>
    ''' Maps row iRow (the first row by default) of the first table. On an empty dataset, an Unknown
    ''' check or an iRow past the last row, the freshly created cls_POSScreen comes back with its
    ''' default values.
    ''' </summary>
    Public Shared Function Populate_POSScreen(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional iRow As Integer = 0) As cls_POSScreen
        Dim datRow As DataRow
        Dim typPOSScreen As New cls_POSScreen
        Try
            ' The check has three outcomes: Unknown means the check itself failed, so the
            ' connector's stored exception is reported; False means there are rows to map; True
            ' means the dataset is empty, so nothing is mapped.
            Dim emtCheck As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If emtCheck = LANTAVIA.Enums.TrueFalseErrorType.Unknown Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                If emtCheck = LANTAVIA.Enums.TrueFalseErrorType.False Then
                    datRow = dtsDataset.Tables(0).Rows(iRow)
                    With typPOSScreen
                        ' ID is assigned through the cls_POSAttributeBase type, so the base
                        ' declaration receives it. CLng throws on a DBNull ID, and the catch
                        ' reports that failure.
                        DirectCast(typPOSScreen, cls_POSAttributeBase).ID = CLng(datRow("ID"))
                        ' DBNull.ToString returns an empty string, so a null Name or Description
                        ' becomes "" rather than failing.
                        .ScreenName = datRow("Name").ToString()
                        .Description = datRow("Description").ToString()
                        .Active = CType(datRow("Active"), LANTAVIA.Enums.YesNoType)

                    End With
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSScreen
    End Function

    ''' <summary>
    ''' Builds one cls_POSScreen per row, in table order. An exception partway through is reported,
    ''' and the items added before it stay in the returned list.
    ''' </summary>
    Public Shared Function Populate_POSScreens(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_POSScreen)
        Dim datRow As DataRow
        Dim lstPOSScreen As New List(Of cls_POSScreen)
        Try
            Dim emtCheck As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If emtCheck = LANTAVIA.Enums.TrueFalseErrorType.Unknown Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                If emtCheck = LANTAVIA.Enums.TrueFalseErrorType.False Then
                    ' Unlike Populate_POSScreen, this loop reads every row and sets only ID,
                    ' ScreenName and Description on each item.
                    For Each datRow In dtsDataset.Tables(0).Rows
                        Dim typPOSScreen As New cls_POSScreen
                        With typPOSScreen
                            DirectCast(typPOSScreen, cls_POSAttributeBase).ID = CLng(datRow("ID"))
                            .ScreenName = datRow("Name").ToString()
                            .Description = datRow("Description").ToString()
                        End With

                        lstPOSScreen.Add(typPOSScreen)
                    Next
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstPOSScreen
    End Function

    ''' <summary>
    ''' Initialises various options for POSScreen
    ''' </summary>
    Public Sub InitialisePOSScreen(typPOSScreen As cls_POSScreen, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        ' Without a connection nothing is set, and the existing values are kept.
        If Not typConnection Is Nothing Then
            ' The home type is the TELEPHONE_TYPE parameter with FlagField1 = 0 and FlagField3 =
            ' 0. Only the ID of the row that GetParam returns is used.
            cls_POSScreen.Debtor.HomePhoneTypeID = ManageParameters.clsParam.GetParam(" WHERE Param = 'TELEPHONE_TYPE' AND FlagField1 = 0 AND FlagField3 = 0",
                                                                                      typConnection.chlHandler).ID
            ' LoyaltyCustomer copies the Debtor value, so both always hold the same home phone
            ' type ID after this call.
            cls_POSScreen.LoyaltyCustomer.HomePhoneTypeID = cls_POSScreen.Debtor.HomePhoneTypeID

            ' The mobile type is the TELEPHONE_TYPE parameter with FlagField3 = 1.
            cls_POSScreen.Debtor.MobilePhoneTypeID = ManageParameters.clsParam.GetParam(" WHERE Param = 'TELEPHONE_TYPE' AND FlagField3 = 1",
                                                                                        typConnection.chlHandler).ID
            cls_POSScreen.LoyaltyCustomer.MobilePhoneTypeID = cls_POSScreen.Debtor.MobilePhoneTypeID

            ' Val parses the leading numeric part of TextField1 with a period as the decimal
            ' point, so "12.5%" gives 12.5 and non-numeric text gives 0.
            typPOSScreen.LaybyWithheldPercentage = CDec(Val(ManageParameters.clsParam.GetParam(" WHERE Param = 'POS_LAYBYS' AND Code = 'WITHHELD_PERCENTAGE'",
                                                                                               typConnection.chlHandler).TextField1))
        End If
    End Sub
#End Region

#Region "Functions - Do"
    ''' <summary>
    ''' The steps run in order: BeginTransaction, ExecTransaction, CommitTransaction. The result is
    ''' True only when both the execution and the commit report success.
    ''' </summary>
    Public Shared Function UpdatePOSScreen(ByVal typPOSScreen As cls_POSScreen, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_POSScreen(typPOSScreen, typConnection)
            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnOK Then
                blnOK = typConnection.dbcConnector.CommitTransaction()
            End If
            ' This covers both a failed execution and a failed commit, so the transaction is never
            ' left open on a False result.
            If Not blnOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception at any point, including in building the SQL, rolls back the transaction
            ' begun above.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnOK
    End Function

    ''' <summary>
    ''' Follows the same transaction pattern as UpdatePOSScreen, with the INSERT statement in place
    ''' of the UPDATE.
    ''' </summary>
    Public Shared Function InsertPOSScreen(ByVal typPOSScreen As cls_POSScreen, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_POSScreen(typPOSScreen, typConnection)
            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            If blnOK Then
                blnOK = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not blnOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The connector's stored exception is cleared once it has been reported, so a
                ' later error check does not pick it up again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnOK
    End Function
#End Region

#Region "Functions - GetSQLs"
    ''' <summary>
    ''' ID is left out of the column list, so the new row's ID comes from the database side and
    ''' typPOSScreen's ID is not used here.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSScreen(
                        ByVal typPOSScreen As cls_POSScreen,
                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSScreen
                sSQL = " INSERT INTO [POSScreen] "
                sSQL &= " ( "
                sSQL &= "  [Name] "
                sSQL &= ", [Description] "
                sSQL &= ", [Active] "
                sSQL &= " ) "

                sSQL &= " VALUES "
                sSQL &= " ( "

                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.ScreenName)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' CStr on an enum value yields its underlying number rather than its name, so
                ' Active is stored as a numeric literal.
                sSQL &= ", " & CStr(.Active)

                sSQL &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites Name, Description and Active of the single row whose ID matches the base-class ID.
    ''' For example, ID 42 ends the statement with " WHERE  [ID]  = 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_POSScreen(
                        ByVal typPOSScreen As cls_POSScreen,
                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSScreen
                sSQL = " UPDATE [POSScreen] "
                sSQL &= " SET "

                sSQL &= "  [Name] = " & typConnection.dbcConnector.Str2SQL(.ScreenName)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [Active] = " & CStr(.Active)

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= CStr(DirectCast(typPOSScreen, cls_POSAttributeBase).ID)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the DELETE statement for the base-class ID. Running it is left to the caller.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSScreen(
                        ByVal typPOSScreen As cls_POSScreen,
                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [POSScreen] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & CStr(DirectCast(typPOSScreen, cls_POSAttributeBase).ID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is inserted verbatim between FROM and GROUP BY, so it must be empty or begin with
    ''' a space and WHERE. For example, " WHERE [ID] = 5" gives "... FROM [POSScreen] PS  WHERE [ID]
    ''' = 5 GROUP BY ...". Unqualified [ID] resolves to PS.[ID] because only one table is queried.
    ''' </summary>
    Public Shared Function GetSQL_POSScreen(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "

            sSQL &= "  PS.[ID] "
            sSQL &= ", PS.[Name] "
            sSQL &= ", PS.[Description] "
            sSQL &= ", PS.[Active] "

            sSQL &= " FROM [POSScreen] PS "

            sSQL &= sCondition

            ' GROUP BY lists all four selected columns, as SQL requires for each non-aggregated
            ' selected column. An ORDER BY in sCondition would land before this clause and produce
            ' invalid SQL.
            sSQL &= " GROUP BY "
            sSQL &= "  PS.[ID] "
            sSQL &= ", PS.[Name] "
            sSQL &= ", PS.[Description] "
            sSQL &= ", PS.[Active] "
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function
#End Region

#Region "Functions - Gets"
    ''' <summary>
    ''' Delegates to the clause overload. An ID with no matching row returns a cls_POSScreen with
    ''' default values.
    ''' </summary>
    Public Shared Function GetPOSScreen(ByVal lPOSScreenID As Long,
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_POSScreen
        Dim typPOSScreen As New cls_POSScreen
        Try
            typPOSScreen = GetPOSScreen(" WHERE [ID] = " & CStr(lPOSScreenID), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSScreen
    End Function

    ''' <summary>
    ''' Only row 0 of the result is mapped, so if the clause matches several rows, the rest are
    ''' ignored.
    ''' </summary>
    Public Shared Function GetPOSScreen(ByVal sSearchClause As String,
                                        ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_POSScreen
        Dim typPOSScreen As New cls_POSScreen
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_POSScreen(typConnection, sSearchClause)
            Dim dtsList As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            typPOSScreen = Populate_POSScreen(dtsList, typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSScreen
    End Function

    ''' <summary>
    ''' Uses the same SELECT as GetPOSScreen, but maps every returned row through
    ''' Populate_POSScreens.
    ''' </summary>
    Public Shared Function GetPOSScreens(ByVal sSearchClause As String,
                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_POSScreen)
        Dim lstPOSScreen As New List(Of cls_POSScreen)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_POSScreen(typConnection, sSearchClause)
            Dim dtsList As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            lstPOSScreen = Populate_POSScreens(dtsList, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstPOSScreen
    End Function

    ''' <summary>
    ''' Returns True when some row other than lExceptID already uses the name sCode. For example,
    ''' when editing screen 7 named "Main", passing 7 returns True only if a different row is also
    ''' named Main. With the default of 0, no row is excluded unless one has ID 0.
    ''' </summary>
    Public Shared Function IsExist_POSScreen(ByVal sCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim blnBool As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_POSScreen(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & CStr(lExceptID))
            Dim dtsList As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' A non-empty result (False) means a match exists. An Unknown check is reported and,
            ' like any exception, yields False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsList)
                Case LANTAVIA.Enums.TrueFalseErrorType.Unknown
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    Return True
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnBool
    End Function

#End Region

End Class
