' Stand-in for SQL Server and the MS Access engine on SQLite (Mono.Data.Sqlite): not a database server.
' A connection takes an ordinary SQL Server connection string (Initial Catalog X is the SQLite file
' X.sqlite in appSettings "SqlStandInDataFolder", default the current directory) or an Access/OleDb
' one (Provider=..;Data Source=file: that file itself, as SQLite). A file that does not exist yet is
' built from the T-SQL script <catalog or file name>.sql (else LANTAVIA.sql for a catalog) in
' appSettings "SqlStandInSchemaFolder", default the db folder beside the running program.
' SQLite lets one connection write at a time. SQL Server lets a second connection read and write
' rows that another connection's open transaction has not touched, and a program that waits for
' its own transaction on the same thread would hang there anyway: so while a connection holds a
' transaction, another connection of the same thread on the same file runs its commands on that
' connection's SQLite connection (its own transaction as a savepoint within), instead of waiting.
Imports System.Configuration
Imports System.IO

Public Class StandInConnection
    Inherits DbConnection

    Private _sConnectionString As String = ""
    Private _sDataSource As String = ""
    Private _sDatabase As String = ""
    Private _bAccessFile As Boolean = False
    Private _conInner As SqliteConnection
    Private _eState As ConnectionState = ConnectionState.Closed
    Private _sOpenFile As String = ""
    Private _iTransactionThread As Integer

    ''' <summary>The open connections that hold a transaction of their own.</summary>
    Private Shared ReadOnly _lstTransactionHolders As New List(Of StandInConnection)

    Shared Sub New()
        StandInFunctions.Register()
    End Sub

    ''' <summary>
    ''' The SQLite connection commands run on: this connection's own, or, while another connection
    ''' of this thread holds a transaction on the same file, that one's.
    ''' </summary>
    Friend ReadOnly Property InnerConnection As SqliteConnection
        Get
            If CurrentTransaction IsNot Nothing Then Return CurrentTransaction.InnerConnection
            SyncLock _lstTransactionHolders
                For Each conHolder As StandInConnection In _lstTransactionHolders
                    If conHolder IsNot Me AndAlso conHolder._iTransactionThread = Threading.Thread.CurrentThread.ManagedThreadId AndAlso
                       String.Equals(conHolder._sOpenFile, _sOpenFile, StringComparison.Ordinal) Then Return conHolder._conInner
                Next
            End SyncLock
            Return _conInner
        End Get
    End Property

    Friend Property CurrentTransaction As StandInTransaction

    ''' <summary>The functions and procedures the database's schema script created (table StandIn_Routine), by name.</summary>
    Friend ReadOnly Property Functions As New Dictionary(Of String, SqlRewrites.Routine)(StringComparer.OrdinalIgnoreCase)

    Public Overrides Property ConnectionString As String
        Get
            Return _sConnectionString
        End Get
        Set(value As String)
            _sConnectionString = If(value, "")
            Dim csbParts As New DbConnectionStringBuilder()
            csbParts.ConnectionString = _sConnectionString
            _sDataSource = FirstPart(csbParts, "Data Source", "Server", "Address", "Addr", "Network Address", "DBQ")
            _sDatabase = FirstPart(csbParts, "Initial Catalog", "Database")
            _bAccessFile = csbParts.ContainsKey("Provider") OrElse csbParts.ContainsKey("DBQ") OrElse
                           (_sDatabase = "" AndAlso Path.HasExtension(_sDataSource) AndAlso Not _sDataSource.Contains(","))
            If _bAccessFile Then _sDatabase = Path.GetFileNameWithoutExtension(LocalPath(_sDataSource))
            If _sDatabase = "" Then _sDatabase = "master"
        End Set
    End Property

    Private Shared Function FirstPart(ByVal csbParts As DbConnectionStringBuilder, ByVal ParamArray sKeys() As String) As String
        For Each sKey As String In sKeys
            Dim oValue As Object = Nothing
            If csbParts.TryGetValue(sKey, oValue) AndAlso Convert.ToString(oValue) <> "" Then Return Convert.ToString(oValue).Trim()
        Next
        Return ""
    End Function

    Private Shared Function LocalPath(ByVal sPath As String) As String
        If Path.DirectorySeparatorChar <> "\"c Then sPath = sPath.Replace("\"c, Path.DirectorySeparatorChar)
        Return sPath
    End Function

    Public Overrides ReadOnly Property Database As String
        Get
            Return _sDatabase
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return _sDataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return "SQLite stand-in " & If(_conInner IsNot Nothing AndAlso _eState = ConnectionState.Open, _conInner.ServerVersion, "")
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return _eState
        End Get
    End Property

    ''' <summary>The SQLite file this connection string names.</summary>
    Public ReadOnly Property FilePath As String
        Get
            If _bAccessFile Then Return Path.GetFullPath(LocalPath(_sDataSource))
            Dim sFolder As String = ConfigurationManager.AppSettings("SqlStandInDataFolder")
            If String.IsNullOrEmpty(sFolder) Then sFolder = Directory.GetCurrentDirectory()
            Return Path.GetFullPath(Path.Combine(LocalPath(sFolder), _sDatabase & ".sqlite"))
        End Get
    End Property

    Public Overrides Sub Open()
        If _eState = ConnectionState.Open Then Return
        Try
            Dim sFile As String = FilePath
            If Not File.Exists(sFile) Then CreateDatabaseFile(sFile)
            ' Write-ahead log: readers on other connections are not blocked by a writer (as SQL Server's row locks mostly allow).
            _conInner = New SqliteConnection("Data Source=" & sFile & ";Version=3;Journal Mode=WAL;")
            _conInner.Open()
            _sOpenFile = sFile
            _eState = ConnectionState.Open
            LoadFunctions()
        Catch ex As DbException
            Throw
        Catch ex As Exception
            Throw New StandInException("Cannot open the stand-in database: " & ex.Message, ex)
        End Try
    End Sub

    Private Sub LoadFunctions()
        Functions.Clear()
        Using cmdRead As New SqliteCommand("SELECT COUNT(*) FROM sqlite_master WHERE [name] = 'StandIn_Routine'", _conInner)
            If Convert.ToInt64(cmdRead.ExecuteScalar()) = 0 Then Exit Sub
            cmdRead.CommandText = "SELECT [Name], [Definition] FROM [StandIn_Routine]"
            Using rdrRoutines As SqliteDataReader = cmdRead.ExecuteReader()
                Do While rdrRoutines.Read()
                    Dim sName As String = ""
                    Dim rtnRead As SqlRewrites.Routine = SqlRewrites.ParseCreateRoutine(SqlRewrites.Mask(rdrRoutines.GetString(1)), sName)
                    If rtnRead IsNot Nothing Then Functions(rdrRoutines.GetString(0)) = rtnRead
                Loop
            End Using
        End Using
    End Sub

    Public Overrides Sub Close()
        If CurrentTransaction IsNot Nothing Then CurrentTransaction.Rollback()
        EndTransaction()
        If _conInner IsNot Nothing Then _conInner.Dispose()
        _conInner = Nothing
        _eState = ConnectionState.Closed
    End Sub

    Public Overrides Sub ChangeDatabase(databaseName As String)
        Dim bOpen As Boolean = _eState = ConnectionState.Open
        Close()
        _bAccessFile = False
        _sDatabase = databaseName
        If bOpen Then Open()
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        If _eState <> ConnectionState.Open Then Throw New StandInException("The connection is not open.")
        If CurrentTransaction IsNot Nothing Then Throw New StandInException("A transaction is already running on this connection.")
        Dim conRun As SqliteConnection = InnerConnection
        If conRun Is _conInner Then
            CurrentTransaction = New StandInTransaction(Me, _conInner, _conInner.BeginTransaction(), isolationLevel)
            _iTransactionThread = Threading.Thread.CurrentThread.ManagedThreadId
            SyncLock _lstTransactionHolders
                _lstTransactionHolders.Add(Me)
            End SyncLock
        Else
            CurrentTransaction = New StandInTransaction(Me, conRun, Nothing, isolationLevel)
        End If
        Return CurrentTransaction
    End Function

    ''' <summary>Called when this connection's transaction ends: other connections no longer run on it.</summary>
    Friend Sub EndTransaction()
        SyncLock _lstTransactionHolders
            _lstTransactionHolders.Remove(Me)
        End SyncLock
    End Sub

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New StandInCommand("", Me)
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Close()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>Builds a new database file from its T-SQL script (tables and seed rows), into a temporary file first.</summary>
    Private Sub CreateDatabaseFile(ByVal sFile As String)
        Dim sFolder As String = ConfigurationManager.AppSettings("SqlStandInSchemaFolder")
        If String.IsNullOrEmpty(sFolder) Then sFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "db")
        sFolder = LocalPath(sFolder)
        Dim sScript As String = Path.Combine(sFolder, _sDatabase & ".sql")
        If Not File.Exists(sScript) AndAlso Not _bAccessFile Then sScript = Path.Combine(sFolder, "LANTAVIA.sql")
        If Not File.Exists(sScript) Then Throw New StandInException("Database file " & sFile & " does not exist and there is no schema script " & sScript)

        Dim sTemp As String = sFile & ".building"
        If File.Exists(sTemp) Then File.Delete(sTemp)
        If Not String.IsNullOrEmpty(Path.GetDirectoryName(sTemp)) Then Directory.CreateDirectory(Path.GetDirectoryName(sTemp))
        Using conBuild As New StandInConnection()
            conBuild._sDatabase = _sDatabase
            conBuild._conInner = New SqliteConnection("Data Source=" & sTemp & ";Version=3;")
            conBuild._conInner.Open()
            conBuild._eState = ConnectionState.Open
            Using trnBuild As DbTransaction = conBuild.BeginTransaction()
                For Each sBatch As String In SqlRewrites.SplitGo(File.ReadAllText(sScript))
                    If sBatch.Trim() = "" Then Continue For
                    Using cmdBuild As DbCommand = conBuild.CreateCommand()
                        cmdBuild.CommandText = sBatch
                        cmdBuild.Transaction = trnBuild
                        cmdBuild.ExecuteNonQuery()
                    End Using
                Next
                trnBuild.Commit()
            End Using
        End Using
        ' A write-ahead log left by a deleted file of that name would be replayed into the new one.
        For Each sStale As String In {sFile & "-wal", sFile & "-shm"}
            If File.Exists(sStale) Then File.Delete(sStale)
        Next
        File.Move(sTemp, sFile)
    End Sub

End Class
