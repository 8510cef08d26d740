Imports System.Data.Common
Imports System.Globalization
Imports LANTAVIA.Enums

''' <summary>
''' A connection to an MS Access database file (such as Log.dat). The provider's invariant name
''' comes from appSettings "DBProviderAccess" (default System.Data.OleDb).
''' </summary>
Public Class MSAccess
    Inherits clsDBConnector

    Private _sFileName As String = ""
    Private _sPassword As String = ""

    Protected Overrides ReadOnly Property ProviderSettingKey As String
        Get
            Return "DBProviderAccess"
        End Get
    End Property

    Protected Overrides ReadOnly Property DefaultProvider As String
        Get
            Return "System.Data.OleDb"
        End Get
    End Property

    ''' <summary>The database file's full path.</summary>
    Public Overrides ReadOnly Property DatabaseName As String
        Get
            Return _sFileName
        End Get
    End Property

    ''' <summary>
    ''' Opens the database file sDatabase (sServer and sPort are not used by a file database).
    ''' Called with no values it reopens the file last given.
    ''' </summary>
    Public Overrides Function OpenConnection(Optional ByVal sServer As String = "", Optional ByVal sPort As String = "", Optional ByVal sDatabase As String = "",
                                             Optional ByVal sUsername As String = "", Optional ByVal sPassword As String = "", Optional ByVal sOptions As String = "") As Boolean
        If sDatabase <> "" Then
            _sFileName = sDatabase
            _sPassword = sPassword
        End If
        Return Connect()
    End Function

    Protected Overrides Function GetConnectionString() As String
        Dim csbBuilder As New DbConnectionStringBuilder()
        csbBuilder("Provider") = "Microsoft.ACE.OLEDB.12.0"
        csbBuilder("Data Source") = _sFileName
        If _sPassword <> "" Then csbBuilder("Jet OLEDB:Database Password") = _sPassword
        Return csbBuilder.ConnectionString
    End Function

    Public Overrides Function GetDatabaseType() As String
        Return "Access"
    End Function

    Public Overrides Function SQLServerVersion() As ESQLVersion
        Return ESQLVersion.MS_Access
    End Function

    Public Overrides Function Date2SQL(ByVal dtValue As Date) As String
        If dtValue.Year <= 1900 Then Return "NULL"
        Return "#" & dtValue.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "#"
    End Function
End Class
