''' <summary>
''' Maps rows of the QA_ProductLabTest table, each pairing a ProductID with a LabTestID, to and from
''' cls_QA_ProductLabTest entities through Shared methods that keep no state between calls. The
''' GetSQL_ functions only build SQL text by joining entity values into strings. The Insert, Update
''' and Delete wrappers pass that text to dbcConnector.ExecSQL, and the Get functions run the SELECT
''' through GetDataSet and hand the result to Populate_QA_ProductLabTest. Every method sends
''' failures to chlHandler.Err_Handler and returns a default value instead of throwing, so callers
''' must check the returned Boolean or the entity's fields.
''' </summary>
Public Class clsQA_ProductLabTest

#Region "Populate Methods"

    ''' <summary>
    ''' Copies row lRow of the first table into a new entity. DatasetIsEmpty returns one of three
    ''' states: ErrorOccurred is reported through Err_Handler, True leaves the entity with its
    ''' default field values, and only False reads the row. The caller always gets an entity back
    ''' and must tell a miss from a real row by its field values.
    ''' </summary>
    Public Shared Function Populate_QA_ProductLabTest(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_QA_ProductLabTest
        Dim typQA_ProductLabTest As New LANTAVIA.Entities.cls_QA_ProductLabTest
        Dim dtrRow As DataRow
        Dim typReply As LANTAVIA.Enums.TrueFalseErrorType
        Try
            typReply = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If Not typReply = LANTAVIA.Enums.TrueFalseErrorType.ErrorOccurred Then
                If typReply = LANTAVIA.Enums.TrueFalseErrorType.False Then
                    ' lRow must be below the row count. An index out of range, or a column value
                    ' that cannot be assigned to its property, throws into the Catch, and any
                    ' fields already set keep their values.
                    dtrRow = dtsDataset.Tables(0).Rows(lRow)
                    typQA_ProductLabTest.ID = dtrRow("ID")
                    typQA_ProductLabTest.ProductID = dtrRow("ProductID")
                    typQA_ProductLabTest.LabTestID = dtrRow("LabTestID")
                    dtrRow = Nothing
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch oExcept As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
        End Try
        Return typQA_ProductLabTest
    End Function

#End Region

#Region "Update Methods"

    ''' <summary>
    ''' Overwrites ProductID and LabTestID on the row whose ID equals the entity's ID. A False from
    ''' ExecSQL is reported with the connector's last error exception before it is returned, and any
    ''' exception leaves the result False.
    ''' </summary>
    Public Shared Function UpdateQA_ProductLabTest(ByVal typQA_ProductLabTest As LANTAVIA.Entities.cls_QA_ProductLabTest, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bRetValue As Boolean = False
        Dim strSQL As String
        Try
            strSQL = ""
            strSQL = GetSQL_Update_QA_ProductLabTest(typQA_ProductLabTest, typConnection)
            ' If building the SQL failed, strSQL holds the EXEC LogCriticalError text from the
            ' Catch of the GetSQL_ function, and that statement is what runs here.
            bRetValue = typConnection.dbcConnector.ExecSQL(strSQL)
            If bRetValue = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch oExcept As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
        End Try
        Return bRetValue
    End Function

#End Region

#Region "Insert Methods"

    ''' <summary>
    ''' Adds one link row from the entity's ProductID and LabTestID. The entity's ID is not part of
    ''' the statement and is not refreshed afterwards.
    ''' </summary>
    Public Shared Function InsertQA_ProductLabTest(ByVal typQA_ProductLabTest As LANTAVIA.Entities.cls_QA_ProductLabTest, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bRetValue As Boolean = False
        Dim strSQL As String
        Try
            strSQL = ""
            strSQL = GetSQL_Insert_QA_ProductLabTest(typQA_ProductLabTest, typConnection)
            bRetValue = typConnection.dbcConnector.ExecSQL(strSQL)
            If bRetValue = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch oExcept As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
        End Try
        Return bRetValue

    End Function

#End Region

#Region "Delete Methods"

    ''' <summary>
    ''' Deletes only the row whose ID matches the entity's ID. It returns the ExecSQL result, or
    ''' False after an exception.
    ''' </summary>
    Public Shared Function DeleteQA_ProductLabTest(ByVal typQA_ProductLabTest As LANTAVIA.Entities.cls_QA_ProductLabTest, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bRetValue As Boolean = False
        Dim strSQL As String
        Try
            strSQL = ""
            strSQL = GetSQL_Delete_QA_ProductLabTest(typQA_ProductLabTest, typConnection)
            bRetValue = typConnection.dbcConnector.ExecSQL(strSQL)

            If bRetValue = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch oExcept As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
        End Try
        Return bRetValue
    End Function
    ''' <summary>
    ''' Removes every link row for one product in a single statement. With lProductID 7 the
    ''' condition is ProductID = 7, which the string overload of GetSQL_Delete_QA_ProductLabTest
    ''' places after WHERE.
    ''' </summary>
    Public Shared Function DeleteQA_ProductLabTest(ByVal lProductID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bRetValue As Boolean = False
        Dim strSQL As String
        Try
            strSQL = ""
            strSQL = GetSQL_Delete_QA_ProductLabTest("ProductID = " & lProductID, typConnection)
            bRetValue = typConnection.dbcConnector.ExecSQL(strSQL)
            If bRetValue = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch oExcept As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
        End Try
        Return bRetValue
    End Function

#End Region

#Region "SQL Generation Methods"

    ''' <summary>
    ''' Values are joined in as unquoted text, so both properties end up as numeric literals.
    ''' ProductID 12 and LabTestID 5 give INSERT INTO [QA_ProductLabTest] ( [ProductID] ,
    ''' [LabTestID] ) VALUES ( 12, 5 ), with extra spaces between the parts.
    ''' </summary>
    Public Shared Function GetSQL_Insert_QA_ProductLabTest(ByVal typQA_ProductLabTest As LANTAVIA.Entities.cls_QA_ProductLabTest, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strRetValue As String = ""
        Try

            With typQA_ProductLabTest
                strRetValue = " INSERT INTO [QA_ProductLabTest] "
                strRetValue = strRetValue & " ( "
                strRetValue = strRetValue & "  [ProductID] "
                strRetValue = strRetValue & ", [LabTestID] "
                strRetValue = strRetValue & " ) "
                strRetValue = strRetValue & " VALUES "
                strRetValue = strRetValue & " ( "
                strRetValue = strRetValue & "  " & .ProductID
                strRetValue = strRetValue & ", " & .LabTestID
                strRetValue = strRetValue & " ) "
            End With

        Catch oExcept As Exception
            ' On failure the caller gets a LogCriticalError call naming this method rather than an
            ' empty string, and the wrappers execute that text through ExecSQL.
            strRetValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
        End Try
        Return strRetValue

    End Function

    ''' <summary>
    ''' Builds an UPDATE keyed on the entity's ID. ID 40, ProductID 12 and LabTestID 5 yield UPDATE
    ''' [QA_ProductLabTest] SET [ProductID] = 12, [LabTestID] = 5 WHERE [ID] = 40, so an ID that is
    ''' not in the table matches no row.
    ''' </summary>
    Public Shared Function GetSQL_Update_QA_ProductLabTest(ByVal typQA_ProductLabTest As LANTAVIA.Entities.cls_QA_ProductLabTest, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strRetValue As String = ""
        Try

            With typQA_ProductLabTest
                strRetValue = " UPDATE [QA_ProductLabTest] "
                strRetValue = strRetValue & " SET "
                strRetValue = strRetValue & "  [ProductID] = " & .ProductID
                strRetValue = strRetValue & ", [LabTestID] = " & .LabTestID
                strRetValue = strRetValue & " WHERE "
                strRetValue = strRetValue & " [ID] "
                strRetValue = strRetValue & " = "
                strRetValue = strRetValue & .ID
            End With

        Catch oExcept As Exception
            strRetValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
        End Try
        Return strRetValue

    End Function

    Public Shared Function GetSQL_Delete_QA_ProductLabTest(ByVal typQA_ProductLabTest As LANTAVIA.Entities.cls_QA_ProductLabTest, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strRetValue As String = ""
        Try
            strRetValue = " DELETE [QA_ProductLabTest] "
            strRetValue = strRetValue & " WHERE "
            strRetValue = strRetValue & " [ID] = " & typQA_ProductLabTest.ID
        Catch oExcept As Exception
            strRetValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
        End Try
        Return strRetValue
    End Function
    ''' <summary>
    ''' sCondition is appended after WHERE exactly as given, so it must be a complete predicate
    ''' without the WHERE keyword, such as ProductID = 7.
    ''' </summary>
    Public Shared Function GetSQL_Delete_QA_ProductLabTest(ByVal sCondition As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strRetValue As String = ""
        Try
            strRetValue = " DELETE [QA_ProductLabTest] "
            strRetValue = strRetValue & " WHERE "
            strRetValue = strRetValue & sCondition
        Catch oExcept As Exception
            strRetValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
        End Try
        Return strRetValue
    End Function

    ''' <summary>
    ''' Unlike the delete overload, sCondition is appended straight after the FROM clause and must
    ''' bring its own WHERE. The default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_QA_ProductLabTest(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strRetValue As String = ""
        Try
            strRetValue = " SELECT "
            strRetValue = strRetValue & "  [ID] "
            strRetValue = strRetValue & ", [ProductID] "
            strRetValue = strRetValue & ", [LabTestID] "
            strRetValue = strRetValue & " FROM [QA_ProductLabTest] "
            strRetValue = strRetValue & sCondition
        Catch oExcept As Exception
            strRetValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
        End Try
        Return strRetValue
    End Function

#End Region

#Region "Search Procedures"

    ''' <summary>
    ''' Looks up one row by its ID by wrapping the value in a WHERE clause for the string overload.
    ''' With no match, the entity keeps its default field values.
    ''' </summary>
    Public Shared Function GetQA_ProductLabTest(ByVal lQA_ProductLabTestID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_QA_ProductLabTest
        Dim typQA_ProductLabTest As New LANTAVIA.Entities.cls_QA_ProductLabTest
        Try
            typQA_ProductLabTest = GetQA_ProductLabTest(" WHERE [ID] = " & lQA_ProductLabTestID, typConnection)

        Catch oExcept As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
        End Try
        Return typQA_ProductLabTest
    End Function

    ''' <summary>
    ''' Only the first row of the result is used, because Populate_QA_ProductLabTest gets its
    ''' default row index 0. A clause matching several rows returns just the first row the database
    ''' delivers.
    ''' </summary>
    Public Shared Function GetQA_ProductLabTest(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_QA_ProductLabTest
        Dim typQA_ProductLabTest As New LANTAVIA.Entities.cls_QA_ProductLabTest
        Dim strSQL As String
        Try
            strSQL = ""
            strSQL = GetSQL_QA_ProductLabTest(typConnection, sSearchClause)
            typQA_ProductLabTest = Populate_QA_ProductLabTest(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch oExcept As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, oExcept, MsgBoxStyle.Critical)
        End Try
        Return typQA_ProductLabTest
    End Function

#End Region

#Region "Public Function"
    ''' <summary>
    ''' Returns every column of the Param rows linked to lProductID through QA_ProductLabTest, one
    ''' row per link. The product filter sits in the ON clause, which for an INNER JOIN drops
    ''' unmatched rows just as a WHERE would. If GetDataSet throws, the caller gets the empty
    ''' DataSet created at the start.
    ''' </summary>
    Public Shared Function GetProductLabTestDetail(ByVal lProductID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataSet
        Dim dstRetValue As New DataSet
        Dim strSQL As String
        Try
            strSQL = ""
            strSQL = strSQL & " SELECT"
            strSQL = strSQL & " 	Test.*"
            strSQL = strSQL & " FROM"
            strSQL = strSQL & " 	QA_ProductLabTest "
            strSQL = strSQL & " 	INNER JOIN [Param] As Test ON (QA_ProductLabTest.LabTestID = Test.ID AND QA_ProductLabTest.ProductID = " & lProductID & ")"
            dstRetValue = typConnection.dbcConnector.GetDataSet(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dstRetValue
    End Function
#End Region

End Class
