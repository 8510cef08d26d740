' Stand-in for SQL Server and the MS Access engine on SQLite (Mono.Data.Sqlite): not a database server.
' Programs register it in their .config under the invariant name "LANTAVIA.SqlStandIn":
'   <system.data><DbProviderFactories>
'     <add name="SQL Server stand-in" invariant="LANTAVIA.SqlStandIn" description="SQL Server / Access stand-in on SQLite"
'          type="SqlServerStandIn.StandInFactory, SqlServerStandIn" />
'   </DbProviderFactories></system.data>
' and set appSettings "DBProvider" and "DBProviderAccess" to LANTAVIA.SqlStandIn.

Public NotInheritable Class StandInFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New StandInFactory()

    Private Sub New()
    End Sub

    Public Overrides Function CreateConnection() As DbConnection
        Return New StandInConnection()
    End Function

    Public Overrides Function CreateDataAdapter() As DbDataAdapter
        Return New StandInDataAdapter()
    End Function

End Class

''' <summary>Fills DataSets through StandInCommand (the base adapter does the work).</summary>
Public Class StandInDataAdapter
    Inherits DbDataAdapter

End Class

Public Class StandInTransaction
    Inherits DbTransaction

    Private ReadOnly _conConnection As StandInConnection
    Private ReadOnly _conInner As SqliteConnection
    Private ReadOnly _eIsolationLevel As IsolationLevel
    Private _trnInner As SqliteTransaction
    Private _bOpen As Boolean = True
    ''' <summary>The savepoint that stands for this transaction inside another connection's (none for a transaction of its own).</summary>
    Private ReadOnly _sSavepoint As String = ""

    ''' <summary>A transaction of its own (trnInner), or, when trnInner is Nothing, a savepoint on conInner, another connection's.</summary>
    Friend Sub New(ByVal conConnection As StandInConnection, ByVal conInner As SqliteConnection, ByVal trnInner As SqliteTransaction, ByVal eIsolationLevel As IsolationLevel)
        _conConnection = conConnection
        _conInner = conInner
        _trnInner = trnInner
        _eIsolationLevel = eIsolationLevel
        If trnInner Is Nothing Then
            _sSavepoint = "StandIn_" & Guid.NewGuid().ToString("N")
            RunSavepoint("SAVEPOINT " & _sSavepoint)
        End If
    End Sub

    Private Sub RunSavepoint(ByVal sSQL As String)
        Using cmdSavepoint As New SqliteCommand(sSQL, _conInner)
            cmdSavepoint.ExecuteNonQuery()
        End Using
    End Sub

    Friend ReadOnly Property InnerTransaction As SqliteTransaction
        Get
            Return _trnInner
        End Get
    End Property

    Friend ReadOnly Property InnerConnection As SqliteConnection
        Get
            Return _conInner
        End Get
    End Property

    Protected Overrides ReadOnly Property DbConnection As DbConnection
        Get
            Return _conConnection
        End Get
    End Property

    Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
        Get
            Return _eIsolationLevel
        End Get
    End Property

    Public Overrides Sub Commit()
        If Not _bOpen Then Throw New StandInException("The transaction has already been committed or rolled back.")
        If _trnInner IsNot Nothing Then _trnInner.Commit() Else RunSavepoint("RELEASE " & _sSavepoint)
        Finish()
    End Sub

    Public Overrides Sub Rollback()
        If Not _bOpen Then Throw New StandInException("The transaction has already been committed or rolled back.")
        If _trnInner IsNot Nothing Then _trnInner.Rollback() Else RunSavepoint("ROLLBACK TO " & _sSavepoint & "; RELEASE " & _sSavepoint)
        Finish()
    End Sub

    Private Sub Finish()
        _bOpen = False
        If _trnInner IsNot Nothing Then _trnInner.Dispose()
        _trnInner = Nothing
        If _conConnection.CurrentTransaction Is Me Then _conConnection.CurrentTransaction = Nothing
        If _sSavepoint = "" Then _conConnection.EndTransaction()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _bOpen Then Rollback()
        MyBase.Dispose(disposing)
    End Sub

End Class

''' <summary>What the stand-in raises for a statement it cannot run, besides SQLite's own SqliteException.</summary>
Public Class StandInException
    Inherits DbException

    Public Sub New(ByVal sMessage As String)
        MyBase.New(sMessage)
    End Sub

    Public Sub New(ByVal sMessage As String, ByVal exInner As Exception)
        MyBase.New(sMessage, exInner)
    End Sub

End Class
