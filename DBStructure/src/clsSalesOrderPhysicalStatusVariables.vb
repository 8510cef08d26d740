' Looks up sales order physical status values from the SALES_ORDER_PHYSICAL_STATUS parameter data,
' held in one shared DataView. The view is loaded by the constructor or, on first use, by any of
' the lookup methods, and is then kept in the Shared field and reused. Each lookup sets the view's
' RowFilter before reading it, so the filter left behind by one call does not change the result of
' the next. NumField1 holds the eSalesOrdPhysicalStatus value, which lets GetStatusID map an enum
' to a row ID and GetEnumValue map a row ID back to the enum.
Option Explicit On
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary.clsGlobalVariables

Public Class clsSalesOrderPhysicalStatusVariables

    ''' <summary>
    ''' Shared by all instances and calls. It stays Nothing until a load succeeds, and that Nothing
    ''' is what triggers the lazy loads in the lookups.
    ''' </summary>
    Private Shared _dtvData As DataView = Nothing

    ''' <summary>
    ''' Creating an instance only loads, or reloads, the shared view now; the lookups are Shared and
    ''' need no instance.
    ''' </summary>
    Sub New(ByVal typConnection As IConnectionVars)
        Try
            LoadData(typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    'DB Interaction

    ''' <summary>
    ''' Load Physical Status data from database
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)

        Try
            ' Load data
            _dtvData = typConnection.prmParameters.GetParamDataView("SALES_ORDER_PHYSICAL_STATUS", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


    'Get Procedures

    ''' <summary>
    ''' Gets the physical status for the status ID passed or empty string 
    ''' </summary>
    ''' <param name="lStatusID">ID of status</param>
    ''' <param name="eReturnField">Index of the field to be returned</param>
    ''' <param name="typConnection"></param>
    ''' <returns>String containing requested field</returns>
    ''' <remarks></remarks>
    Public Shared Function GetStatus(ByVal lStatusID As Long, ByVal eReturnField As ReturnTypes, ByVal typConnection As IConnectionVars) As String

        GetStatus = ""

        Try
            ' If loading still fails, _dtvData stays Nothing and the access below throws; the
            ' Catch reports it and the empty string is returned.
            If _dtvData Is Nothing Then LoadData(typConnection)

            ' A field is returned only when exactly one row has the given ID. No match, duplicate
            ' IDs or an unlisted eReturnField all leave the empty string.
            With _dtvData
                ' Set filter for group
                .RowFilter = " [ID] = " & lStatusID

                ' Check there is one result
                If .Count = 1 Then
                    ' Return requested field
                    Select Case eReturnField
                        Case ReturnTypes.Description
                            GetStatus = .Item(0)("Description").ToString
                        Case ReturnTypes.ID
                            GetStatus = .Item(0)("ID").ToString
                        Case ReturnTypes.NumField1
                            GetStatus = .Item(0)("NumField1").ToString
                        Case ReturnTypes.NumField2
                            GetStatus = .Item(0)("NumField2").ToString
                        Case ReturnTypes.NumField3
                            GetStatus = .Item(0)("NumField3").ToString
                        Case ReturnTypes.NumField4
                            GetStatus = .Item(0)("NumField4").ToString
                        Case ReturnTypes.NumField5
                            GetStatus = .Item(0)("NumField5").ToString
                        Case ReturnTypes.FlagField1
                            GetStatus = .Item(0)("FlagField1").ToString
                        Case ReturnTypes.FlagField2
                            GetStatus = .Item(0)("FlagField2").ToString
                        Case ReturnTypes.FlagField3
                            GetStatus = .Item(0)("FlagField3").ToString
                        Case ReturnTypes.FlagField4
                            GetStatus = .Item(0)("FlagField4").ToString
                        Case ReturnTypes.FlagField5
                            GetStatus = .Item(0)("FlagField5").ToString
                        Case ReturnTypes.TextField1
                            GetStatus = .Item(0)("TextField1").ToString
                        Case ReturnTypes.TextField2
                            GetStatus = .Item(0)("TextField2").ToString
                        Case ReturnTypes.TextField3
                            GetStatus = .Item(0)("TextField3").ToString
                        Case ReturnTypes.TextField4
                            GetStatus = .Item(0)("TextField4").ToString
                        Case ReturnTypes.TextField5
                            GetStatus = .Item(0)("TextField5").ToString
                        Case Else
                            ' Do nothing
                    End Select
                End If

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Gets the StatusID for the status name (ID) passed
    ''' </summary>
    ''' <param name="eStatus">ID of status</param>
    ''' <param name="typConnection"></param>
    ''' <returns>ID of the matching status, 0 if not found</returns>
    ''' <remarks></remarks>
    Public Shared Function GetStatusID(ByVal eStatus As eSalesOrdPhysicalStatus, ByVal typConnection As IConnectionVars) As Long
        ' Nothing converts to 0 for a Long, so 0 is the result when no row matches or an error
        ' occurs.
        GetStatusID = Nothing

        Try
            If _dtvData Is Nothing Then LoadData(typConnection)
            ' Filters on the enum's numeric value in NumField1. If several rows share that value,
            ' the first row in the view's order supplies the ID.
            _dtvData.RowFilter = "NumField1 = " & eStatus
            If _dtvData.Count > 0 Then
                GetStatusID = CLng(_dtvData(0)("ID"))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As IConnectionVars) As eSalesOrdPhysicalStatus

        GetEnumValue = eSalesOrdPhysicalStatus.Unknown

        Try

            If _dtvData Is Nothing Then LoadData(typConnection)
            ' Covers the case where loading failed, so the function returns Unknown instead of
            ' throwing.
            If _dtvData Is Nothing Then Exit Function

            _dtvData.RowFilter = "ID = " & lStatusID
            If _dtvData.Count > 0 Then
                ' Converts the stored NumField1 integer back to the enum, so a number that matches
                ' no enum member comes back as that raw value.
                GetEnumValue = CInt(_dtvData.Item(0)("NumField1"))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


End Class
