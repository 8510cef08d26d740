Imports System.IO
Imports System.Text

''' <summary>
''' Reads and writes the server settings file, Server.dat, in the program's folder. The file holds
''' key=value lines under [SECTION] headers and is stored encrypted through
''' CommonLibrary.Encryption:
'''   [SERVER INFO]    SERVERNAME, SERVER, PORTNO, USERCONTROLPORTNO
'''   [DATABASE INFO]  DBTYPE (2 = MS SQL Server), DBCOUNT
'''   [DATABASE n]     DBCODE, DBSERVER, DBCLIENT, DBPORTNO, DBUSERNAME, DBPASSWORD, DBNAME (n from 1)
''' </summary>
Public Class Processor

    Private Const cINIFile_Filename As String = "Server.dat"
    Private Const cDBType_MSSqlServer As Integer = 2

    Private _chlHandler As CentralHandlerLibrary.Handler
    Private _cmlEncryption As New CommonLibrary.Encryption("CommonLibrary.Encryption")

    Public Sub New(ByVal chlHandler As CentralHandlerLibrary.Handler)
        _chlHandler = chlHandler
    End Sub

    ''' <summary>
    ''' Fills typServerInfo from the settings file. A server name already set in typServerInfo is
    ''' kept (a name given on the command line wins over the file's).
    ''' bRequireFile: True when the caller cannot run on defaults (the server); a missing or
    ''' unreadable file is then reported and False returned. False fills in defaults instead.
    ''' bMultiDatabase: True lets the database list stay empty; False adds one blank entry when
    ''' the file holds none, for callers that read Databases(0).
    ''' </summary>
    Public Function LoadIniFile(ByRef typServerInfo As cls_ServerInfo, ByVal bRequireFile As Boolean, ByVal bMultiDatabase As Boolean) As Boolean
        Try
            If typServerInfo Is Nothing Then typServerInfo = New cls_ServerInfo

            Dim sFileName As String = GetIniFilePathName()
            Dim sIniFileString As String = ""
            Dim bLoaded As Boolean = False

            If File.Exists(sFileName) Then
                sIniFileString = File.ReadAllText(sFileName, Encoding.UTF8)
                If _cmlEncryption.Decrypt(sIniFileString) = True Then
                    ReadIniFileString(sIniFileString, typServerInfo)
                    bLoaded = True
                ElseIf bRequireFile Then
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception("The settings file " & sFileName & " cannot be read."), MsgBoxStyle.Critical)
                    Return False
                End If
            ElseIf bRequireFile Then
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New FileNotFoundException("The settings file " & sFileName & " does not exist.", sFileName), MsgBoxStyle.Critical)
                Return False
            End If

            If Not bLoaded Then SetIniFileDefaultValue(typServerInfo)

            If Not bMultiDatabase And typServerInfo.Databases.Count = 0 Then
                typServerInfo.Databases.Add(New cls_Database)
            End If

            Return True
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes typServerInfo over the settings file. Nothing is written when encryption fails.
    ''' </summary>
    Public Function WriteIniFile(ByVal typServerInfo As cls_ServerInfo) As Boolean
        Try
            Dim sbIniFile As New StringBuilder

            With typServerInfo
                sbIniFile.Append("[SERVER INFO]" & vbCrLf)
                sbIniFile.Append("SERVERNAME=" & .ServerName & vbCrLf)
                sbIniFile.Append("SERVER=" & .ServerIP & vbCrLf)
                sbIniFile.Append("PORTNO=" & CStr(.ServerPort) & vbCrLf)
                sbIniFile.Append("USERCONTROLPORTNO=" & CStr(.UserControlServerPort) & vbCrLf)
                sbIniFile.Append(vbCrLf)

                sbIniFile.Append("[DATABASE INFO]" & vbCrLf)
                sbIniFile.Append("DBTYPE=" & CStr(cDBType_MSSqlServer) & vbCrLf)
                sbIniFile.Append("DBCOUNT=" & CStr(.Databases.Count) & vbCrLf)
                sbIniFile.Append(vbCrLf)

                For iCount As Integer = 0 To .Databases.Count - 1
                    With .Databases(iCount)
                        sbIniFile.Append("[DATABASE " & CStr(iCount + 1) & "]" & vbCrLf)
                        sbIniFile.Append("DBCODE=" & .DatabaseCode & vbCrLf)
                        sbIniFile.Append("DBSERVER=" & .ServerIPAddress & vbCrLf)
                        sbIniFile.Append("DBCLIENT=" & .ClientIPAddress & vbCrLf)
                        sbIniFile.Append("DBPORTNO=" & CStr(.PortNo) & vbCrLf)
                        sbIniFile.Append("DBUSERNAME=" & .UserName & vbCrLf)
                        sbIniFile.Append("DBPASSWORD=" & .Password & vbCrLf)
                        sbIniFile.Append("DBNAME=" & .DatabaseName & vbCrLf)
                        sbIniFile.Append(vbCrLf)
                    End With
                Next
            End With

            Dim sIniFileString As String = sbIniFile.ToString
            If _cmlEncryption.Encrypt(sIniFileString) = False Then Return False

            File.WriteAllText(GetIniFilePathName(), sIniFileString, New UTF8Encoding(False))
            Return True
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    Private Function GetIniFilePathName() As String
        Return Path.Combine(Path.GetDirectoryName(GetType(Processor).Assembly.Location), cINIFile_Filename)
    End Function

    ''' <summary>
    ''' Values a missing or unreadable file leaves: this machine's address and the usual port.
    ''' </summary>
    Private Sub SetIniFileDefaultValue(ByVal typServerInfo As cls_ServerInfo)
        With typServerInfo
            .ServerIP = "127.0.0.1"
            .ServerPort = 3200
            .UserControlServerPort = 0
            .Databases.Clear()
        End With
    End Sub

    Private Sub ReadIniFileString(ByVal sIniFileString As String, ByVal typServerInfo As cls_ServerInfo)
        Dim dicSections As Dictionary(Of String, Dictionary(Of String, String)) = SplitSections(sIniFileString)

        With typServerInfo
            If .ServerName = "" Then .ServerName = GetValue(dicSections, "SERVER INFO", "SERVERNAME")
            .ServerIP = GetValue(dicSections, "SERVER INFO", "SERVER")
            .ServerPort = CInt(Val(GetValue(dicSections, "SERVER INFO", "PORTNO")))
            .UserControlServerPort = CInt(Val(GetValue(dicSections, "SERVER INFO", "USERCONTROLPORTNO")))

            .Databases.Clear()
            Dim iDBCount As Integer = CInt(Val(GetValue(dicSections, "DATABASE INFO", "DBCOUNT")))
            For iCount As Integer = 1 To iDBCount
                Dim sSection As String = "DATABASE " & CStr(iCount)
                Dim typDatabase As New cls_Database

                typDatabase.DatabaseCode = GetValue(dicSections, sSection, "DBCODE")
                typDatabase.ServerIPAddress = GetValue(dicSections, sSection, "DBSERVER")
                typDatabase.ClientIPAddress = GetValue(dicSections, sSection, "DBCLIENT")
                typDatabase.PortNo = CInt(Val(GetValue(dicSections, sSection, "DBPORTNO")))
                typDatabase.UserName = GetValue(dicSections, sSection, "DBUSERNAME")
                typDatabase.Password = GetValue(dicSections, sSection, "DBPASSWORD")
                typDatabase.DatabaseName = GetValue(dicSections, sSection, "DBNAME")

                .Databases.Add(typDatabase)
            Next
        End With
    End Sub

    ''' <summary>
    ''' Splits the text into sections of key=value pairs. Keys and section names match without
    ''' regard to case; a value keeps everything after the first "=", spaces included.
    ''' </summary>
    Private Function SplitSections(ByVal sIniFileString As String) As Dictionary(Of String, Dictionary(Of String, String))
        Dim dicSections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Dim dicCurrent As Dictionary(Of String, String) = Nothing

        For Each sLine As String In Split(sIniFileString, vbCrLf)
            Dim sTrimmed As String = sLine.Trim
            If sTrimmed.StartsWith("[") And sTrimmed.EndsWith("]") Then
                Dim sSection As String = sTrimmed.Substring(1, sTrimmed.Length - 2).Trim
                If Not dicSections.TryGetValue(sSection, dicCurrent) Then
                    dicCurrent = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    dicSections.Add(sSection, dicCurrent)
                End If
            ElseIf dicCurrent IsNot Nothing AndAlso InStr(sLine, "=") > 0 Then
                Dim iPos As Integer = InStr(sLine, "=")
                dicCurrent(Left(sLine, iPos - 1).Trim) = Mid(sLine, iPos + 1)
            End If
        Next

        Return dicSections
    End Function

    Private Function GetValue(ByVal dicSections As Dictionary(Of String, Dictionary(Of String, String)), ByVal sSection As String, ByVal sKey As String) As String
        Dim dicSection As Dictionary(Of String, String) = Nothing
        Dim sValue As String = Nothing

        If dicSections.TryGetValue(sSection, dicSection) AndAlso dicSection.TryGetValue(sKey, sValue) Then
            Return sValue
        End If
        Return ""
    End Function

End Class
