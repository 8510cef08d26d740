' Looks up aisles through a SQL statement stored in the grid configuration under the name
' frmBinLocationsbyAisleListbox, filtered by aisle number, warehouse or alpha aisle code.
' GetAisleByAisleCode and GetDetails both take that statement from GetAisleGridCFG and append
' their own WHERE clause, so the stored statement must not end in a WHERE of its own. GetDetails,
' the iGetDetails implementation, turns an alpha code into the numeric aisle.
Imports LANTAVIA.Enums
Imports AdvancedTextBox
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary

Public Class clsBinLocationByAisle
    Implements iGetDetails

    Public Shared Function GetAisleWhereClause(ByVal lWarehouseID As Int64, ByVal typConnection As IConnectionVars) As String
        Dim sReturn As String = ""
        Try
            ' Zero or negative IDs give an empty string, which is why callers test the ID before
            ' joining this clause with AND.
            If lWarehouseID > 0 Then
                sReturn &= "WarehouseID = " & lWarehouseID
            End If
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
    Public Shared Function GetAisleByAisleCode(ByVal iAisleCode As Integer, ByVal lWarehouseID As Int64, ByVal typConnection As IConnectionVars) As String
        Dim sReturn As String = ""
        Try
            Dim sSQL As String = GetAisleGridCFG(typConnection).SQL_Statement
            ' For example, aisle 3 in warehouse 7 gives the grid SQL followed by WHERE Aisle = 3
            ' AND WarehouseID = 7; with warehouse 0 the AND part is left off and every warehouse
            ' is searched.
            sSQL &= " WHERE Aisle = " & iAisleCode
            If lWarehouseID > 0 Then sSQL &= " AND " & GetAisleWhereClause(lWarehouseID, typConnection)
            Dim dvwAisleCodes As DataView = typConnection.dbcConnector.GetDataView(sSQL)
            If dvwAisleCodes.Count > 0 Then
                ' Returns the alpha code of the first matching row, or an empty string when none
                ' match.
                sReturn = dvwAisleCodes(0)("AlphaAisleCode")
            End If
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
    Public Shared Function GetAisleGridCFG(ByVal typConnection As IConnectionVars) As cls_SQLStatements
        Dim typReturn As New cls_SQLStatements
        Try
            ' The handler must be a CentralHandlerLibrary.Handler; otherwise the cast throws and
            ' an empty cls_SQLStatements is returned.
            typReturn = clsBinLocationByAisle.GetAisleGridCFG(CType(typConnection.chlHandler, CentralHandlerLibrary.Handler))
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
    Public Shared Function GetAisleGridCFG(ByVal chlHandler As CentralHandlerLibrary.Handler) As cls_SQLStatements
        Dim typReturn As New cls_SQLStatements
        Try
            Dim typParameters As New ManageParameters.clsManageParameters
            typParameters.CentralHandler = chlHandler

            ' Builds its own connection variables from the handler, so this overload also serves
            ' GetDetails, which receives only a handler.
            Dim typConnection As IConnectionVars = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, typParameters)

            typReturn = clsGridInfo.GetSQLStatement("WHERE Name = 'frmBinLocationsbyAisleListbox'", typConnection)

        Catch Exc As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
    Public Function GetDetails(ByRef lID As Int64, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
        Dim boolReturn As Boolean = False
        Try

            ' Val reads the leading number of sSearch1: "12abc" gives 12, and text with no leading
            ' digits gives 0, so the query asks for WarehouseID = 0.
            Dim sSQL As String = GetAisleGridCFG(chlHandler).SQL_Statement & " WHERE WarehouseID = " & CLng(Val(sSearch1))

            Dim dtvData As DataView = chlHandler.DatabaseObject.GetDataView(sSQL)
            ' The incoming sCode is the alpha code and is matched in the DataView. On a match the
            ' ByRef arguments are overwritten: sCode gets the numeric aisle, sDescription the
            ' alpha code and lID a fixed 1.
            dtvData.RowFilter = "AlphaAisleCode = " & chlHandler.DatabaseObject.Str2RowFilter(sCode)
            If dtvData.Count > 0 Then
                lID = 1
                sCode = dtvData(0)("Aisle").ToString
                sDescription = dtvData(0)("AlphaAisleCode").ToString
                boolReturn = True
            End If

        Catch Exc As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
        Return boolReturn
    End Function
End Class
