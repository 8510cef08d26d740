' Answers lookups about sales order types from one DataView of the SALES_ORDER_TYPE parameter set,
' fetched through prmParameters and kept in a shared field for all later calls. Every public
' method loads the view if it is still Nothing, sets the view's RowFilter, and then reads the
' first visible row. Because the filter is shared state, each call overwrites the filter left by
' the previous call. A view that failed to load stays Nothing and is retried on the next call.
' Errors are reported through chlHandler, and the method then returns its default result.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports System.Reflection
Imports LANTAVIA.Connector

Public Class clsSalesOrderTypeVar

    ''' <summary>
    ''' Shared by every method and caller; it stays Nothing until a load succeeds.
    ''' </summary>
    Private Shared _dtvView As DataView

    ''' <summary>
    ''' If loading throws, the error is reported and the field keeps its old value, so the callers'
    ''' second Nothing check returns their default.
    ''' </summary>
    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)

        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("SALES_ORDER_TYPE", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Shared Function GetDefaultID(ByVal typConnection As IConnectionVars) As Long

        Dim lDefaultID As Long = 0

        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return 0

            ' FlagField1 = 1 marks the default type; if several rows carry it, the first in view
            ' order wins. The ID text is converted implicitly to Long.
            _dtvView.RowFilter = "FlagField1 = 1"

            If _dtvView.Count > 0 Then
                lDefaultID = _dtvView(0)("ID").ToString
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lDefaultID

    End Function

    Public Shared Function GetDefaultIDCounterSales(ByVal typConnection As IConnectionVars) As Long

        Dim lDefaultID As Long = 0

        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return 0

            ' Same as GetDefaultID, but keyed on FlagField4.
            _dtvView.RowFilter = "FlagField4 = 1"

            If _dtvView.Count > 0 Then
                lDefaultID = _dtvView(0)("ID").ToString
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lDefaultID

    End Function

    Public Shared Function GetID(ByVal typConnection As IConnectionVars, ByVal sCode As String) As Long

        Dim lID As Long = 0

        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return 0

            ' The code goes through the connector's Str2RowFilter before it is placed in the
            ' filter, unlike the ID filters below, which concatenate lID as given.
            _dtvView.RowFilter = "Code = " & typConnection.dbcConnector.Str2RowFilter(sCode)

            If _dtvView.Count > 0 Then
                lID = _dtvView(0)("ID").ToString
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lID

    End Function

    Public Shared Function GetCode(ByVal typConnection As IConnectionVars, ByVal lID As String) As String

        Dim sCode As String = ""

        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            ' In this String function, Return 0 gives the text "0", not the empty default.
            If _dtvView Is Nothing Then Return 0

            ' lID arrives as a string and goes into the filter unquoted, as in "ID = 5".
            _dtvView.RowFilter = "ID = " & lID

            If _dtvView.Count > 0 Then
                sCode = _dtvView(0)("Code").ToString
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sCode

    End Function

    Public Shared Function UniqueChassisOrderType(ByVal typConnection As IConnectionVars, ByVal lID As String) As Boolean

        Dim bIsUniqueChassisOrderType As Boolean = False

        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return False

            _dtvView.RowFilter = "ID = " & lID

            If _dtvView.Count > 0 Then
                ' The flag is compared as text, so only a value whose ToString is exactly "1"
                ' counts; an unknown ID gives False.
                If _dtvView(0)("FlagField5").ToString = "1" Then bIsUniqueChassisOrderType = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsUniqueChassisOrderType

    End Function

    Public Shared Function MakeToOrderOrderType(ByVal typConnection As IConnectionVars, ByVal lID As String) As Boolean

        Dim bIsMakeToOrderOrderType As Boolean = False

        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return False

            _dtvView.RowFilter = "ID = " & lID

            If _dtvView.Count > 0 Then
                ' Same check as UniqueChassisOrderType, on FlagField2.
                If _dtvView(0)("FlagField2").ToString = "1" Then bIsMakeToOrderOrderType = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsMakeToOrderOrderType

    End Function

    Public Shared Function MatchingProductSalesOrderType(ByVal typConnection As IConnectionVars, ByVal lID As String) As Boolean

        Dim bIsMatchingProductSalesOrderType As Boolean = False

        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return False

            _dtvView.RowFilter = "ID = " & lID

            If _dtvView.Count > 0 Then
                ' Same check again, on FlagField3.
                If _dtvView(0)("FlagField3").ToString = "1" Then bIsMatchingProductSalesOrderType = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsMatchingProductSalesOrderType

    End Function

End Class
