' Holds the server's INI settings, database type and license details together.
Imports IniFile
Imports License_Security
Friend Class ServerInfoType
    Friend IniFileInfo As New cls_ServerInfo
    Friend DatabaseType As EnumDatabaseType
    Friend License As New LicenseInfoType
End Class
