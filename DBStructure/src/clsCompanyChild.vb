Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

''' <summary>
''' Subsidiary (child) companies of a multi-company set-up, each in a database of its own.
''' </summary>
Public Class clsCompanyChild

    ''' <summary>
    ''' Mails the child company (the e-mail address of its own company details, read from its
    ''' database) through this company's mail server. False when the child has no address or the
    ''' mail fails; the reason is reported.
    ''' </summary>
    Public Shared Function SendChildMail(ByVal typChild As cls_CompanyChild, ByVal sSubject As String, ByVal sBody As String, ByVal typConnection As IConnectionVars) As Boolean
        Dim typChildDatabase As New SQLServer
        Try
            Dim sPass As String = typChild.Password
            Dim cEncryption As New CommonLibrary.Encryption("CommonLibrary.Encryption")
            cEncryption.Decrypt(sPass)
            If Not typChildDatabase.OpenConnection(typChild.IPAddress, CStr(typChild.PortNumber), typChild.DatabaseName, typChild.UserName, sPass, "") Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typChildDatabase.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
            Dim sReceiver As String = ""
            Dim dtsData As DataSet = typChildDatabase.GetDataSet("SELECT [EmailAddress] FROM [CompanyInfo] ORDER BY [ID]")
            If typChildDatabase.DatasetIsEmpty(dtsData) = LANTAVIA.Enums.TrueFalseErrorType._False Then sReceiver = dtsData.Tables(0).Rows(0)("EmailAddress").ToString.Trim
            If sReceiver = "" Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "The company " & typChild.CompanyCode & " has no e-mail address.", MsgBoxStyle.Exclamation)
                Return False
            End If
            Dim typMail As New clsMail(clsEmailServer.GetSMTPServer(typConnection).Trim, typConnection)
            If typMail.SendMail(sSubject, sBody, typMail.From, sReceiver, "", "", False) Then Return True
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typMail.ErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            typChildDatabase.CloseDatabase()
        End Try
        Return False
    End Function

End Class
