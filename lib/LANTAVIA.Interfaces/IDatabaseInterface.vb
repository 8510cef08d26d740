' Declares a database connection that does not depend on one provider: through the
' System.Data.Common import, the connection getters return DbConnection rather than a provider
' type. Failures come back as Boolean or enum results, with the exception kept for
' GetErrorException and reset by ClearErrorException. Transactions run as separate begin, execute,
' commit and rollback calls, and IsInTransaction reports the state in between.
Imports System.Data.Common

''' <summary>
''' A database connection as the data layer uses it: queries, statements, transactions, quoting
''' of values into SQL and row filters, and the last error kept for the caller to read.
''' Implemented by DBConnector.SQLServer and DBConnector.MSAccess.
''' </summary>
Public Interface IDatabaseInterface
    Inherits IDisposable

    ''' <summary>
    ''' Every argument is optional and defaults to an empty string, including the port, which is
    ''' passed as text.
    ''' </summary>
    Function OpenConnection(Optional ByVal sServer As String = "", Optional ByVal sPort As String = "", Optional ByVal sDatabase As String = "",
                            Optional ByVal sUsername As String = "", Optional ByVal sPassword As String = "", Optional ByVal sOptions As String = "") As Boolean
    Sub CloseDatabase()
    ReadOnly Property ConnectionStatus As LANTAVIA.Enums.EConnectStatusType
    ReadOnly Property DatabaseName As String
    Function GetDatabaseType() As String
    Function SQLServerVersion() As LANTAVIA.Enums.ESQLVersion
    Function GetNewConnection() As DbConnection
    Function GetSqlConnection() As DbConnection
    Function Clone() As IDatabaseInterface
    Property BypassSafetyChecks As Boolean

    ''' <summary>
    ''' Parameters go in an optional Hashtable that defaults to Nothing, here and in the other query
    ''' and statement methods.
    ''' </summary>
    Function GetDataSet(ByVal sSQL As String, Optional ByVal sTableName As String = "Table", Optional ByVal htParameters As Hashtable = Nothing) As DataSet
    Function GetDataTable(ByVal sSQL As String, Optional ByVal htParameters As Hashtable = Nothing) As DataTable
    Function GetDataView(ByVal sSQL As String, Optional ByVal htParameters As Hashtable = Nothing) As DataView
    Function ExecSQL(ByVal sSQL As String, Optional ByVal htParameters As Hashtable = Nothing) As Boolean
    Function DatasetIsEmpty(ByVal dtsDataset As DataSet) As LANTAVIA.Enums.TrueFalseErrorType

    Function BeginTransaction() As Boolean
    ''' <summary>
    ''' Both type hints are nullable and default to Nothing, so a caller can give either one, both
    ''' or neither.
    ''' </summary>
    Function ExecTransaction(ByVal sSQL As String, Optional ByVal htParameters As Hashtable = Nothing, Optional ByVal eDbType As DbType? = Nothing, Optional ByVal eSqlDbType As SqlDbType? = Nothing) As Boolean
    Function CommitTransaction() As Boolean
    Function RollbackTransaction() As Boolean
    ReadOnly Property IsInTransaction As Boolean
    Function Identity() As Long
    Function ScopeIdentity() As Long

    Function GetErrorException() As Exception
    Sub ClearErrorException()

    ''' <summary>
    ''' Quoting comes in two forms: the SQL pair is for statement text and the RowFilter pair is for
    ''' DataView filter expressions.
    ''' </summary>
    Function Str2SQL(ByVal sValue As String) As String
    Function Date2SQL(ByVal dtValue As Date) As String
    Function Str2RowFilter(ByVal sValue As String) As String
    Function Date2RowFilter(ByVal dtValue As Date) As String
    Function GenerateSearchLikeSQL(ByVal sFieldName As String, ByVal sSearchKey As String) As String
    Function GetSQL_MLField(ByVal sFieldName As String, ByVal sDefaultTable As String, ByVal sMLTable As String, Optional ByVal sFieldAlias As String = "") As String
End Interface
