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
    Private ReadOnly _eIsolationLevel As IsolationLevel
    Private _trnInner As SqliteTransaction

    Friend Sub New(ByVal conConnection As StandInConnection, ByVal trnInner As SqliteTransaction, ByVal eIsolationLevel As IsolationLevel)
        _conConnection = conConnection
        _trnInner = trnInner
        _eIsolationLevel = eIsolationLevel
    End Sub

    Friend ReadOnly Property InnerTransaction As SqliteTransaction
        Get
            Return _trnInner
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
        If _trnInner Is Nothing Then Throw New StandInException("The transaction has already been committed or rolled back.")
        _trnInner.Commit()
        Finish()
    End Sub

    Public Overrides Sub Rollback()
        If _trnInner Is Nothing Then Throw New StandInException("The transaction has already been committed or rolled back.")
        _trnInner.Rollback()
        Finish()
    End Sub

    Private Sub Finish()
        _trnInner.Dispose()
        _trnInner = Nothing
        If _conConnection.CurrentTransaction Is Me Then _conConnection.CurrentTransaction = Nothing
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _trnInner IsNot Nothing Then Rollback()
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
