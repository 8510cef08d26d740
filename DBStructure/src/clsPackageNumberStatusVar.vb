' Maps package number status values to rows of the "PACKAGE_NUMBER_STATUS" parameter table, in
' both directions. Both lookups share one cached DataView that the first call loads through
' LoadData. Each later call reuses that view and changes its RowFilter before reading it. GetValue
' goes from the enum value, held in NumField1, to any chosen column. GetEnumValue goes from the
' row ID back to the enum.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports DBConnector
Imports CommonLibrary

Public Class clsPackageNumberStatusVar
   ''Creation of Global Variables depending on the Data in the Database
#Region "Variables"
   ''' <summary>
   ''' Shared cache for every caller; it stays Nothing until a load succeeds, so a failed load is
   ''' retried on the next lookup.
   ''' </summary>
   Private Shared _dtvView As DataView
#End Region

#Region "Methods"

   Private Shared Sub LoadData(ByVal typConnection As IConnectionVars)
      'Populate the _dtvView DataView with the data

      Try
         ' Any exception is sent to the connection's error handler, which leaves the cache Nothing
         ' so callers fall back to their defaults.
         _dtvView = typConnection.prmParameters.GetParamDataView("PACKAGE_NUMBER_STATUS", True, False)
      Catch Err As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
      End Try
   End Sub

   ''' <summary>
   ''' Based on the parameter provided the Method will provide the the value assigned to the Entry
   ''' </summary>

   Public Shared Function GetValue(ByVal eStatus As ePackageNumberStatus _
                                  , ByVal typConnection As IConnectionVars _
                                  , Optional ByVal eField As ReturnTypes = ReturnTypes.ID) As String
      Dim sReturn As String = ""
      Try
         If _dtvView Is Nothing Then
            LoadData(typConnection)
         End If

         If _dtvView Is Nothing Then
            Return ""
         End If
         ' The enum's numeric value is matched against NumField1, and the column is picked by the
         ' name of eField; for example, a status of 3 with the default gives the ID of the first
         ' row where NumField1 = 3.
         _dtvView.RowFilter = "NumField1 = " & eStatus
         If _dtvView.Count > 0 Then
            sReturn = _dtvView(0)(eField.ToString())
         End If
      Catch Err As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
      End Try
      ' Returns "" when the view could not be loaded, no row matches, or an exception was handled.
      Return sReturn

   End Function

   Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As IConnectionVars) As ePackageNumberStatus
      ' Available is the fallback when nothing loads or no row has this ID.
      Dim eReturn As ePackageNumberStatus = ePackageNumberStatus.Available
      Try
         If _dtvView Is Nothing Then
            LoadData(typConnection)
         End If

         If _dtvView Is Nothing Then
            Return eReturn
         End If

         _dtvView.RowFilter = "ID = " & lStatusID
         If _dtvView.Count > 0 Then
            eReturn = CType(_dtvView(0)("NumField1"), ePackageNumberStatus)
         End If
      Catch Err As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
      End Try
      Return eReturn

   End Function

#End Region

End Class
