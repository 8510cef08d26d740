' Builds the SELECT for [SMSTemplate] rows and turns rows into cls_SMSTemplate objects.
' GetSMSTemplate appends a caller's condition to the SQL from GetSQL_SMSTemplate, runs it with
' optional parameters, and passes the first row to Populate_SMSTemplate. The ID overload calls it
' with a parameterized WHERE on [ID]. Whenever these methods return, the result is an object,
' never Nothing.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' SMS templates ([SMSTemplate]: one message text per document type, TemplateForID, sent
''' through the SMS_SETUP entry SMSSetupID to the receiver's telephone of ReceiverTelephoneTypeID).
''' </summary>
Public Class clsSMSTemplate

    Public Shared Function GetSQL_SMSTemplate(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = " SELECT [ID], [TemplateForID], [Message], [ReceiverTelephoneTypeID], [SMSSetupID], [Active] FROM [SMSTemplate] "
        ' The condition is appended as raw text after the FROM clause, so it must be a whole
        ' clause that begins with its keyword, for example " WHERE [ID] = @SMSTemplateID".
        If sCondition <> "" Then sSQL &= " " & sCondition
        Return sSQL
    End Function

    ''' <summary>
    ''' A new cls_SMSTemplate in every case; without a row (ID = 0) it keeps its initial values.
    ''' </summary>
    Public Shared Function Populate_SMSTemplate(ByVal drwRow As DataRow, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_SMSTemplate
        Dim typSMSTemplate As New cls_SMSTemplate
        Try
            If drwRow Is Nothing Then Return typSMSTemplate
            With drwRow
                ' Nullable columns are checked with IsDBNull and keep their initial values when
                ' null, while a null Message becomes an empty string through ToString.
                typSMSTemplate.ID = CLng(.Item("ID"))
                If Not IsDBNull(.Item("TemplateForID")) Then typSMSTemplate.TemplateForID = CLng(.Item("TemplateForID"))
                typSMSTemplate.Message = .Item("Message").ToString
                If Not IsDBNull(.Item("ReceiverTelephoneTypeID")) Then typSMSTemplate.ReceiverTelephoneTypeID = CLng(.Item("ReceiverTelephoneTypeID"))
                If Not IsDBNull(.Item("SMSSetupID")) Then typSMSTemplate.SMSSetupID = CLng(.Item("SMSSetupID"))
                ' Active is stored as an integer and cast to the YesNoType enum.
                If Not IsDBNull(.Item("Active")) Then typSMSTemplate.Active = CType(CInt(.Item("Active")), YesNoType)
            End With
        Catch ex As Exception
            ' A failed conversion is reported here, and the partly filled object is still returned
            ' below.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSMSTemplate
    End Function

    ''' <summary>The first template that sCondition (a WHERE clause, its values in htParameters) finds.</summary>
    Public Shared Function GetSMSTemplate(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal htParameters As Hashtable = Nothing) As cls_SMSTemplate
        Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_SMSTemplate(typConnection, sCondition), "Table", htParameters)
        ' Only the _False result, meaning the set is not empty, reads a row, and only the first
        ' one. A _True or _Error result falls through to a blank template.
        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
            Case TrueFalseErrorType._Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Case TrueFalseErrorType._False
                Return Populate_SMSTemplate(dtsData.Tables(0).Rows(0), typConnection)
        End Select
        Return New cls_SMSTemplate
    End Function

    Public Shared Function GetSMSTemplate(ByVal lSMSTemplateID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_SMSTemplate
        ' The key keeps its @ prefix so that it matches the placeholder in the condition.
        Return GetSMSTemplate(" WHERE [ID] = @SMSTemplateID", typConnection, New Hashtable From {{"@SMSTemplateID", lSMSTemplateID}})
    End Function

End Class
