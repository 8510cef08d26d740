Public Class clsMail
    Inherits CentralHandlerLibrary.clsMail

    ''' <summary>
    ''' Gets the details of the SMTP Details.
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Private Sub GetSMTPDetails(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            ' Without a connection the stored settings are not read, and the values given to the
            ' constructor stay as they are.
            If typConnection Is Nothing Then Exit Sub
            ' Each stored value replaces the constructor's value only when it is non-empty or
            ' positive, so constructor arguments act as fallbacks.
            Dim typParamsVar As LANTAVIA.Entities.cls_Param = clsParamVar.GetClass(typConnection, "EMAIL_SETUP", LANTAVIA.Enums.ReturnTypes.NumField6, 1, False)
            If typParamsVar IsNot Nothing Then
                If typParamsVar.TextField1 <> "" Then
                    MyBase.SMTPServer = typParamsVar.TextField1
                End If
                If typParamsVar.NumField1 > 0 Then
                    MyBase.Port = typParamsVar.NumField1
                End If
                ' The user name and password are applied only when both are stored. EnableSSL is
                ' also taken from FlagField2 only in this case, so it overrides the constructor's
                ' SSL flag only when credentials exist.
                If typParamsVar.TextField3 <> "" And typParamsVar.Password <> "" Then
                    Dim sPassword As String
                    Dim sUserName As String
                    Dim typEncrypt As New CommonLibrary.Encryption("CommonLibrary.Encryption")
                    sPassword = typParamsVar.Password
                    sUserName = typParamsVar.TextField3
                    typEncrypt.Decrypt(sPassword)
                    MyBase.Credentials = New System.Net.NetworkCredential(sUserName, sPassword)
                    MyBase.EnableSSL = typParamsVar.FlagField2
                End If
                If typParamsVar.Description <> "" Then MyBase.From = typParamsVar.Description
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Reads no stored settings; everything stays at the base class defaults.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Only the server is set; no stored settings are read.
    ''' </summary>
    Public Sub New(ByVal sSMTPServer As String)
        MyBase.New(sSMTPServer)
    End Sub

    ''' <summary>
    ''' This subroutine is a constructor of clsMail class.
    ''' It assigns the passed SMTP Address to SMTPServer Member Variable of clsMail class. 
    ''' It invokes GetSMTPDetails subroutine to fetch additional information(SMTP credentials, emailfrom, etc..) from configuration. 
    ''' </summary>
    ''' <param name="sSMTPServer">SMTP Server Address.</param>
    ''' <param name="typConnection">Connection Variable to connection to database.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal sSMTPServer As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            MyBase.SMTPServer = sSMTPServer
            ' The server is assigned before the stored settings are read, so a stored server name
            ' takes precedence over the argument.
            Call GetSMTPDetails(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' This subroutine is a constructor of clsMail class.
    ''' It assigns the passed SMTP Address to SMTPServer Member Variable of clsMail class. 
    ''' It also assigns the Port No to Port Member Variable of clsMail class. 
    ''' It invokes GetSMTPDetails subroutine to fetch additional information(SMTP credentials, emailfrom, etc..) from configuration. 
    ''' </summary>
    ''' <param name="sSMTPServer">SMTP Server Address.</param>
    ''' <param name="iPortNo">Port no.</param>
    ''' <param name="typConnection">Connection Variable to connection to database.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal sSMTPServer As String, ByVal iPortNo As Integer, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        MyBase.SMTPServer = sSMTPServer
        Try
            If iPortNo > 0 Then MyBase.Port = iPortNo
            Call GetSMTPDetails(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' This subroutine is a constructor of clsMail class.
    ''' It assigns the passed SMTP Address to SMTPServer Member Variable of clsMail class. 
    ''' It also assigns the Port No to Port Member Variable of clsMail class. 
    ''' It invokes GetSMTPDetails subroutine to fetch additional information(SMTP credentials, emailfrom, etc..) from configuration.
    ''' It assigns SSL-Encryption indicator to the clsMail Object.
    ''' </summary>
    ''' <param name="sSMTPServer">SMTP Server Address.</param>
    ''' <param name="iPortNo">Port no.</param>
    ''' <param name="bEnableSSLEncryption">Enable SSL Encryption.</param>
    ''' <param name="typConnection">Connection Variable to connection to database.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal sSMTPServer As String, ByVal iPortNo As Integer, ByVal bEnableSSLEncryption As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        MyBase.SMTPServer = sSMTPServer
        Try
            If iPortNo > 0 Then MyBase.Port = iPortNo
            ' A False argument leaves EnableSSL at its current value rather than clearing it.
            If bEnableSSLEncryption = True Then MyBase.EnableSSL = bEnableSSLEncryption
            Call GetSMTPDetails(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Overloads Function SendMail(ByVal sSubject As String, ByVal sBody As String, ByVal sFrom As String, _
                                       ByVal sTo As String, Optional ByVal sCCTo As String = "", _
                                       Optional ByVal sBCCTo As String = "", Optional ByVal bIsHTMLMail As Boolean = True, _
                                       Optional lstMailAttachment As System.Collections.Generic.List(Of System.Net.Mail.Attachment) = Nothing) As Boolean

        ' Passes straight through to the base. Mail is sent as HTML unless bIsHTMLMail is False.
        Return MyBase.SendMail(sSubject, sBody, sFrom, sTo, sCCTo, sBCCTo, bIsHTMLMail, lstMailAttachment)

    End Function

End Class
