' Maps [MFG_Chassis] rows to cls_MFG_Chassis objects and writes new rows back. Reading goes
' through GetMFG_Chassis, which runs the caller's condition and passes the first row to the shared
' Populate_MFG_Chassis. Inserting goes through InsertMFG_Chassis, which takes its SQL and
' parameters from GetSQL_Insert_MFG_Chassis and runs them inside or outside the caller's
' transaction. GetDetails serves the search text box by passing the fixed table and column names
' to the common lookup helper. Errors are reported through the connection's handler, and failed
' reads give a new chassis rather than Nothing.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

''' <summary>
''' Chassis of manufactured units ([MFG_Chassis]), linked to the job that builds them (JobID) and
''' looked up by code in search fields.
''' </summary>
Public Class clsMFGChassis
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' The chassis' ID, code and description, found by ID, code or description as eSearch says.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String,
                               ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "MFG_Chassis", "Code", "Description", False, "", chlHandler)
    End Function

    ''' <summary>
    ''' Numeric and date columns are set only when not DBNull, so a NULL leaves the property at its
    ''' default. Text columns use ToString, which turns DBNull into an empty string. Every column is
    ''' read by name, so a row without one of them throws ArgumentException.
    ''' </summary>
    Public Shared Function Populate_MFG_Chassis(ByVal dtrRow As DataRow) As cls_MFG_Chassis
        Dim typChassis As New cls_MFG_Chassis
        If Not IsDBNull(dtrRow("ID")) Then typChassis.ID = CLng(dtrRow("ID"))
        If Not IsDBNull(dtrRow("ProductID")) Then typChassis.ProductID = CLng(dtrRow("ProductID"))
        If Not IsDBNull(dtrRow("StatusID")) Then typChassis.StatusID = CLng(dtrRow("StatusID"))
        If Not IsDBNull(dtrRow("JobID")) Then typChassis.JobID = CLng(dtrRow("JobID"))
        typChassis.Code = dtrRow("Code").ToString
        typChassis.Description = dtrRow("Description").ToString
        typChassis.Notes = dtrRow("Notes").ToString
        If Not IsDBNull(dtrRow("SalesOrderLineID")) Then typChassis.SalesOrderLineID = CLng(dtrRow("SalesOrderLineID"))
        If Not IsDBNull(dtrRow("PlyColourID")) Then typChassis.PlyColourID = CLng(dtrRow("PlyColourID"))
        If Not IsDBNull(dtrRow("CushionColourID")) Then typChassis.CushionColourID = CLng(dtrRow("CushionColourID"))
        If Not IsDBNull(dtrRow("Awning")) Then typChassis.Awning = CInt(dtrRow("Awning"))
        If Not IsDBNull(dtrRow("ChassisTypeID")) Then typChassis.ChassisTypeID = CLng(dtrRow("ChassisTypeID"))
        If Not IsDBNull(dtrRow("Active")) Then typChassis.Active = CInt(dtrRow("Active"))
        If Not IsDBNull(dtrRow("CreatedBy")) Then typChassis.CreatedBy = CLng(dtrRow("CreatedBy"))
        If Not IsDBNull(dtrRow("CreatedDate")) Then typChassis.CreatedDate = CDate(dtrRow("CreatedDate"))
        If Not IsDBNull(dtrRow("LastUpdatedBy")) Then typChassis.LastUpdatedBy = CLng(dtrRow("LastUpdatedBy"))
        If Not IsDBNull(dtrRow("LastUpdatedDate")) Then typChassis.LastUpdatedDate = CDate(dtrRow("LastUpdatedDate"))
        Return typChassis
    End Function

    ''' <summary>
    ''' The first chassis that sCondition (a WHERE clause) finds; a new chassis (ID 0) when none.
    ''' </summary>
    Public Function GetMFG_Chassis(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As cls_MFG_Chassis
        Try
            ' sCondition is appended as given, so it supplies its own WHERE, and no parameters are
            ' passed.
            Dim dtsChassis As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [MFG_Chassis] " & sCondition)
            ' Only the False case returns a populated chassis. A True (no rows) result, a reported
            ' Error and a caught exception all reach the new chassis at the end.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsChassis)
                Case TrueFalseErrorType.False
                    Return Populate_MFG_Chassis(dtsChassis.Tables(0).Rows(0))
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New cls_MFG_Chassis
    End Function

    Public Shared Function GetSQL_Insert_MFG_Chassis(ByVal typChassis As cls_MFG_Chassis, ByVal typConnection As IConnectionVars, ByRef htParameters As Hashtable) As String
        Dim sSQL As String = ""
        With typChassis
            sSQL = " INSERT INTO [MFG_Chassis] ([ProductID], [StatusID], [JobID], [Code], [Description], [Notes], [SalesOrderLineID], [PlyColourID], [CushionColourID]"
            sSQL &= ", [Awning], [ChassisTypeID], [Active], [CreatedBy], [CreatedDate], [LastUpdatedBy], [LastUpdatedDate]) VALUES ("
            sSQL &= "@ProductID, @StatusID, @JobID"
            sSQL &= ", @Code, @Description, @Notes"
            sSQL &= ", @SalesOrderLineID, @PlyColourID, @CushionColourID, @Awning, @ChassisTypeID, @Active"
            sSQL &= ", @UserID, @Now"
            sSQL &= ", @UserID, @Now) "
            ' Text properties that are Nothing are sent as empty strings through If(value, "").
            htParameters = New Hashtable From {{"@ProductID", .ProductID}, {"@StatusID", .StatusID}, {"@JobID", .JobID}, {"@Code", If(.Code, "")}, {"@Description", If(.Description, "")}, {"@Notes", If(.Notes, "")},
                                               {"@SalesOrderLineID", .SalesOrderLineID}, {"@PlyColourID", .PlyColourID}, {"@CushionColourID", .CushionColourID}, {"@Awning", .Awning}, {"@ChassisTypeID", .ChassisTypeID}, {"@Active", .Active},
                                               {"@UserID", typConnection.chlHandler.UserID}, {"@Now", Now}}
        End With
        Return sSQL
    End Function

    ''' <summary>
    ''' Adds the chassis. bInTransaction runs it in the caller's open transaction, otherwise on its own.
    ''' </summary>
    Public Function InsertMFG_Chassis(ByVal typChassis As cls_MFG_Chassis, ByVal typConnection As IConnectionVars, ByVal bInTransaction As Boolean) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim htParameters As Hashtable = Nothing
            Dim sSQL As String = GetSQL_Insert_MFG_Chassis(typChassis, typConnection, htParameters)
            ' ExecTransaction runs in the caller's open transaction and ExecSQL runs on its own.
            ' Nothing here commits or rolls back, so that is left to the caller.
            If bInTransaction Then
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            Else
                bOK = typConnection.dbcConnector.ExecSQL(sSQL, htParameters)
            End If
            ' A failed execution is reported with the connector's stored error, and bOK stays
            ' False for the caller.
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

End Class
