' Loads, saves and builds SQL text for a driver's document rows in TMS_DriverDocument. Reads go
' from GetTMS_DriverDocument through GetSQL_TMS_DriverDocument and the connector's GetDataView
' into Populate_TMS_DriverDocument, which fills one cls_TMS_DriverDocument from one row. Saving
' replaces a driver's document set as a whole: every row with the driver's ID is deleted first,
' then each document in the driver's list is inserted. Errors are passed to
' typConnection.chlHandler.Err_Handler and are never rethrown, so callers get a blank object,
' False, or a logging statement instead of an exception.
Imports LANTAVIA.Enums
Imports System.Data.SqlClient
Imports LANTAVIA.Entities
Imports LANTAVIA.DTC.Interfaces

Public Class clsDriverDocument

  ''' <summary>
  ''' Copies row lRow of the view into a new object. A missing view or table is reported with the
  ''' connector's stored error. An lRow past the end returns the blank object with no report: with 2
  ''' rows, lRow = 2 fails the 2 &gt; 2 test.
  ''' </summary>
  Public Shared Function Populate_TMS_DriverDocument(ByVal dtvView As DataView, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_DriverDocument
    Dim typtms_driverdoc As New cls_TMS_DriverDocument

    Try
      If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      ElseIf dtvView.Count > lRow Then
        ' lRow is a Long but the view indexer takes an Integer, so CInt throws OverflowException
        ' above Integer.MaxValue, and the Catch below reports it.
        With dtvView(CInt(lRow))
          ' CLng on a DBNull ID, DriverID or AddedByID throws. The Catch then returns the object
          ' filled only up to the failing column.
          typtms_driverdoc.ID = CLng(.Item("ID"))
          typtms_driverdoc.FileName = .Item("FileName").ToString
          typtms_driverdoc.DriverID = CLng(.Item("DriverID"))
          typtms_driverdoc.DisplayFileName = .Item("DisplayFileName").ToString

          ' WhenAdded is the only column checked for DBNull. A null date leaves the property at
          ' its default value.
          If Not IsDBNull(.Item("WhenAdded")) Then typtms_driverdoc.WhenAdded = CDate(.Item("WhenAdded"))

          typtms_driverdoc.AddedByID = CLng(.Item("AddedByID"))

        End With
      End If
    Catch objException As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try

    Return typtms_driverdoc
  End Function

  ''' <summary>
  ''' Replaces all of the driver's stored documents with typDriver.DriverDocuments. It returns True
  ''' only if the delete and every insert succeed. With an empty list, the result is that of the
  ''' delete alone.
  ''' </summary>
  Public Shared Function SaveDriverDocuments(typDriver As cls_TMS_Driver, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    Try
      Dim iCount As Integer
      Dim bExecOK As Boolean
      Dim sSQL As String = ""

      ' The delete covers the driver's whole document set, not single documents. Documents removed
      ' from the list in memory therefore disappear from the table as well.
      sSQL = GetSQL_Delete_TMS_DriverDocument(typDriver.ID, typConnection)

      bExecOK = typConnection.dbcConnector.ExecTransaction(sSQL)
      ' If the delete fails, no insert is attempted and False is returned.
      If bExecOK Then
        For iCount = 0 To typDriver.DriverDocuments.Count - 1
          ' The caller's document objects are changed in place. Each one takes the driver's ID, so
          ' documents built before the driver had an ID are linked correctly.
          typDriver.DriverDocuments(iCount).DriverID = typDriver.ID

          sSQL = GetSQL_Insert_TMS_DriverDocument(typDriver.DriverDocuments(iCount), typConnection)
          bExecOK = typConnection.dbcConnector.ExecTransaction(sSQL)
          ' The delete and each insert are separate ExecTransaction calls. A failing insert stops
          ' the loop, but the delete and any earlier inserts have already been issued.
          If bExecOK = False Then Exit For
        Next
      End If
      Return (bExecOK)
    Catch objException As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Leaves ID out of the column list, so the table itself must supply it. Text values go through
  ''' Str2SQL, the date through Date2SQL, and IDs are written with CStr.
  ''' </summary>
  Public Shared Function GetSQL_Insert_TMS_DriverDocument(ByVal typTMS_DriverDocument As cls_TMS_DriverDocument, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typTMS_DriverDocument
        sSQL = " INSERT INTO [TMS_DriverDocument] "
        sSQL &= " ( "
        sSQL &= "  [FileName] "
        sSQL &= ", [DriverID] "
        sSQL &= ", [DisplayFileName] "
        sSQL &= ", [WhenAdded] "
        sSQL &= ", [AddedByID] "
        sSQL &= " ) "
        sSQL &= " VALUES "
        sSQL &= " ( "
        sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.FileName)
        sSQL &= ", " & CStr(.DriverID)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DisplayFileName)
        sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.WhenAdded)
        sSQL &= ", " & CStr(.AddedByID)
        sSQL &= " ) "
      End With
    Catch objException As Exception : sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  Public Shared Function GetSQL_Update_TMS_DriverDocument(ByVal typTMS_DriverDocument As cls_TMS_DriverDocument, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typTMS_DriverDocument
        ' Matches on ID and rewrites every column, DriverID included, so the update can move a
        ' document to another driver.
        sSQL = " UPDATE [TMS_DriverDocument] "
        sSQL &= " SET "
        sSQL &= "  [FileName] = " & typConnection.dbcConnector.Str2SQL(.FileName)
        sSQL &= ", [DriverID] = " & CStr(.DriverID)
        sSQL &= ", [DisplayFileName] = " & typConnection.dbcConnector.Str2SQL(.DisplayFileName)
        sSQL &= ", [WhenAdded] = " & typConnection.dbcConnector.Date2SQL(.WhenAdded)
        sSQL &= ", [AddedByID] = " & CStr(.AddedByID)
        sSQL &= " WHERE "
        sSQL &= " [ID] "
        sSQL &= " = "
        sSQL &= CStr(.ID)
      End With
    Catch objException As Exception : sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  Public Shared Function GetSQL_Delete_TMS_DriverDocument(lDriverID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      ' Removes every document of the given driver, not one document. SaveDriverDocuments depends
      ' on this to clear the set before reinserting.
      sSQL = " DELETE [TMS_DriverDocument] "
      sSQL &= " WHERE "
      sSQL &= " [DriverID] = " & CStr(lDriverID)
    Catch objException As Exception : sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  Public Shared Function GetSQL_TMS_DriverDocument(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " SELECT "
      sSQL &= "  [ID] "
      sSQL &= ", [FileName] "
      sSQL &= ", [DriverID] "
      sSQL &= ", [DisplayFileName] "
      sSQL &= ", [WhenAdded] "
      sSQL &= ", [AddedByID] "
      sSQL &= " FROM [TMS_DriverDocument] "
      ' sCondition is appended straight after the FROM clause, so it must begin with a space and a
      ' keyword. For example, " WHERE [ID] = 5" yields "... FROM [TMS_DriverDocument]  WHERE [ID]
      ' = 5".
      sSQL &= sCondition
    Catch objException As Exception : sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' This overload is chosen when a Long is passed. It turns the ID into a clause: 42 becomes "
  ''' WHERE [ID] = 42", which goes to the String overload below.
  ''' </summary>
  Public Shared Function GetTMS_DriverDocument(ByVal lTMS_DriverDocumentID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TMS_DriverDocument
    Dim typTMS_DriverDocument As New cls_TMS_DriverDocument
    Try
      typTMS_DriverDocument = GetTMS_DriverDocument(" WHERE [ID] = " & CStr(lTMS_DriverDocumentID), typConnection)
    Catch objException As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    Return typTMS_DriverDocument
  End Function

  Public Shared Function GetTMS_DriverDocument(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TMS_DriverDocument
    Dim typTMS_DriverDocument As New cls_TMS_DriverDocument
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_TMS_DriverDocument(sSearchClause, typConnection)
      ' Only row 0 of the result is read. If the clause matches nothing, the caller gets a blank
      ' object with no error reported.
      typTMS_DriverDocument = Populate_TMS_DriverDocument(typConnection.dbcConnector.GetDataView(sSQL), typConnection, 0)
    Catch objException As Exception : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objException, MsgBoxStyle.Critical)
    End Try
    Return typTMS_DriverDocument
  End Function

End Class
