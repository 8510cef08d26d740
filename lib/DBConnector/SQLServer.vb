Imports System.Data.Common
Imports System.Globalization
Imports LANTAVIA.Enums

''' <summary>
''' A connection to a SQL Server database. The provider's invariant name comes from appSettings
''' "DBProvider" (default System.Data.SqlClient).
''' </summary>
Public Class SQLServer
    Inherits clsDBConnector

    Private _sIPAddress As String = ""
    Private _sPortNo As String = ""
    Private _sDatabaseName As String = ""
    Private _sUserName As String = ""
    Private _sPassword As String = ""
    Private _sOptions As String = ""
    Private _eVersion As ESQLVersion = ESQLVersion.Unknown

    Protected Overrides ReadOnly Property ProviderSettingKey As String
        Get
            Return "DBProvider"
        End Get
    End Property

    Protected Overrides ReadOnly Property DefaultProvider As String
        Get
            Return "System.Data.SqlClient"
        End Get
    End Property

    Public ReadOnly Property IPAddress As String
        Get
            Return _sIPAddress
        End Get
    End Property

    Public ReadOnly Property PortNo As String
        Get
            Return _sPortNo
        End Get
    End Property

    Public ReadOnly Property UserName As String
        Get
            Return _sUserName
        End Get
    End Property

    Public ReadOnly Property Password As String
        Get
            Return _sPassword
        End Get
    End Property

    Public Overrides ReadOnly Property DatabaseName As String
        Get
            Return _sDatabaseName
        End Get
    End Property

    ''' <summary>
    ''' Opens the database on the server. Called with no values it reopens the one last given
    ''' (as a Clone does). A port of "" or 0 uses the server's default; sOptions holds further
    ''' connection-string keywords, if any.
    ''' </summary>
    Public Overrides Function OpenConnection(Optional ByVal sServer As String = "", Optional ByVal sPort As String = "", Optional ByVal sDatabase As String = "",
                                             Optional ByVal sUsername As String = "", Optional ByVal sPassword As String = "", Optional ByVal sOptions As String = "") As Boolean
        If sServer <> "" OrElse sDatabase <> "" Then
            _sIPAddress = sServer
            _sPortNo = sPort
            _sDatabaseName = sDatabase
            _sUserName = sUsername
            _sPassword = sPassword
            _sOptions = sOptions
            _eVersion = ESQLVersion.Unknown
        End If
        Return Connect()
    End Function

    Protected Overrides Function GetConnectionString() As String
        Dim csbBuilder As New DbConnectionStringBuilder()
        If Val(_sPortNo) > 0 Then
            csbBuilder("Data Source") = _sIPAddress & "," & _sPortNo
        Else
            csbBuilder("Data Source") = _sIPAddress
        End If
        csbBuilder("Initial Catalog") = _sDatabaseName
        If _sUserName = "" Then
            csbBuilder("Integrated Security") = "SSPI"
        Else
            csbBuilder("User ID") = _sUserName
            csbBuilder("Password") = _sPassword
        End If
        Dim sReturn As String = csbBuilder.ConnectionString
        If _sOptions <> "" Then sReturn &= ";" & _sOptions
        Return sReturn
    End Function

    Public Overrides Function GetDatabaseType() As String
        Return "SQL Server"
    End Function

    ''' <summary>
    ''' The server's version from its ProductVersion, read once per database; Unknown when it
    ''' cannot be read.
    ''' </summary>
    Public Overrides Function SQLServerVersion() As ESQLVersion
        If _eVersion = ESQLVersion.Unknown Then
            Dim objVersion As Object = ExecScalar("SELECT SERVERPROPERTY('ProductVersion')")
            If objVersion IsNot Nothing AndAlso Not IsDBNull(objVersion) Then
                Dim sParts() As String = objVersion.ToString.Split("."c)
                Dim iMinor As Integer = If(sParts.Length > 1, CInt(Val(sParts(1))), 0)
                Select Case CInt(Val(sParts(0)))
                    Case 6 : _eVersion = ESQLVersion.SQLServer_6_5
                    Case 7 : _eVersion = ESQLVersion.SQLServer_7
                    Case 8 : _eVersion = ESQLVersion.SQLServer_2000
                    Case 9 : _eVersion = ESQLVersion.SQLServer_2005
                    Case 10 : _eVersion = If(iMinor >= 50, ESQLVersion.SQLServer_2008_R2, ESQLVersion.SQLServer_2008)
                    Case 11 : _eVersion = ESQLVersion.SQLServer_2012
                    Case 12, 13 : _eVersion = ESQLVersion.SQLServer_2014
                    Case 14 : _eVersion = ESQLVersion.SQLServer_2017
                    Case Is >= 15 : _eVersion = ESQLVersion.SQLServer_2019
                End Select
            End If
        End If
        Return _eVersion
    End Function

    ''' <summary>
    ''' A datetime literal in the form SQL Server reads the same under any DATEFORMAT; NULL for an
    ''' unset date (year 1900 or before), which the callers look up with IS NULL.
    ''' </summary>
    Public Overrides Function Date2SQL(ByVal dtValue As Date) As String
        If dtValue.Year <= 1900 Then Return "NULL"
        Return "'" & dtValue.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
    End Function
End Class
