''' <summary>
''' Reads and writes rows of the LoyaltyCustomerCard table through the connection's dbcConnector,
''' and reports failures to its chlHandler instead of throwing them. Query methods build a SELECT
''' with GetSQL_LoyaltyCustomerCard, run it with GetDataSet and turn the first table's rows into
''' entities with Populate_LoyaltyCustomerCardList. Insert and update each wrap one statement from
''' the matching GetSQL builder in BeginTransaction, ExecTransaction and CommitTransaction, and roll
''' back when any step fails. The statement builders return an empty string when Barcode is empty
''' and a LogCriticalError EXEC when they throw, and callers execute whatever text comes back.
''' IsExist_LoyaltyCustomerCard checks whether a barcode is already used, optionally ignoring one
''' ID.
''' </summary>
Public Class clsLoyaltyCustomerCard

#Region "Populate LoyaltyCustomerCard"
    ''' <summary>
    ''' Populates LoyaltyCustomerCard List
    ''' </summary>
    ''' <param name="dtsDataset"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="iRow"></param>
    ''' <returns>list of LoyaltyCustomerCards</returns>
    Public Shared Function Populate_LoyaltyCustomerCardList(dtsDataset As DataSet, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional iRow As Integer = 0) As List(Of LANTAVIA.Entities.cls_LoyaltyCustomerCard)
        ' The list is created once and never reassigned, so the caller always gets a list back. It
        ' is empty when the dataset has no rows or the connector reports an error.
        Dim lstLoyaltyCustomerCardList As New List(Of LANTAVIA.Entities.cls_LoyaltyCustomerCard)
        Dim typResult As LANTAVIA.Enums.TrueFalseErrorType

        Try
            With typConnection
                ' DatasetIsEmpty gives three results: True means no rows, False means rows exist,
                ' and Err means the connector failed. Rows are mapped only for False.
                typResult = .dbcConnector.DatasetIsEmpty(dtsDataset)

                If typResult <> LANTAVIA.Enums.TrueFalseErrorType.Err Then
                    'Check dataset is empty
                    If typResult = LANTAVIA.Enums.TrueFalseErrorType.False Then
                        ' Only the first table is read, and it must have columns named ID,
                        ' LoyaltyCustomerID, Barcode and StatusID.
                        For Each objRow As DataRow In dtsDataset.Tables(0).Rows
                            Dim typLoyaltyCustomerCard As New LANTAVIA.Entities.cls_LoyaltyCustomerCard

                            ' These values are assigned straight from the column objects and rely
                            ' on implicit conversion, while Barcode goes through ToString, so a
                            ' DBNull barcode becomes an empty string. If a conversion throws, the
                            ' catch reports it and the returned list keeps only the rows added
                            ' before that row.
                            typLoyaltyCustomerCard.ID = objRow("ID")
                            typLoyaltyCustomerCard.LoyaltyCustomerID = objRow("LoyaltyCustomerID")
                            typLoyaltyCustomerCard.Barcode = objRow("Barcode").ToString
                            typLoyaltyCustomerCard.StatusID = objRow("StatusID")

                            lstLoyaltyCustomerCardList.Add(typLoyaltyCustomerCard)
                        Next
                    End If
                Else
                    'error
                    .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException())
                End If

            End With
        Catch ex As Exception
            ' The exception is reported, not rethrown, and the list returned below may be partly
            ' filled.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return lstLoyaltyCustomerCardList
    End Function

#End Region

#Region "Update LoyaltyCustomerCard"
    ''' <summary>
    ''' Updates LoyaltyCustomerCard
    ''' </summary>
    ''' <param name="typLoyaltyCustomerCard">LoyaltyCustomerCard Object;</param>
    ''' <param name="typConnection"></param>
    ''' <returns>[True/False]</returns>
    Public Shared Function UpdateLoyaltyCustomerCard(typLoyaltyCustomerCard As LANTAVIA.Entities.cls_LoyaltyCustomerCard,
                                  typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' This becomes True only when both the execution and the commit succeed.
        Dim bolResult As Boolean = False

        Try
            Dim sSql As String = ""

            ' The transaction is opened before the SQL is built, so a failure anywhere after this
            ' point goes through one of the rollback paths below.
            typConnection.dbcConnector.BeginTransaction()

            '   Update
            sSql = GetSQL_Update_LoyaltyCustomerCard(typLoyaltyCustomerCard, typConnection)
            ' The Boolean from ExecTransaction decides whether to commit or to roll back.
            bolResult = typConnection.dbcConnector.ExecTransaction(sSql)

            If bolResult = True Then
                ' The commit result overwrites bolResult, so a failed commit falls into the same
                ' rollback and reporting branch as a failed execution.
                bolResult = typConnection.dbcConnector.CommitTransaction
            End If

            ' This one branch covers both failure cases. The error passed on is the exception the
            ' connector stored, not a local one.
            If Not bolResult Then
                typConnection.dbcConnector.RollbackTransaction()
                'error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
            End If
        Catch ex As Exception
            ' An exception after BeginTransaction still rolls back before being reported, and the
            ' method then returns the last value of bolResult.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return bolResult
    End Function
#End Region

#Region "Insert LoyaltyCustomerCard"
    ''' <summary>
    ''' Inserts new LoyaltyCustomerCard
    ''' </summary>
    ''' <param name="typLoyaltyCustomerCard">LoyaltyCustomerCard Object;</param>
    ''' <param name="typConnection"></param>
    ''' <returns>[True/False]</returns>
    Public Shared Function InsertLoyaltyCustomerCard(typLoyaltyCustomerCard As LANTAVIA.Entities.cls_LoyaltyCustomerCard,
                                    typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bolResult As Boolean = False

        Try
            Dim sSql As String = ""

            typConnection.dbcConnector.BeginTransaction()

            '   Insert
            sSql = GetSQL_Insert_LoyaltyCustomerCard(typLoyaltyCustomerCard, typConnection)
            bolResult = typConnection.dbcConnector.ExecTransaction(sSql)

            If bolResult Then
                bolResult = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bolResult Then
                typConnection.dbcConnector.RollbackTransaction()
                'error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
                ' After reporting, the insert path clears the connector's stored exception, so a
                ' later GetErrorException does not return this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return bolResult
    End Function

    ''' <summary>
    ''' Builds the INSERT text without running it, and ID is not in the column list. Example:
    ''' LoyaltyCustomerID 7, Barcode ABC and StatusID 1 give "INSERT INTO [LoyaltyCustomerCard] (
    ''' [LoyaltyCustomerID], [Barcode], [StatusID] ) VALUES ( 7, " followed by the Str2SQL form of
    ''' ABC and ", 1 )".
    ''' </summary>
    Public Shared Function GetSQL_Insert_LoyaltyCustomerCard(typLoyaltyCustomerCard As LANTAVIA.Entities.cls_LoyaltyCustomerCard,
                                       typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typLoyaltyCustomerCard
                ' An empty barcode is reported and an empty string is returned without building
                ' any statement. In VB a Nothing string also equals "" here, so a missing barcode
                ' is rejected the same way.
                If .Barcode = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Barcode] cannot be empty.")
                    Return sSQL
                Else
                    sSQL = " INSERT INTO [LoyaltyCustomerCard] "
                End If

                sSQL += " ( "
                sSQL += "  [LoyaltyCustomerID] "
                sSQL += ", [Barcode] "
                sSQL += ", [StatusID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' The numeric fields are appended directly as text. Only Barcode is passed through
                ' Str2SQL.
                sSQL &= .LoyaltyCustomerID
                sSQL += ", " + typConnection.dbcConnector.Str2SQL(.Barcode)
                sSQL += ", " & .StatusID
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' After an exception the returned text calls the LogCriticalError procedure with this
            ' method's name, so a caller that executes it runs that procedure instead of an
            ' insert.
            sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
            'critical error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function
#End Region

#Region "Update LoyaltyCustomerCard"
    ''' <summary>
    ''' Builds an UPDATE that sets all three data columns and finds the row by ID. Example: ID 12,
    ''' LoyaltyCustomerID 7 and StatusID 1 give "SET [LoyaltyCustomerID] = 7, [Barcode] = …,
    ''' [StatusID] = 1 WHERE [ID] = 12".
    ''' </summary>
    Public Shared Function GetSQL_Update_LoyaltyCustomerCard(typLoyaltyCustomerCard As LANTAVIA.Entities.cls_LoyaltyCustomerCard,
                                      typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typLoyaltyCustomerCard
                ' Same empty-barcode rule as the insert builder: the error is reported and an
                ' empty string is returned.
                If .Barcode = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Barcode] cannot be empty.")
                    Return sSQL
                Else
                    sSQL = " UPDATE [LoyaltyCustomerCard] "
                End If

                sSQL += " SET "
                sSQL += "  [LoyaltyCustomerID] = " & .LoyaltyCustomerID
                sSQL += ", [Barcode] = " & typConnection.dbcConnector.Str2SQL(.Barcode)
                sSQL += ", [StatusID] = " & .StatusID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' The entity's ID is appended last, so the statement only touches the row whose ID
                ' equals that value.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
            'critical error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function
#End Region

#Region "Delete LoyaltyCustomerCard"
    ''' <summary>
    ''' Builds a DELETE by ID alone, with no barcode check. It only returns the text, and the caller
    ''' must execute it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_LoyaltyCustomerCard(typLoyaltyCustomerCard As LANTAVIA.Entities.cls_LoyaltyCustomerCard,
                                     typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [LoyaltyCustomerCard] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typLoyaltyCustomerCard.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
            'critical error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function
#End Region

#Region " Get LoyaltyCustomerCard "
    ''' <summary>
    ''' Get LoyaltyCustomerCard SQL Statement
    ''' </summary>
    ''' <param name="typConnection">Connection Object;</param>
    ''' <returns>SQL Statement: String</returns>
    Public Shared Function GetSQL_LoyaltyCustomerCard(typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional sCondition As String = "") As String
        ' The returned text is the SELECT with sCondition appended word for word after the FROM
        ' clause.
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [LoyaltyCustomerID] "
            sSQL += ", [Barcode] "
            sSQL += ", [StatusID] "
            sSQL += " FROM [LoyaltyCustomerCard] "
            ' The condition is not checked or prefixed, so it must bring its own leading space and
            ' keyword. For example, " WHERE [ID] = 5" gives "... FROM [LoyaltyCustomerCard]  WHERE
            ' [ID] = 5".
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
            'critical error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Get LoyaltyCustomerCard
    ''' </summary>
    ''' <param name="lLoyaltyCustomerCardID">
    ''' ID
    ''' </param>
    ''' <param name="typConnection"></param>
    ''' <returns>LoyaltyCustomerCard Object;</returns>
    Public Shared Function GetLoyaltyCustomerCard(lLoyaltyCustomerCardID As Long,
                                   typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_LoyaltyCustomerCard

        ' This overload passes " WHERE [ID] = n" to the string overload and returns its result.
        ' That result is a blank entity when nothing matches and Nothing when the string overload
        ' caught an exception. The New entity here survives only if the call itself throws.
        Dim typLoyaltyCustomerCard As New LANTAVIA.Entities.cls_LoyaltyCustomerCard
        Try
            typLoyaltyCustomerCard = clsLoyaltyCustomerCard.GetLoyaltyCustomerCard(" WHERE [ID] = " & lLoyaltyCustomerCardID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return typLoyaltyCustomerCard
    End Function

    ''' <summary>
    ''' Get LoyaltyCustomerCard
    ''' </summary>
    ''' <param name="sSearchClause">Search criteria</param>
    ''' <param name="typConnection">Connection Object;</param>
    ''' <returns>LoyaltyCustomerCard Object;</returns>
    ''' <remarks>
    ''' Available: (same for Get)
    ''' </remarks>
    Public Shared Function GetLoyaltyCustomerCard(sSearchClause As String,
                                   typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_LoyaltyCustomerCard
        ' This stays Nothing and is returned only when an exception was caught, because both
        ' normal paths return from inside the Try.
        Dim typLoyaltyCustomerCard As LANTAVIA.Entities.cls_LoyaltyCustomerCard = Nothing
        Dim typLoyaltyCustomerCardList As New List(Of LANTAVIA.Entities.cls_LoyaltyCustomerCard)
        Try
            Dim sSQL As String = ""

            sSQL = clsLoyaltyCustomerCard.GetSQL_LoyaltyCustomerCard(typConnection, sSearchClause)
            '   Execute
            typLoyaltyCustomerCardList = Populate_LoyaltyCustomerCardList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            ' When several rows match, only the first in dataset order is returned. When none
            ' match, a new default entity is returned instead of Nothing, so callers detect "not
            ' found" by its default field values.
            If typLoyaltyCustomerCardList.Count > 0 Then
                Return typLoyaltyCustomerCardList(0)
            Else
                Return New LANTAVIA.Entities.cls_LoyaltyCustomerCard
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return typLoyaltyCustomerCard
    End Function

    ''' <summary>
    ''' Get LoyaltyCustomerCard List
    ''' </summary>
    ''' <param name="sSearchClause">Search criteria</param>
    ''' <param name="typConnection">Connection Object;</param>
    ''' <returns>list of LoyaltyCustomerCard;</returns>
    Public Shared Function GetLoyaltyCustomerCardList(sSearchClause As String,
                                       typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_LoyaltyCustomerCard)
        ' The list is empty when nothing matches, when the dataset reports an error, or when an
        ' exception occurs here.
        Dim typLoyaltyCustomerCardList As New List(Of LANTAVIA.Entities.cls_LoyaltyCustomerCard)
        Try
            Dim sSQL As String = ""

            sSQL = clsLoyaltyCustomerCard.GetSQL_LoyaltyCustomerCard(typConnection, sSearchClause)
            '   Execute
            typLoyaltyCustomerCardList = Populate_LoyaltyCustomerCardList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return typLoyaltyCustomerCardList
    End Function

#End Region

#Region "Rule Exist"
    ''' <summary>
    ''' Checks if LoyaltyCustomerCard exists
    ''' </summary>
    ''' <param name="sCode">LoyaltyCustomerCard barcode</param>
    ''' <param name="lExceptID">optional except ID</param>
    ''' <param name="typConnection"></param>
    ''' <returns>[True/False]</returns>
    Public Shared Function IsExist_LoyaltyCustomerCard(sCode As String, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional lExceptID As Long = 0) _
                                        As Boolean

        Dim bolResult As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim objResult As DataSet
            ' The barcode goes through Str2SQL, and rows whose ID equals lExceptID are left out.
            ' The default 0 leaves out only ID 0. When editing card 12, pass 12 so that its own
            ' row does not count as a duplicate.
            sSQL = clsLoyaltyCustomerCard.GetSQL_LoyaltyCustomerCard(typConnection, " WHERE [Barcode] = " + typConnection.dbcConnector.Str2SQL(sCode) + " AND [ID] <> " & lExceptID)
            objResult = typConnection.dbcConnector.GetDataSet(sSQL)
            ' The mapping is inverted: a non-empty dataset (False) means the barcode is already
            ' used, so True is returned. An empty dataset gives False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(objResult)
                Case LANTAVIA.Enums.TrueFalseErrorType.Err
                    'error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
                    ' A connector error is reported and then treated as "not found", so callers
                    ' cannot tell it apart from a free barcode.
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    Return True
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        ' This line is reached only after an exception is caught, and it then returns False.
        Return bolResult
    End Function

#End Region

End Class
