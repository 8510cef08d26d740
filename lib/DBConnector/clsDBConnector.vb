Imports System.Configuration
Imports System.Data.Common
Imports System.Globalization
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' One ADO.NET connection, shared by SQLServer and MSAccess. The provider is found through
''' DbProviderFactories by the invariant name in the program's appSettings (see
''' ProviderSettingKey). Errors are caught and kept: a failing call returns False, Nothing or 0,
''' and GetErrorException returns the error of the last call; in a transaction, of the last
''' failing call since BeginTransaction, until the next call after its commit or rollback.
''' </summary>
Public MustInherit Class clsDBConnector
    Implements IDatabaseInterface

    ''' <summary>
    ''' The values DatasetIsEmpty returns, under the names some callers compare them with:
    ''' Valid = has rows, NotValid = empty, Invalid = the query failed.
    ''' </summary>
    Public Enum eCheckValues
        Valid = TrueFalseErrorType._False
        NotValid = TrueFalseErrorType._True
        Invalid = TrueFalseErrorType._Error
    End Enum

    Private _dbfFactory As DbProviderFactory
    Private _conConnection As DbConnection
    Private _trnTransaction As DbTransaction
    Private _exError As Exception
    Private _bBypassSafetyChecks As Boolean
    ' One command at a time on the shared connection.
    Private _objLock As New Object

#Region " Provider "
    ''' <summary>The appSettings key that names the ADO.NET provider's invariant name.</summary>
    Protected MustOverride ReadOnly Property ProviderSettingKey As String

    ''' <summary>The invariant name used when the setting is absent.</summary>
    Protected MustOverride ReadOnly Property DefaultProvider As String

    ''' <summary>The connection string for the values last given to OpenConnection.</summary>
    Protected MustOverride Function GetConnectionString() As String

    Public MustOverride Function OpenConnection(Optional ByVal sServer As String = "", Optional ByVal sPort As String = "", Optional ByVal sDatabase As String = "",
                                                Optional ByVal sUsername As String = "", Optional ByVal sPassword As String = "", Optional ByVal sOptions As String = "") As Boolean Implements IDatabaseInterface.OpenConnection

    Public MustOverride Function GetDatabaseType() As String Implements IDatabaseInterface.GetDatabaseType

    Public MustOverride Function SQLServerVersion() As ESQLVersion Implements IDatabaseInterface.SQLServerVersion

    Public MustOverride ReadOnly Property DatabaseName As String Implements IDatabaseInterface.DatabaseName

    Protected ReadOnly Property Factory As DbProviderFactory
        Get
            If _dbfFactory Is Nothing Then
                Dim sProvider As String = ConfigurationManager.AppSettings(ProviderSettingKey)
                If String.IsNullOrEmpty(sProvider) Then sProvider = DefaultProvider
                _dbfFactory = DbProviderFactories.GetFactory(sProvider)
            End If
            Return _dbfFactory
        End Get
    End Property

    ''' <summary>
    ''' Closes any open connection and opens a new one on GetConnectionString.
    ''' </summary>
    Protected Function Connect() As Boolean
        Try
            CloseDatabase()
            _conConnection = Factory.CreateConnection()
            _conConnection.ConnectionString = GetConnectionString()
            _conConnection.Open()
            Return True
        Catch ex As Exception
            _exError = ex
            If _conConnection IsNot Nothing Then _conConnection.Dispose()
            _conConnection = Nothing
            Return False
        End Try
    End Function
#End Region

#Region " Connection "
    Public Sub CloseDatabase() Implements IDatabaseInterface.CloseDatabase
        Try
            If _trnTransaction IsNot Nothing Then
                _trnTransaction.Dispose()
                _trnTransaction = Nothing
            End If
            If _conConnection IsNot Nothing Then
                _conConnection.Close()
                _conConnection.Dispose()
                _conConnection = Nothing
            End If
        Catch ex As Exception
            _exError = ex
            _conConnection = Nothing
        End Try
    End Sub

    Public ReadOnly Property ConnectionStatus As EConnectStatusType Implements IDatabaseInterface.ConnectionStatus
        Get
            If _conConnection IsNot Nothing AndAlso _conConnection.State = ConnectionState.Open Then
                Return EConnectStatusType.Connected
            End If
            Return EConnectStatusType.Disconnected
        End Get
    End Property

    ''' <summary>A new, unopened connection on the same database.</summary>
    Public Function GetNewConnection() As DbConnection Implements IDatabaseInterface.GetNewConnection
        Try
            Dim conNew As DbConnection = Factory.CreateConnection()
            conNew.ConnectionString = GetConnectionString()
            Return conNew
        Catch ex As Exception
            _exError = ex
            Return Nothing
        End Try
    End Function

    ''' <summary>The open connection this object runs its commands on.</summary>
    Public Function GetSqlConnection() As DbConnection Implements IDatabaseInterface.GetSqlConnection
        Return _conConnection
    End Function

    ''' <summary>
    ''' A copy with the same connection values and its own (not yet opened) connection and
    ''' transaction; call OpenConnection() on it.
    ''' </summary>
    Public Function Clone() As IDatabaseInterface Implements IDatabaseInterface.Clone
        Dim dbcClone As clsDBConnector = DirectCast(MemberwiseClone(), clsDBConnector)
        dbcClone._conConnection = Nothing
        dbcClone._trnTransaction = Nothing
        dbcClone._exError = Nothing
        dbcClone._objLock = New Object
        Return dbcClone
    End Function

    Public Property BypassSafetyChecks As Boolean Implements IDatabaseInterface.BypassSafetyChecks
        Get
            Return _bBypassSafetyChecks
        End Get
        Set(ByVal value As Boolean)
            _bBypassSafetyChecks = value
        End Set
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseDatabase()
    End Sub
#End Region

#Region " Queries "
    ''' <summary>
    ''' A command for sSQL in the open transaction, if any, with the entries of htParameters as its
    ''' parameters, typed eDbType / eSqlDbType (SQL Server) when given.
    ''' </summary>
    Private Function CreateCommand(ByVal sSQL As String, ByVal htParameters As Hashtable, Optional ByVal eDbType As DbType? = Nothing, Optional ByVal eSqlDbType As SqlDbType? = Nothing) As DbCommand
        ' An error is reported once, for the call that made it: outside a transaction each call
        ' starts without one.
        If _trnTransaction Is Nothing Then _exError = Nothing
        If _conConnection Is Nothing OrElse _conConnection.State <> ConnectionState.Open Then
            Throw New InvalidOperationException("The database connection is not open.")
        End If

        Dim cmdCommand As DbCommand = _conConnection.CreateCommand()
        cmdCommand.CommandText = sSQL
        cmdCommand.Transaction = _trnTransaction
        If htParameters IsNot Nothing Then
            For Each dicEntry As DictionaryEntry In htParameters
                Dim prmParameter As DbParameter = cmdCommand.CreateParameter()
                prmParameter.ParameterName = CStr(dicEntry.Key)
                If Not prmParameter.ParameterName.StartsWith("@") Then prmParameter.ParameterName = "@" & prmParameter.ParameterName
                prmParameter.Value = If(dicEntry.Value, DBNull.Value)
                If eDbType.HasValue Then prmParameter.DbType = eDbType.Value
                If eSqlDbType.HasValue AndAlso TypeOf prmParameter Is SqlClient.SqlParameter Then DirectCast(prmParameter, SqlClient.SqlParameter).SqlDbType = eSqlDbType.Value
                cmdCommand.Parameters.Add(prmParameter)
            Next
        End If
        Return cmdCommand
    End Function

    ''' <summary>Nothing when the query fails (the error is kept). htParameters as for ExecSQL.</summary>
    Public Function GetDataSet(ByVal sSQL As String, Optional ByVal sTableName As String = "Table", Optional ByVal htParameters As Hashtable = Nothing) As DataSet Implements IDatabaseInterface.GetDataSet
        SyncLock _objLock
            Try
                Using cmdCommand As DbCommand = CreateCommand(sSQL, htParameters)
                    Using dadAdapter As DbDataAdapter = Factory.CreateDataAdapter()
                        Dim dtsReturn As New DataSet
                        dadAdapter.SelectCommand = cmdCommand
                        dadAdapter.Fill(dtsReturn, sTableName)
                        Return dtsReturn
                    End Using
                End Using
            Catch ex As Exception
                _exError = ex
                Return Nothing
            End Try
        End SyncLock
    End Function

    Public Function GetDataTable(ByVal sSQL As String, Optional ByVal htParameters As Hashtable = Nothing) As DataTable Implements IDatabaseInterface.GetDataTable
        Dim dtsData As DataSet = GetDataSet(sSQL, "Table", htParameters)
        If dtsData Is Nothing OrElse dtsData.Tables.Count = 0 Then Return Nothing
        ' Taken out of its DataSet: callers add it to their own (clsPrinting's report dataset).
        Dim dtbData As DataTable = dtsData.Tables(0)
        dtsData.Tables.Remove(dtbData)
        Return dtbData
    End Function

    Public Function GetDataView(ByVal sSQL As String, Optional ByVal htParameters As Hashtable = Nothing) As DataView Implements IDatabaseInterface.GetDataView
        ' The view's table stays in its DataSet: callers read dtv.Table.DataSet.
        Dim dtsData As DataSet = GetDataSet(sSQL, "Table", htParameters)
        If dtsData Is Nothing OrElse dtsData.Tables.Count = 0 Then Return Nothing
        Return dtsData.Tables(0).DefaultView
    End Function

    ''' <summary>
    ''' _True when the dataset holds no rows, _False when its first table has rows, _Error when
    ''' there is no dataset (the query failed).
    ''' </summary>
    Public Function DatasetIsEmpty(ByVal dtsDataset As DataSet) As TrueFalseErrorType Implements IDatabaseInterface.DatasetIsEmpty
        If dtsDataset Is Nothing Then Return TrueFalseErrorType._Error
        If dtsDataset.Tables.Count = 0 OrElse dtsDataset.Tables(0).Rows.Count = 0 Then Return TrueFalseErrorType._True
        Return TrueFalseErrorType._False
    End Function

    Private Function Execute(ByVal sSQL As String, ByVal htParameters As Hashtable, Optional ByVal eDbType As DbType? = Nothing, Optional ByVal eSqlDbType As SqlDbType? = Nothing) As Boolean
        SyncLock _objLock
            Try
                ' An empty statement (a caller's own check refused to build it) is no success.
                If String.IsNullOrWhiteSpace(sSQL) Then Throw New ArgumentException("The statement is empty.")
                Using cmdCommand As DbCommand = CreateCommand(sSQL, htParameters, eDbType, eSqlDbType)
                    cmdCommand.ExecuteNonQuery()
                End Using
                Return True
            Catch ex As Exception
                _exError = ex
                Return False
            End Try
        End SyncLock
    End Function

    Public Function ExecSQL(ByVal sSQL As String, Optional ByVal htParameters As Hashtable = Nothing) As Boolean Implements IDatabaseInterface.ExecSQL
        Return Execute(sSQL, htParameters)
    End Function

    Protected Function ExecScalar(ByVal sSQL As String) As Object
        SyncLock _objLock
            Try
                Using cmdCommand As DbCommand = CreateCommand(sSQL, Nothing)
                    Return cmdCommand.ExecuteScalar()
                End Using
            Catch ex As Exception
                _exError = ex
                Return Nothing
            End Try
        End SyncLock
    End Function
#End Region

#Region " Transactions "
    Public Function BeginTransaction() As Boolean Implements IDatabaseInterface.BeginTransaction
        SyncLock _objLock
            Try
                _exError = Nothing
                If _conConnection Is Nothing Then Throw New InvalidOperationException("The database connection is not open.")
                _trnTransaction = _conConnection.BeginTransaction()
                Return True
            Catch ex As Exception
                _exError = ex
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs sSQL inside the transaction opened by BeginTransaction; the parameters of htParameters
    ''' are typed eDbType / eSqlDbType when given.
    ''' </summary>
    Public Function ExecTransaction(ByVal sSQL As String, Optional ByVal htParameters As Hashtable = Nothing, Optional ByVal eDbType As DbType? = Nothing, Optional ByVal eSqlDbType As SqlDbType? = Nothing) As Boolean Implements IDatabaseInterface.ExecTransaction
        Return Execute(sSQL, htParameters, eDbType, eSqlDbType)
    End Function

    Public Function CommitTransaction() As Boolean Implements IDatabaseInterface.CommitTransaction
        SyncLock _objLock
            Try
                If _trnTransaction Is Nothing Then Throw New InvalidOperationException("No transaction is open.")
                _trnTransaction.Commit()
                _trnTransaction.Dispose()
                _trnTransaction = Nothing
                Return True
            Catch ex As Exception
                ' The transaction stays open for the caller's RollbackTransaction.
                _exError = ex
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' An error here is kept only when none is kept already, so the caller still reports the
    ''' statement that made it roll back.
    ''' </summary>
    Public Function RollbackTransaction() As Boolean Implements IDatabaseInterface.RollbackTransaction
        SyncLock _objLock
            If _trnTransaction Is Nothing Then Return False
            Try
                _trnTransaction.Rollback()
                Return True
            Catch ex As Exception
                If _exError Is Nothing Then _exError = ex
                Return False
            Finally
                _trnTransaction.Dispose()
                _trnTransaction = Nothing
            End Try
        End SyncLock
    End Function

    Public ReadOnly Property IsInTransaction As Boolean Implements IDatabaseInterface.IsInTransaction
        Get
            Return _trnTransaction IsNot Nothing
        End Get
    End Property

    ''' <summary>The identity value of the last insert on this connection; 0 when none or on error.</summary>
    Public Function Identity() As Long Implements IDatabaseInterface.Identity
        Dim objValue As Object = ExecScalar("SELECT @@IDENTITY")
        If objValue Is Nothing OrElse IsDBNull(objValue) Then Return 0
        Return CLng(objValue)
    End Function

    ''' <summary>
    ''' Each command is its own batch, so SCOPE_IDENTITY() would no longer see the insert; the
    ''' connection's last identity is the same value here.
    ''' </summary>
    Public Function ScopeIdentity() As Long Implements IDatabaseInterface.ScopeIdentity
        Return Identity()
    End Function
#End Region

#Region " Errors "
    Public Function GetErrorException() As Exception Implements IDatabaseInterface.GetErrorException
        Return _exError
    End Function

    Public Sub ClearErrorException() Implements IDatabaseInterface.ClearErrorException
        _exError = Nothing
    End Sub
#End Region

#Region " SQL text "
    ''' <summary>The value as a quoted SQL string literal; Nothing gives ''.</summary>
    Public Function Str2SQL(ByVal sValue As String) As String Implements IDatabaseInterface.Str2SQL
        Return "'" & If(sValue, "").Replace("'", "''") & "'"
    End Function

    Public MustOverride Function Date2SQL(ByVal dtValue As Date) As String Implements IDatabaseInterface.Date2SQL

    ''' <summary>The value as a quoted string for a DataView.RowFilter.</summary>
    Public Function Str2RowFilter(ByVal sValue As String) As String Implements IDatabaseInterface.Str2RowFilter
        Return "'" & If(sValue, "").Replace("'", "''") & "'"
    End Function

    ''' <summary>The value as a date literal for a DataView.RowFilter.</summary>
    Public Function Date2RowFilter(ByVal dtValue As Date) As String Implements IDatabaseInterface.Date2RowFilter
        Return "#" & dtValue.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "#"
    End Function

    ''' <summary>
    ''' A condition that holds when sFieldName contains every word of sSearchKey, for example
    ''' ( U.[Name] LIKE '%john%' AND U.[Name] LIKE '%smith%' ).
    ''' </summary>
    Public Function GenerateSearchLikeSQL(ByVal sFieldName As String, ByVal sSearchKey As String) As String Implements IDatabaseInterface.GenerateSearchLikeSQL
        Dim lstConditions As New List(Of String)
        For Each sWord As String In If(sSearchKey, "").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            lstConditions.Add(sFieldName & " LIKE " & Str2SQL("%" & sWord & "%"))
        Next
        If lstConditions.Count = 0 Then lstConditions.Add(sFieldName & " LIKE " & Str2SQL("%"))
        Return "( " & String.Join(" AND ", lstConditions) & " )"
    End Function

    ''' <summary>
    ''' The translated column when the query's join on sMLTable found a row, else the default
    ''' table's column.
    ''' </summary>
    Public Function GetSQL_MLField(ByVal sFieldName As String, ByVal sDefaultTable As String, ByVal sMLTable As String, Optional ByVal sFieldAlias As String = "") As String Implements IDatabaseInterface.GetSQL_MLField
        Dim sIf As String = "CASE WHEN ", sThen As String = " THEN ", sElse As String = " ELSE ", sEnd As String = " END"
        If GetDatabaseType() = "Access" Then
            sIf = "IIF(" : sThen = ", " : sElse = ", " : sEnd = ")"
        End If

        Dim sReturn As String = sIf & "[" & sMLTable & "].ID IS NULL" & sThen & "[" & sDefaultTable & "].[" & sFieldName & "]" &
                                sElse & "[" & sMLTable & "].[" & sFieldName & "]" & sEnd
        If sFieldAlias.Length > 0 Then sReturn &= " AS [" & sFieldAlias & "] "
        Return sReturn
    End Function
#End Region

End Class
