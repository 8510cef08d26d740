' Reads values from the "WMS_BIN_LOCATION_TYPE" parameter set, which
' prmParameters.GetParamDataView supplies as a DataView. The view is held in a shared field and
' loaded on the first call to either lookup. Both lookups narrow that same view by setting its
' RowFilter and then read its first row, so each call replaces the filter the last one left.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports LANTAVIA

Public Class clsBinLocationTypeVar
    ''' <summary>
    ''' Shared by every caller. No shown code clears it once it is set, so later calls reuse the
    ''' first load.
    ''' </summary>
    Private Shared dtvData As DataView

    Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
        Try
            ' If this fails, dtvData stays Nothing, and the caller's With block raises and reports
            ' again through its own handler.
            dtvData = typConnection.prmParameters.GetParamDataView("WMS_BIN_LOCATION_TYPE", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' A value comes back only when exactly one row has the ID. For ID 4 with
    ''' ReturnTypes.TextField2, the filter is " [ID] = 4" and the result is that row's TextField2 as
    ''' text. No match, several matches, a DBNull or a ReturnTypes value not handled here all give
    ''' "".
    ''' </summary>
    Public Shared Function GetFieldValue(ByVal lID As Long, ByVal eReturnField As ReturnTypes, ByVal typConnection As IConnectionVars) As String
        Dim sValue As String = ""
        Try
            If dtvData Is Nothing Then LoadData(typConnection)

            With dtvData
                .RowFilter = " [ID] = " & lID
                If .Count = 1 Then
                    Select Case eReturnField
                        Case ReturnTypes.Description
                            sValue = .Item(0)("Description").ToString
                        Case ReturnTypes.ID
                            sValue = .Item(0)("ID").ToString
                        Case ReturnTypes.NumField1
                            sValue = .Item(0)("NumField1").ToString
                        Case ReturnTypes.NumField2
                            sValue = .Item(0)("NumField2").ToString
                        Case ReturnTypes.NumField3
                            sValue = .Item(0)("NumField3").ToString
                        Case ReturnTypes.NumField4
                            sValue = .Item(0)("NumField4").ToString
                        Case ReturnTypes.NumField5
                            sValue = .Item(0)("NumField5").ToString
                        Case ReturnTypes.FlagField1
                            sValue = .Item(0)("FlagField1").ToString
                        Case ReturnTypes.FlagField2
                            sValue = .Item(0)("FlagField2").ToString
                        Case ReturnTypes.FlagField3
                            sValue = .Item(0)("FlagField3").ToString
                        Case ReturnTypes.FlagField4
                            sValue = .Item(0)("FlagField4").ToString
                        Case ReturnTypes.FlagField5
                            sValue = .Item(0)("FlagField5").ToString
                        Case ReturnTypes.TextField1
                            sValue = .Item(0)("TextField1").ToString
                        Case ReturnTypes.TextField2
                            sValue = .Item(0)("TextField2").ToString
                        Case ReturnTypes.TextField3
                            sValue = .Item(0)("TextField3").ToString
                        Case ReturnTypes.TextField4
                            sValue = .Item(0)("TextField4").ToString
                        Case ReturnTypes.TextField5
                            sValue = .Item(0)("TextField5").ToString
                    End Select
                End If
            End With


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sValue
    End Function

    ''' <summary>
    ''' Finds the row whose NumField1 holds the numeric value of eValue, since concatenating the
    ''' enum writes its number, as in "NumField1 = 2". If several rows match, the first is used. No
    ''' match leaves the Long result at 0.
    ''' </summary>
    Public Shared Function GetID(ByVal eValue As BinLocationType, ByVal typConnection As IConnectionVars) As Long
        Try
            If dtvData Is Nothing Then LoadData(typConnection)

            With dtvData
                .RowFilter = "NumField1 = " & eValue
                If .Count > 0 Then
                    ' The ID column comes back as Object and is converted to Long on return.
                    Return .Item(0)("ID")
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function


End Class
