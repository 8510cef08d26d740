' Maps rows of the FMS_InvoiceSublines table to cls_FMS_InvoiceSublines objects and back by
' building SQL text. On the read side, GetFMS_InvoiceSublines and GetInvoiceSubLines build a
' SELECT with GetSQL_FMS_InvoiceSublines, fetch a DataSet through
' typConnection.dbcConnector.GetDataSet, and pass rows to Populate_FMS_InvoiceSublines. On the
' write side, UpdateFMS_InvoiceSublines and InsertFMS_InvoiceSublines get a statement from the
' matching GetSQL_ builder and run it with ExecSQL. Every method is Shared, keeps no state of its
' own and catches exceptions, passing them to typConnection.chlHandler.Err_Handler. Callers
' therefore receive a default object, an empty array, False or a substitute statement.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports System.Globalization

Public Class InvoiceSubline

#Region " NEW "

    '<history>
    ' Created()    18/10/05    BOSO 1.25
    ' Tag  01      29/02/24    06. [Optional] Echanges multisites sur 6 tables
    ' Modified()    09/10/24    Entities migration
    '</history>
    Public Shared Function Populate_FMS_InvoiceSublines(ByVal dtsDataset As DataSet, _
                                                        ByVal typConnection As IConnectionVars, _
                                                        Optional ByVal lRow As Long = 0) _
                                                        As cls_FMS_InvoiceSublines
    ' The object is created before the Try so that something is always returned. When the DataSet
    ' is empty or reports an error, it keeps whatever values a new cls_FMS_InvoiceSublines starts
    ' with.
    Dim typFMS_InvoiceSublines As New cls_FMS_InvoiceSublines
    Dim rowsTemp As DataRow
    
    Try
      ' DatasetIsEmpty gives a three-way answer. Only IsFalse_0 reads data; IsTrue_1 falls through
      ' with nothing to do, so an empty result yields the untouched new object.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)    'Tag01
        Case TrueFalseErrorType.IsTrue_1
        Case TrueFalseErrorType.IsFalse_0
          ' Only the first table is read. lRow is a Long but the Rows index is Integer, so CInt is
          ' needed; a value beyond Integer range, or a row past the end (for example lRow = 3 with
          ' three rows), throws and lands in the Catch below. lRow = 2 reads the third row.
          rowsTemp = dtsDataset.Tables(0).Rows(CInt(lRow))
            With typFMS_InvoiceSublines
                  ' Numeric columns use CLng or CDbl, which throw on DBNull. The Catch then
                  ' returns the object with only the fields assigned before the failing column.
                  ' Text columns use ToString, so a DBNull there becomes an empty string instead
                  ' of failing.
                  .ID = CLng(rowsTemp.Item("ID"))
                  .InvoiceLineID = CLng(rowsTemp.Item("InvoiceLineID"))
                  .LineID = CLng(rowsTemp.Item("LineID"))
                  .TextField1 = rowsTemp.Item("TextField1").ToString()
                  .TextField2 = rowsTemp.Item("TextField2").ToString()
                  .TextField3 = rowsTemp.Item("TextField3").ToString()
                  .TextField4 = rowsTemp.Item("TextField4").ToString()
                  .TextField5 = rowsTemp.Item("TextField5").ToString()
                  .NumField1 = CDbl(rowsTemp.Item("NumField1"))
                  .NumField2 = CDbl(rowsTemp.Item("NumField2"))
                  .NumField3 = CDbl(rowsTemp.Item("NumField3"))
                  .NumField4 = CDbl(rowsTemp.Item("NumField4"))
                  .NumField5 = CDbl(rowsTemp.Item("NumField5"))
                  .NumField6 = CDbl(rowsTemp.Item("NumField6"))
                  .NumField7 = CDbl(rowsTemp.Item("NumField7"))
                  ' DocumentLineID is converted with CDbl like the Num fields, matching the way
                  ' the insert builder writes it back with Convert.ToString.
                  .DocumentLineID = CDbl(rowsTemp.Item("DocumentLineID"))

            End With
          
        ' The connector keeps its own last exception; GetErrorException hands it to the handler,
        ' because no .NET exception was thrown here.
        Case TrueFalseErrorType.IsError_Minus1        'Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                               typConnection.dbcConnector.GetErrorException, _
                                               MsgBoxStyle.Critical)
      End Select
    Catch Exception As Exception
      ' Any conversion or indexing failure ends up here, and the partly filled object is still
      ' returned below.
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exception, MsgBoxStyle.Critical)
    End Try
    Return typFMS_InvoiceSublines
  End Function

#End Region 'History

#Region " EDIT, DELETE INSERT "

    ' <history>
    ' Date        Description
    ' 15/10/12    Created.
    '</history>
    Public Shared Function UpdateFMS_InvoiceSublines(ByVal typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, ByVal typConnection As IConnectionVars) As Boolean
        ' Stays False unless ExecSQL reports success, so both the failed-execution branch and the
        ' Catch return False.
        Dim bReturn As Boolean = False
        Try
            Dim sSQLCommand As String = ""
            ' The statement rewrites every column except ID and targets the row whose [ID] equals
            ' the object's ID.
            sSQLCommand = GetSQL_Update_FMS_InvoiceSublines(typFMS_InvoiceSublines, typConnection)
            ' On False, the connector's stored exception is reported rather than thrown, and the
            ' caller only sees the Boolean result.
            If typConnection.dbcConnector.ExecSQL(sSQLCommand) Then
                ' Return true if sql command successful
                bReturn = True
            Else
                'Print an error message
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
            End If
        Catch Exception As Exception
            ' Exceptions from building or executing the statement are reported here, and the
            ' method still returns False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exception, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ' <history>
    ' Date            Description
    ' 15/10/12        Created.
    '</history>
  Public Shared Function InsertFMS_InvoiceSublines(ByVal typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, ByVal typConnection As IConnectionVars) As Boolean
    Dim bReturn As Boolean = False
    Try
      Dim sSQLCommand As String = ""
      ' The INSERT has no [ID] column, so the object's ID is neither written nor refreshed after
      ' the insert.
      sSQLCommand = GetSQL_Insert_FMS_InvoiceSublines(typFMS_InvoiceSublines, typConnection)
      If typConnection.dbcConnector.ExecSQL(sSQLCommand) Then
        ' Return true if sql command successful
        bReturn = True
      Else
        'Print an error message
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                           typConnection.dbcConnector.GetErrorException, _
                           MsgBoxStyle.Critical)
      End If
    Catch Exception As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exception, MsgBoxStyle.Critical)
    End Try
    Return bReturn
    End Function


    ' <history>
    ' Date        Description
    ' 15/10/12     Created.
    '</history>
  Public Shared Function GetSQL_Insert_FMS_InvoiceSublines(ByVal typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, ByVal typConnection As IConnectionVars) As String
    ' If an exception occurs, the string is replaced in the Catch rather than returned half built.
    Dim sSql As String = ""
    Try
            With typFMS_InvoiceSublines
                ' The column list and the VALUES list must stay in the same order. Each holds 15
                ' entries: InvoiceLineID, LineID, TextField1 to TextField5, NumField1 to
                ' NumField7, DocumentLineID.
                sSql = " INSERT INTO [FMS_InvoiceSublines] "
                sSql &= " ( "
                sSql &= "  [InvoiceLineID] "
                sSql &= ", [LineID] "
                sSql &= ", [TextField1] "
                sSql &= ", [TextField2] "
                sSql &= ", [TextField3] "
                sSql &= ", [TextField4] "
                sSql &= ", [TextField5] "
                sSql &= ", [NumField1] "
                sSql &= ", [NumField2] "
                sSql &= ", [NumField3] "
                sSql &= ", [NumField4] "
                sSql &= ", [NumField5] "
                sSql &= ", [NumField6] "
                sSql &= ", [NumField7] "
                sSql &= ", [DocumentLineID] "
                sSql &= " ) "
                sSql &= " VALUES "
                sSql &= " ( "
                ' The two integer keys are concatenated directly; integer text contains no decimal
                ' separator, so culture does not matter for them.
                sSql &= "  " & .InvoiceLineID
                sSql &= ", " & .LineID
                ' Str2SQL from the connector turns each text value into the literal placed in the
                ' statement.
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.TextField1)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.TextField2)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.TextField3)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.TextField4)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.TextField5)
                ' InvariantCulture forces a '.' decimal separator. 1234.5 becomes "1234.5" even
                ' under a culture that would write "1234,5", which would otherwise add an extra
                ' comma and shift every later value in the list.
                sSql &= ", " & Convert.ToString(.NumField1, CultureInfo.InvariantCulture)
                sSql &= ", " & Convert.ToString(.NumField2, CultureInfo.InvariantCulture)
                sSql &= ", " & Convert.ToString(.NumField3, CultureInfo.InvariantCulture)
                sSql &= ", " & Convert.ToString(.NumField4, CultureInfo.InvariantCulture)
                sSql &= ", " & Convert.ToString(.NumField5, CultureInfo.InvariantCulture)
                sSql &= ", " & Convert.ToString(.NumField6, CultureInfo.InvariantCulture)
                sSql &= ", " & Convert.ToString(.NumField7, CultureInfo.InvariantCulture)
                sSql &= ", " & Convert.ToString(.DocumentLineID, CultureInfo.InvariantCulture)
                sSql &= " ) "


            End With

    Catch Exception As Exception
      ' On failure the method returns a call to LogCriticalError with the method name. From this
      ' method that is "EXEC LogCriticalError 'GetSQL_Insert_FMS_InvoiceSublines'", so a caller
      ' that executes the result runs this statement instead of a partial INSERT.
      sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exception, MsgBoxStyle.Critical)
    End Try
    Return sSql
  End Function


    ' <history>
    ' Date        Description
    ' 15/10/12     Created.
    '</history>
    Public Shared Function GetSQL_Update_FMS_InvoiceSublines(ByVal typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, _
                                       ByVal typConnection As IConnectionVars) As String
    Dim sSql As String = ""
    Try
        With typFMS_InvoiceSublines
            ' Every assignment except the last ends in ", ", so the final column must be added
            ' without a trailing comma before WHERE.
            sSql = " UPDATE [FMS_InvoiceSublines] "
            sSql &= " SET "
            sSql &= " [InvoiceLineID] = " & .InvoiceLineID & ", "
            sSql &= " [LineID] = " & .LineID & ", "
            sSql &= " [TextField1] = " & typConnection.dbcConnector.Str2SQL(.TextField1) & ", "
            sSql &= " [TextField2] = " & typConnection.dbcConnector.Str2SQL(.TextField2) & ", "
            sSql &= " [TextField3] = " & typConnection.dbcConnector.Str2SQL(.TextField3) & ", "
            sSql &= " [TextField4] = " & typConnection.dbcConnector.Str2SQL(.TextField4) & ", "
            sSql &= " [TextField5] = " & typConnection.dbcConnector.Str2SQL(.TextField5) & ", "
            sSql &= " [NumField1] = " & Convert.ToString(.NumField1, CultureInfo.InvariantCulture) & ", "
            sSql &= " [NumField2] = " & Convert.ToString(.NumField2, CultureInfo.InvariantCulture) & ", "
            sSql &= " [NumField3] = " & Convert.ToString(.NumField3, CultureInfo.InvariantCulture) & ", "
            sSql &= " [NumField4] = " & Convert.ToString(.NumField4, CultureInfo.InvariantCulture) & ", "
            sSql &= " [NumField5] = " & Convert.ToString(.NumField5, CultureInfo.InvariantCulture) & ", "
            sSql &= " [NumField6] = " & Convert.ToString(.NumField6, CultureInfo.InvariantCulture) & ", "
            sSql &= " [NumField7] = " & Convert.ToString(.NumField7, CultureInfo.InvariantCulture) & ", "
            sSql &= " [DocumentLineID] = " & .DocumentLineID & " "

            ' The row is chosen only by [ID]. An object whose ID was never set from the database
            ' carries the new object's starting value and updates whatever row, if any, has that
            ' ID.
            sSql &= " WHERE "
            sSql &= " [ID] "
            sSql &= " = "
            sSql &= .ID

        End With

    Catch Exception As Exception
      ' This gives the same substitute statement as in the insert builder, carrying this method's
      ' name.
      sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exception, MsgBoxStyle.Critical)
    End Try
    Return sSql
  End Function


    ' <history>
    ' Date        Description
    ' 15/10/12     Created.
    '</history>
    Public Shared Function GetSQL_Update_FMS_InvoiceSublines_NonML(ByVal typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, _
                                       ByVal typConnection As IConnectionVars) As String
        ' This variant updates the two keys and NumField1 to NumField7 only, leaving TextField1 to
        ' TextField5 and DocumentLineID as stored. It is not called by the other methods here.
        Dim sSql As String = ""
        Try
            With typFMS_InvoiceSublines
                sSql = " UPDATE [FMS_InvoiceSublines] "
                sSql &= " SET "
                sSql &= " [InvoiceLineID] = " & .InvoiceLineID & ", "
                sSql &= " [LineID] = " & .LineID & ", "
                sSql &= " [NumField1] = " & Convert.ToString(.NumField1, CultureInfo.InvariantCulture) & ", "
                sSql &= " [NumField2] = " & Convert.ToString(.NumField2, CultureInfo.InvariantCulture) & ", "
                sSql &= " [NumField3] = " & Convert.ToString(.NumField3, CultureInfo.InvariantCulture) & ", "
                sSql &= " [NumField4] = " & Convert.ToString(.NumField4, CultureInfo.InvariantCulture) & ", "
                sSql &= " [NumField5] = " & Convert.ToString(.NumField5, CultureInfo.InvariantCulture) & ", "
                sSql &= " [NumField6] = " & Convert.ToString(.NumField6, CultureInfo.InvariantCulture) & ", "
                ' NumField7 is the last assignment, so it has no comma before the WHERE clause.
                sSql &= " [NumField7] = " & Convert.ToString(.NumField7, CultureInfo.InvariantCulture) & " "

                sSql &= " WHERE "
                sSql &= " [ID] "
                sSql &= " = "
                ' The numeric ID is concatenated onto the WHERE clause.
                sSql &= .ID

            End With

        Catch Exception As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exception, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ' <history>
    ' Date        Description
    ' 15/10/12     Created.
    '</history>
    Public Shared Function GetSQL_Delete_FMS_InvoiceSublines(ByVal typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, ByVal typConnection As IConnectionVars) As String
        Dim sSql As String = ""
        Try
            ' The method only builds the DELETE text for the row with the object's ID; nothing
            ' here executes it.
            sSql = " DELETE [FMS_InvoiceSublines] "
            sSql &= " WHERE "
            sSql &= " [ID] = " & typFMS_InvoiceSublines.ID
        Catch Exception As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exception, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

#End Region  'Edit Delete Insert

#Region " GET "

    ' <history>
    ' Date        Description
    ' 25/11/12    Created.
    '</history>
    Public Shared Function GetSQL_FMS_InvoiceSublines(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        ' The selected names must match the names Populate_FMS_InvoiceSublines reads with Item().
        ' Reading is by name, so column order does not matter there.
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [InvoiceLineID] "
            sSQL &= ", [LineID] "
            sSQL &= ", [TextField1] "
            sSQL &= ", [TextField2] "
            sSQL &= ", [TextField3] "
            sSQL &= ", [TextField4] "
            sSQL &= ", [TextField5] "
            sSQL &= ", [NumField1] "
            sSQL &= ", [NumField2] "
            sSQL &= ", [NumField3] "
            sSQL &= ", [NumField4] "
            sSQL &= ", [NumField5] "
            sSQL &= ", [NumField6] "
            sSQL &= ", [NumField7] "
            sSQL &= ", [DocumentLineID] " & vbCrLf

            sSQL &= " FROM [FMS_InvoiceSublines] "
            ' sCondition is appended verbatim after the table name, so it must bring its own
            ' leading space and keyword, such as " WHERE [ID] = 5". The default empty string
            ' selects every row.
            sSQL &= sCondition

        Catch Exception As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exception, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    'Get Table fields as a string
    Public Shared Function GetSQL_TableFields(ByVal typConnection As IConnectionVars) As String
        ' The list starts at [LineID] without a leading comma, so it can follow SELECT directly.
        ' It leaves out [ID] and [InvoiceLineID], and each entry ends with a line break.
        Dim sSQL As String = ""
        Try
            sSQL &= " [LineID] " & vbCrLf
            sSQL &= ", [TextField1] " & vbCrLf
            sSQL &= ", [TextField2] " & vbCrLf
            sSQL &= ", [TextField3] " & vbCrLf
            sSQL &= ", [TextField4] " & vbCrLf
            sSQL &= ", [TextField5] " & vbCrLf
            sSQL &= ", [NumField1] " & vbCrLf
            sSQL &= ", [NumField2] " & vbCrLf
            sSQL &= ", [NumField3] " & vbCrLf
            sSQL &= ", [NumField4] " & vbCrLf
            sSQL &= ", [NumField5] " & vbCrLf
            sSQL &= ", [NumField6] " & vbCrLf
            sSQL &= ", [NumField7] " & vbCrLf
            sSQL &= ", [DocumentLineID] " & vbCrLf
            ' [NumField8] appears only in this list, not in the SELECT, INSERT or UPDATE builders
            ' above.
            sSQL &= ", [NumField8] " & vbCrLf

        Catch Exception As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exception, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


    ' <history>
    ' Date        Description
    ' 01/10/12     Created.
    '</history>
    Public Shared Function GetFMS_InvoiceSublines(ByVal lFMS_InvoiceSublinesID As Long, _
                                      ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceSublines
        ' This overload turns an ID into a search clause and delegates to the String overload.
        ' With ID 42, the clause is " WHERE [ID] = 42". The argument is a String, so overload
        ' resolution picks the other version rather than recursing.
        Dim typFMS_InvoiceSublines As New cls_FMS_InvoiceSublines
        Try
            ' Use Common Get Function
            typFMS_InvoiceSublines = GetFMS_InvoiceSublines(" WHERE [ID] = " & lFMS_InvoiceSublinesID, _
                                                        typConnection)
        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exception, MsgBoxStyle.Critical)
        End Try
        Return typFMS_InvoiceSublines
    End Function

    ' <history>
    ' Date        Description
    ' 10/10/12     Created.
    '</history>
    Public Shared Function GetFMS_InvoiceSublines(ByVal sSearchClause As String, _
                                      ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceSublines
        ' This is returned unchanged if building or fetching fails before Populate runs.
        Dim typFMS_InvoiceSublines As New cls_FMS_InvoiceSublines
        Try
            Dim sSQLCommand As String = ""
            sSQLCommand = GetSQL_FMS_InvoiceSublines(typConnection, sSearchClause)
            ' Only row 0 is mapped. If the clause matches several rows the rest are ignored, and
            ' if it matches none the new object from Populate is returned.
            typFMS_InvoiceSublines = Populate_FMS_InvoiceSublines(typConnection.dbcConnector.GetDataSet(sSQLCommand), typConnection, 0)
        Catch Exception As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exception, MsgBoxStyle.Critical)
        End Try
        Return typFMS_InvoiceSublines
    End Function

    ' <history>
    ' Date         Description
    ' 10/10/12     Created.
    ' Modified()    09/10/24    Entities migration
    '</history>
    Public Shared Function GetInvoiceSubLines(ByVal lInvoiceLineID As Long, _
                                                   ByVal typConnection As IConnectionVars) As cls_FMS_InvoiceSublines()
        
        ' The bounds (-1) create a zero-length array. That is what the caller gets when no
        ' sublines match, when the connector reports an error, or when an exception occurs before
        ' the loop.
        Dim typFMS_SubLines(-1) As cls_FMS_InvoiceSublines
      
        Try
            Dim sSQLCommand As String = ""
            sSQLCommand = GetSQL_FMS_InvoiceSublines(typConnection, " WHERE [InvoiceLineID] = " & lInvoiceLineID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQLCommand)
            ' The IsTrue_1 case has no branch, so an empty result simply leaves the array empty.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.IsFalse_0
                    For i As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        ' The array grows by one slot per row, copying its contents each pass.
                        ' After three rows its Length is 3, and the new slot is always Length - 1.
                        ReDim Preserve typFMS_SubLines(typFMS_SubLines.Length)
                        ' Populate re-checks the same DataSet on each call and maps row i. A row
                        ' that fails conversion still fills its slot with a partly populated
                        ' object, and the loop continues.
                        typFMS_SubLines( _
                        typFMS_SubLines.Length - 1) = Populate_FMS_InvoiceSublines( _
                        dtsDataset, typConnection, i)
                    Next
                Case TrueFalseErrorType.IsError_Minus1   'Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                                         typConnection.dbcConnector.GetErrorException, _
                                                                         MsgBoxStyle.Critical)
            End Select
        Catch Exception As Exception
            ' Populate catches its own exceptions, so anything reaching here comes from building
            ' the query or fetching the DataSet. The array is returned as it stands.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exception, MsgBoxStyle.Critical)
        End Try
        Return typFMS_SubLines
    End Function

#End Region  'GET

End Class
