' Converts rows of the FMS_InvoiceSublines table into cls_FMS_InvoiceSublines objects and builds
' the SQL text to select, insert, update and delete them. Reads flow from GetFMS_InvoiceSublines
' by ID, to the search-clause overload, to GetSQL_FMS_InvoiceSublines, to dbcConnector.GetDataSet,
' and finally to Populate_FMS_InvoiceSublines for the first row. Writes build their statement with
' a GetSQL_ builder and run it through dbcConnector.ExecSQL. Failures are reported to
' chlHandler.Err_Handler rather than thrown, so callers receive a default object, False, or a
' fallback statement instead of an exception.
Imports System.Reflection
Imports System.Globalization
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary

''' <summary>
''' Stateless helpers; every member is Shared and takes the connection explicitly, so nothing is
''' kept between calls.
''' </summary>
Public Class clsInvoiceSubLines


    ''' <summary>
    ''' Copies one DataRow, chosen by lRow (default first row), into a new object by column name, so
    ''' the dataset must carry the columns listed in GetSQL_FMS_InvoiceSublines. A DBNull numeric
    ''' column or an out-of-range lRow throws inside the Try; the fields assigned before the failure
    ''' stay set and the partly filled object is still returned.
    ''' </summary>
    Public Shared Function Populate_FMS_InvoiceSublines(dtsDataset As DataSet, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_InvoiceSublines
        Dim typFMS_InvoiceSublines As New cls_FMS_InvoiceSublines

        Try

            ' DatasetIsEmpty is tri-state: an empty result leaves the default object untouched,
            ' and an error reports the connector's stored exception.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True_
                Case TrueFalseErrorType.False_
                    With dtsDataset.Tables(0).Rows(lRow)

                        typFMS_InvoiceSublines.ID = CLng(.Item("ID"))
                        typFMS_InvoiceSublines.InvoiceLineID = CLng(.Item("InvoiceLineID"))
                        typFMS_InvoiceSublines.LineID = CLng(.Item("LineID"))
                        typFMS_InvoiceSublines.TextField1 = .Item("TextField1").ToString
                        typFMS_InvoiceSublines.TextField2 = .Item("TextField2").ToString
                        typFMS_InvoiceSublines.TextField3 = .Item("TextField3").ToString
                        typFMS_InvoiceSublines.TextField4 = .Item("TextField4").ToString
                        typFMS_InvoiceSublines.TextField5 = .Item("TextField5").ToString
                        typFMS_InvoiceSublines.NumField1 = CDbl(.Item("NumField1"))
                        typFMS_InvoiceSublines.NumField2 = CDbl(.Item("NumField2"))
                        typFMS_InvoiceSublines.NumField3 = CDbl(.Item("NumField3"))
                        typFMS_InvoiceSublines.NumField4 = CDbl(.Item("NumField4"))
                        typFMS_InvoiceSublines.NumField5 = CDbl(.Item("NumField5"))
                        typFMS_InvoiceSublines.NumField6 = CDbl(.Item("NumField6"))
                        typFMS_InvoiceSublines.NumField7 = CDbl(.Item("NumField7"))
                        typFMS_InvoiceSublines.DocumentLineID = CDbl(.Item("DocumentLineID"))
                    End With
                Case TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_InvoiceSublines
    End Function
    ''' <summary>
    ''' Returns ExecSQL's result; on False it reports the connector's last error, and an exception
    ''' before execution also leaves the result False.
    ''' </summary>
    Public Shared Function UpdateFMS_InvoiceSublines(ByVal typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""


            sSQL = GetSQL_Update_FMS_InvoiceSublines(typFMS_InvoiceSublines, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' The ID column is not written, so whatever ID the object holds is ignored, and the new row's
    ''' ID is not read back into the object.
    ''' </summary>
    Public Shared Function InsertFMS_InvoiceSublines(ByVal typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""


            sSQL = GetSQL_Insert_FMS_InvoiceSublines(typFMS_InvoiceSublines, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Text values go through Str2SQL for quoting, and numeric fields use the invariant culture so
    ''' the decimal separator is always a dot. For example, 1234.5 is written as "1234.5"; a
    ''' comma-decimal culture would give "1234,5", which the VALUES list would read as two values.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_InvoiceSublines(typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFMS_InvoiceSublines
                sSQL = " INSERT INTO [FMS_InvoiceSublines] "
                sSQL += " ( "
                sSQL += "  [InvoiceLineID] "
                sSQL += ", [LineID] "
                sSQL += ", [TextField1] "
                sSQL += ", [TextField2] "
                sSQL += ", [TextField3] "
                sSQL += ", [TextField4] "
                sSQL += ", [TextField5] "
                sSQL += ", [NumField1] "
                sSQL += ", [NumField2] "
                sSQL += ", [NumField3] "
                sSQL += ", [NumField4] "
                sSQL += ", [NumField5] "
                sSQL += ", [NumField6] "
                sSQL += ", [NumField7] "
                sSQL += ", [DocumentLineID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .InvoiceLineID
                sSQL += ", " & .LineID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField1)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField2)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField3)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField4)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TextField5)
                sSQL += ", " & .NumField1.ToString(CultureInfo.InvariantCulture)
                sSQL += ", " & .NumField2.ToString(CultureInfo.InvariantCulture)
                sSQL += ", " & .NumField3.ToString(CultureInfo.InvariantCulture)
                sSQL += ", " & .NumField4.ToString(CultureInfo.InvariantCulture)
                sSQL += ", " & .NumField5.ToString(CultureInfo.InvariantCulture)
                sSQL += ", " & .NumField6.ToString(CultureInfo.InvariantCulture)
                sSQL += ", " & .NumField7.ToString(CultureInfo.InvariantCulture)
                sSQL += ", " & .DocumentLineID
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' If building the statement fails, the caller receives a call to LogCriticalError
            ' naming this method instead of a partial INSERT, so executing the result still leaves
            ' a trace.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Overwrites every column except ID for the row whose ID matches the object, so the object
    ''' should be fully populated first (for example from GetFMS_InvoiceSublines). Otherwise default
    ''' values replace stored data; an object with ID 42 yields "... WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_InvoiceSublines(typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFMS_InvoiceSublines
                sSQL = " UPDATE [FMS_InvoiceSublines] "
                sSQL += " SET "
                sSQL += "  [InvoiceLineID] = " & .InvoiceLineID
                sSQL += ", [LineID] = " & .LineID
                sSQL += ", [TextField1] = " & typConnection.dbcConnector.Str2SQL(.TextField1)
                sSQL += ", [TextField2] = " & typConnection.dbcConnector.Str2SQL(.TextField2)
                sSQL += ", [TextField3] = " & typConnection.dbcConnector.Str2SQL(.TextField3)
                sSQL += ", [TextField4] = " & typConnection.dbcConnector.Str2SQL(.TextField4)
                sSQL += ", [TextField5] = " & typConnection.dbcConnector.Str2SQL(.TextField5)
                sSQL += ", [NumField1] = " & .NumField1.ToString(CultureInfo.InvariantCulture)
                sSQL += ", [NumField2] = " & .NumField2.ToString(CultureInfo.InvariantCulture)
                sSQL += ", [NumField3] = " & .NumField3.ToString(CultureInfo.InvariantCulture)
                sSQL += ", [NumField4] = " & .NumField4.ToString(CultureInfo.InvariantCulture)
                sSQL += ", [NumField5] = " & .NumField5.ToString(CultureInfo.InvariantCulture)
                sSQL += ", [NumField6] = " & .NumField6.ToString(CultureInfo.InvariantCulture)
                sSQL += ", [NumField7] = " & .NumField7.ToString(CultureInfo.InvariantCulture)
                sSQL += ", [DocumentLineID] = " & .DocumentLineID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Only builds the statement, keyed solely by the object's ID; the caller must execute it. The
    ''' T-SQL form "DELETE [table]" omits the optional FROM.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_InvoiceSublines(ByVal typFMS_InvoiceSublines As cls_FMS_InvoiceSublines, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FMS_InvoiceSublines] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typFMS_InvoiceSublines.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The column list matches the names read by Populate_FMS_InvoiceSublines. sCondition is
    ''' appended verbatim after the FROM clause, so it must start with its own keyword such as
    ''' WHERE; an empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_InvoiceSublines(typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [InvoiceLineID] "
            sSQL += ", [LineID] "
            sSQL += ", [TextField1] "
            sSQL += ", [TextField2] "
            sSQL += ", [TextField3] "
            sSQL += ", [TextField4] "
            sSQL += ", [TextField5] "
            sSQL += ", [NumField1] "
            sSQL += ", [NumField2] "
            sSQL += ", [NumField3] "
            sSQL += ", [NumField4] "
            sSQL += ", [NumField5] "
            sSQL += ", [NumField6] "
            sSQL += ", [NumField7] "
            sSQL += ", [DocumentLineID] "
            sSQL += " FROM [FMS_InvoiceSublines] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause; if no row matches, the result is a default object rather
    ''' than Nothing.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceSublines(ByVal lFMS_InvoiceSublinesID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_FMS_InvoiceSublines
        Dim typFMS_InvoiceSublines As New cls_FMS_InvoiceSublines
        Try
            typFMS_InvoiceSublines = GetFMS_InvoiceSublines(" WHERE [ID] = " & lFMS_InvoiceSublinesID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_InvoiceSublines
    End Function
    ''' <summary>
    ''' Only row 0 of the result is used, so a clause matching several rows returns just the first
    ''' one the database delivers.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceSublines(sSearchClause As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_FMS_InvoiceSublines
        Dim typFMS_InvoiceSublines As New cls_FMS_InvoiceSublines
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_InvoiceSublines(typConnection, sSearchClause)
            typFMS_InvoiceSublines = Populate_FMS_InvoiceSublines(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_InvoiceSublines
    End Function

End Class
