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

    Public Shared Function Populate_MFG_Chassis(ByVal dtrRow As DataRow) As cls_MFG_Chassis
        Dim typChassis As New cls_MFG_Chassis
        With dtrRow
            typChassis.ID = CLng(.Item("ID"))
            typChassis.ProductID = CLng(.Item("ProductID"))
            typChassis.StatusID = CLng(.Item("StatusID"))
            typChassis.JobID = CLng(.Item("JobID"))
            typChassis.Code = .Item("Code").ToString
            typChassis.Description = .Item("Description").ToString
            typChassis.Notes = .Item("Notes").ToString
            typChassis.SalesOrderLineID = CLng(.Item("SalesOrderLineID"))
            typChassis.PlyColourID = CLng(.Item("PlyColourID"))
            typChassis.CushionColourID = CLng(.Item("CushionColourID"))
            typChassis.Awning = CInt(.Item("Awning"))
            typChassis.ChassisTypeID = CLng(.Item("ChassisTypeID"))
            typChassis.Active = CInt(.Item("Active"))
            typChassis.CreatedBy = CLng(.Item("CreatedBy"))
            typChassis.CreatedDate = CDate(.Item("CreatedDate"))
            typChassis.LastUpdatedBy = CLng(.Item("LastUpdatedBy"))
            typChassis.LastUpdatedDate = CDate(.Item("LastUpdatedDate"))
        End With
        Return typChassis
    End Function

    ''' <summary>
    ''' The first chassis that sCondition (a WHERE clause) finds; a new chassis (ID 0) when none.
    ''' </summary>
    Public Function GetMFG_Chassis(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As cls_MFG_Chassis
        Try
            Dim dtsChassis As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [MFG_Chassis] " & sCondition)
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

    Public Shared Function GetSQL_Insert_MFG_Chassis(ByVal typChassis As cls_MFG_Chassis, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        With typChassis
            sSQL = " INSERT INTO [MFG_Chassis] ([ProductID], [StatusID], [JobID], [Code], [Description], [Notes], [SalesOrderLineID], [PlyColourID], [CushionColourID]"
            sSQL &= ", [Awning], [ChassisTypeID], [Active], [CreatedBy], [CreatedDate], [LastUpdatedBy], [LastUpdatedDate]) VALUES ("
            sSQL &= .ProductID & ", " & .StatusID & ", " & .JobID
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Code) & ", " & typConnection.dbcConnector.Str2SQL(.Description) & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
            sSQL &= ", " & .SalesOrderLineID & ", " & .PlyColourID & ", " & .CushionColourID & ", " & .Awning & ", " & .ChassisTypeID & ", " & .Active
            sSQL &= ", " & typConnection.chlHandler.UserID & ", " & typConnection.dbcConnector.Date2SQL(Now)
            sSQL &= ", " & typConnection.chlHandler.UserID & ", " & typConnection.dbcConnector.Date2SQL(Now) & ") "
        End With
        Return sSQL
    End Function

    ''' <summary>
    ''' Adds the chassis. bInTransaction runs it in the caller's open transaction, otherwise on its own.
    ''' </summary>
    Public Function InsertMFG_Chassis(ByVal typChassis As cls_MFG_Chassis, ByVal typConnection As IConnectionVars, ByVal bInTransaction As Boolean) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQL As String = GetSQL_Insert_MFG_Chassis(typChassis, typConnection)
            If bInTransaction Then
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bOK = typConnection.dbcConnector.ExecSQL(sSQL)
            End If
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

End Class
