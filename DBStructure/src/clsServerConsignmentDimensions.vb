' Maps the ServerConsignmentDimensions table to cls_ServerConsignmentDimensions entities. It
' builds SELECT, INSERT, UPDATE and DELETE text by concatenating entity values and runs it through
' the connection's dbcConnector, and Populate_ServerConsignmentDimensionList turns result rows
' into entities. SaveServerConsignmentDimension looks the entity up by ID and routes it to the
' insert or the update method. Each write either runs in its own transaction or, with bWithinTxn
' set, joins one the caller already opened and must finish. Errors go to the connection's handler,
' and methods return empty entities, empty lists, False or a LogCriticalError command instead of
' throwing.
Imports LANTAVIA

Public Class clsServerConsignmentDimensions

    ''' <summary>
    ''' Creates one entity per row, reading each column by name; those names must match the columns
    ''' selected in GetSQL_ServerConsignmentDimensions.
    ''' </summary>
    Public Shared Function Populate_ServerConsignmentDimensionList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Generic.List(Of Entities.cls_ServerConsignmentDimensions)
        Populate_ServerConsignmentDimensionList = New Generic.List(Of Entities.cls_ServerConsignmentDimensions)
        Try
            ' DatasetIsEmpty answers three ways: NoValue returns the empty list, No maps the rows,
            ' and Error reports the connector's stored exception and returns the empty list.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.NoValue
                    Exit Function
                Case LANTAVIA.Enums.TrueFalseErrorType.No
                    ' Only Tables(0) is read; any further tables in the DataSet are ignored.
                    For Each typRow As System.Data.DataRow In dtsDataset.Tables(0).Rows
                        Dim typServerConsignmentDimension As New Entities.cls_ServerConsignmentDimensions
                        ' Values are assigned from Object with implicit conversion; if one throws,
                        ' the catch reports it and the returned list keeps the rows mapped before
                        ' the failing row.
                        typServerConsignmentDimension.ID = typRow("ID")
                        typServerConsignmentDimension.ConsignmentID = typRow("ConsignmentID")
                        typServerConsignmentDimension.ConsignmentLineID = typRow("ConsignmentLineID")
                        typServerConsignmentDimension.Items = typRow("Items")
                        typServerConsignmentDimension.Pallets = typRow("Pallets")
                        typServerConsignmentDimension.Weight = typRow("Weight")
                        typServerConsignmentDimension.Width = typRow("Width")
                        typServerConsignmentDimension.Length = typRow("Length")
                        typServerConsignmentDimension.Cubic = typRow("Cubic")
                        typServerConsignmentDimension.Height = typRow("Height")
                        typServerConsignmentDimension.PrintLabelsFlag = typRow("PrintLabelsFlag")
                        typServerConsignmentDimension.CNItemLineID = typRow("CNItemLineID")
                        typServerConsignmentDimension.ServerQueueID = typRow("ServerQueueID")
                        typServerConsignmentDimension.IsDeletionFlag = typRow("IsDeletionFlag")
                        typServerConsignmentDimension.LineReference = typRow("LineReference")

                        Populate_ServerConsignmentDimensionList.Add(typServerConsignmentDimension)
                    Next
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    '''     Update SQL command line for table ServerConsignmentDimensions
    ''' </summary>
    ''' <param name="typServerConsignmentDimension">ServerConsignmentDimension</param>
    ''' <param name="typConnection">Typed DBConnection object</param>
    ''' <param name="bWithinTxn">Just to inform that there is an existing Transaction so Update will not be rolled backed immedately.</param>
    ''' <returns>(Boolean) True = Success</returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateServerConsignmentDimension(ByVal typServerConsignmentDimension As Entities.cls_ServerConsignmentDimensions, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean
        ' Runs the text from GetSQL_Update_ServerConsignmentDimensions through ExecTransaction and
        ' returns whether the whole write succeeded.
        UpdateServerConsignmentDimension = False
        Try
            ' Without an outer transaction this method opens one and must commit or roll it back;
            ' with bWithinTxn it only executes and leaves both to the caller.
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()
            Dim strSQL As String = GetSQL_Update_ServerConsignmentDimensions(typServerConsignmentDimension, typConnection)
            UpdateServerConsignmentDimension = typConnection.dbcConnector.ExecTransaction(strSQL)
            If Not bWithinTxn Then
                'Dont attempt to commit the update if the Transaction was already in play.
                If UpdateServerConsignmentDimension Then UpdateServerConsignmentDimension = typConnection.dbcConnector.CommitTransaction()
                ' In the standalone case any failure, execute or commit, rolls back and reports
                ' the connector's stored error; inside a caller's transaction a failure is only
                ' returned as False.
                If Not UpdateServerConsignmentDimension Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            ' An exception rolls back only a transaction this method opened; a caller's
            ' transaction is left for the caller.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    '''     Insert SQL command line for table [ServerConsignmentDimension]
    ''' </summary>
    ''' <param name="typServerConsignmentDimension">ServerConsignmentDimension</param>
    ''' <param name="typConnection">Typed DBConnection object</param>
    ''' <returns>(Boolean) True = Success</returns>
    ''' <remarks></remarks>
    Public Shared Function InsertServerConsignmentDimension(ByVal typServerConsignmentDimension As Entities.cls_ServerConsignmentDimensions, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean
        ' Same flow as the update method, executing the INSERT text from
        ' GetSQL_Insert_ServerConsignmentDimension.
        InsertServerConsignmentDimension = False
        Try
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()
            Dim strSQL As String = GetSQL_Insert_ServerConsignmentDimension(typServerConsignmentDimension, typConnection)
            InsertServerConsignmentDimension = typConnection.dbcConnector.ExecTransaction(strSQL)
            If Not bWithinTxn Then
                'Dont attempt to commit the insert if the Transaction was already in play.
                If InsertServerConsignmentDimension Then InsertServerConsignmentDimension = typConnection.dbcConnector.CommitTransaction()
                If Not InsertServerConsignmentDimension Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Clears the connector's stored error once it has been reported.
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch ex As Exception
            ' Inside a caller's transaction an exception here is neither rolled back nor reported;
            ' the False return is its only sign.
            If Not bWithinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End If
        End Try
    End Function

    ''' <summary>
    '''     Save SQL command line for table ServerConsignmentDimensions
    ''' </summary>
    ''' <param name="typServerConsignmentDimension">ServerConsignmentDimension</param>
    ''' <param name="typConnection">Typed DBConnection object</param>
    ''' <returns>(Boolean) True = Success</returns>
    ''' <remarks></remarks>
    Public Shared Function SaveServerConsignmentDimension(ByVal typServerConsignmentDimension As Entities.cls_ServerConsignmentDimensions, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean
        ' An ID of 0 on the looked-up entity counts as no row, so it inserts; any other ID
        ' updates. Example: an entity with ID 0 queries WHERE [ID] = 0, finds nothing and is
        ' inserted; one with ID 57 that exists is updated.
        If GetServerConsignmentDimension(typServerConsignmentDimension.ID, typConnection).ID = 0 Then
            ' bWithinTxn is passed on, so whichever method runs joins or opens a transaction the
            ' same way.
            SaveServerConsignmentDimension = InsertServerConsignmentDimension(typServerConsignmentDimension, typConnection, bWithinTxn)
        Else
            SaveServerConsignmentDimension = UpdateServerConsignmentDimension(typServerConsignmentDimension, typConnection, bWithinTxn)
        End If

    End Function

    ''' <summary>
    '''     Insert SQL command line for table ServerConsignmentDimensions
    ''' </summary>
    ''' <param name="typConsignmentDimension">ServerConsignmentDimensions</param>
    ''' <param name="typConnection">Typed DBConnection object</param>
    ''' <returns>(String) SQL Command</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Insert_ServerConsignmentDimension(ByVal typConsignmentDimension As Entities.cls_ServerConsignmentDimensions, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' ID is not in the column list, so the new row's ID is left to the database.
        GetSQL_Insert_ServerConsignmentDimension = ""

        ' The Boolean becomes 1 or 0 for the statement; IIf evaluates both branches, which does no
        ' harm here since both are constants.
        Dim bIsDeletionFlag = IIf(typConsignmentDimension.IsDeletionFlag, 1, 0)
        Dim sLineReference = IIf(String.IsNullOrEmpty(typConsignmentDimension.LineReference), String.Empty, typConsignmentDimension.LineReference)
        Try
            With typConsignmentDimension
                GetSQL_Insert_ServerConsignmentDimension = " INSERT INTO [ServerConsignmentDimensions] "
                GetSQL_Insert_ServerConsignmentDimension += " ( "
                GetSQL_Insert_ServerConsignmentDimension += "  [ConsignmentID] "
                GetSQL_Insert_ServerConsignmentDimension += ", [ConsignmentLineID] "
                GetSQL_Insert_ServerConsignmentDimension += ", [Items] "
                GetSQL_Insert_ServerConsignmentDimension += ", [Pallets] "
                GetSQL_Insert_ServerConsignmentDimension += ", [Weight] "
                GetSQL_Insert_ServerConsignmentDimension += ", [Width] "
                GetSQL_Insert_ServerConsignmentDimension += ", [Length] "
                GetSQL_Insert_ServerConsignmentDimension += ", [Cubic] "
                GetSQL_Insert_ServerConsignmentDimension += ", [Height] "
                GetSQL_Insert_ServerConsignmentDimension += ", [PrintLabelsFlag] "
                GetSQL_Insert_ServerConsignmentDimension += ", [CNItemLineID] "
                GetSQL_Insert_ServerConsignmentDimension += ", [ServerQueueID] "
                GetSQL_Insert_ServerConsignmentDimension += ", [IsDeletionFlag] "
                GetSQL_Insert_ServerConsignmentDimension += ", [LineReference] "

                GetSQL_Insert_ServerConsignmentDimension += " ) "
                GetSQL_Insert_ServerConsignmentDimension += " VALUES "
                GetSQL_Insert_ServerConsignmentDimension += " ( "
                ' Numeric properties are appended through string conversion, so ConsignmentID 12
                ' and ConsignmentLineID 40 open the list as "  12, 40".
                GetSQL_Insert_ServerConsignmentDimension += "  " & .ConsignmentID
                GetSQL_Insert_ServerConsignmentDimension += ", " & .ConsignmentLineID
                GetSQL_Insert_ServerConsignmentDimension += ", " & .Items
                GetSQL_Insert_ServerConsignmentDimension += ", " & .Pallets
                GetSQL_Insert_ServerConsignmentDimension += ", " & .Weight
                GetSQL_Insert_ServerConsignmentDimension += ", " & .Width
                GetSQL_Insert_ServerConsignmentDimension += ", " & .Length
                GetSQL_Insert_ServerConsignmentDimension += ", " & .Cubic
                GetSQL_Insert_ServerConsignmentDimension += ", " & .Height
                GetSQL_Insert_ServerConsignmentDimension += ", " & .PrintLabelsFlag
                GetSQL_Insert_ServerConsignmentDimension += ", " & .CNItemLineID
                GetSQL_Insert_ServerConsignmentDimension += ", " & .ServerQueueID
                GetSQL_Insert_ServerConsignmentDimension &= ", " & bIsDeletionFlag
                ' LineReference is the only value here passed through the connector's Str2SQL
                ' instead of being appended as it is.
                GetSQL_Insert_ServerConsignmentDimension += ", " & typConnection.dbcConnector.Str2SQL(.LineReference)

                ' The fourteen columns listed above and the fourteen values appended here must
                ' stay in the same order.
                GetSQL_Insert_ServerConsignmentDimension += " ) "
            End With
        Catch ex As Exception
            ' If building fails, the text returned is an EXEC of LogCriticalError naming this
            ' method, so the caller's ExecTransaction runs that call instead of a half-built
            ' INSERT.
            GetSQL_Insert_ServerConsignmentDimension = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    '''     Update SQL command line for table ServerConsignmentDimensions
    ''' </summary>
    ''' <param name="typConsignmentDimension">ServerConsignmentDimension</param>
    ''' <param name="typConnection">Typed DBConnection object</param>
    ''' <returns>(String) SQL Command</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Update_ServerConsignmentDimensions(ByVal typConsignmentDimension As Entities.cls_ServerConsignmentDimensions, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Writes every column except ID from the entity and targets the row by ID; if no row has
        ' that ID the statement matches nothing.
        GetSQL_Update_ServerConsignmentDimensions = ""
        Dim bIsDeletionFlag = IIf(typConsignmentDimension.IsDeletionFlag, 1, 0)
        Dim sLineReference = IIf(String.IsNullOrEmpty(typConsignmentDimension.IsDeletionFlag), System.DBNull.Value, typConsignmentDimension.LineReference)
        Try
            With typConsignmentDimension
                GetSQL_Update_ServerConsignmentDimensions = " UPDATE [ServerConsignmentDimensions] "
                GetSQL_Update_ServerConsignmentDimensions += " SET "
                GetSQL_Update_ServerConsignmentDimensions += " [ConsignmentID] = " & .ConsignmentID
                GetSQL_Update_ServerConsignmentDimensions += ", [ConsignmentLineID] = " & .ConsignmentLineID
                GetSQL_Update_ServerConsignmentDimensions += ", [Items] = " & .Items
                GetSQL_Update_ServerConsignmentDimensions += ", [Pallets] = " & .Pallets
                GetSQL_Update_ServerConsignmentDimensions += ", [Weight] = " & .Weight
                GetSQL_Update_ServerConsignmentDimensions += ", [Width] = " & .Width
                GetSQL_Update_ServerConsignmentDimensions += ", [Length] = " & .Length
                GetSQL_Update_ServerConsignmentDimensions += ", [Cubic] = " & .Cubic
                GetSQL_Update_ServerConsignmentDimensions += ", [Height] = " & .Height
                GetSQL_Update_ServerConsignmentDimensions += ", [PrintLabelsFlag] = " & .PrintLabelsFlag
                GetSQL_Update_ServerConsignmentDimensions += ", [CNItemLineID] = " & .CNItemLineID
                GetSQL_Update_ServerConsignmentDimensions += ", [ServerQueueID] = " & .ServerQueueID
                ' Same 1 or 0 conversion as the insert, so a True flag writes "[IsDeletionFlag] =
                ' 1".
                GetSQL_Update_ServerConsignmentDimensions &= ", [IsDeletionFlag] = " & bIsDeletionFlag
                GetSQL_Update_ServerConsignmentDimensions += ", [LineReference] = " & typConnection.dbcConnector.Str2SQL(.LineReference)

                GetSQL_Update_ServerConsignmentDimensions += " WHERE "
                GetSQL_Update_ServerConsignmentDimensions += " [ID] "
                GetSQL_Update_ServerConsignmentDimensions += " = "
                ' The ID is appended unquoted, so ID 57 ends the statement with " WHERE  [ID]  =
                ' 57".
                GetSQL_Update_ServerConsignmentDimensions &= .ID
            End With
        Catch ex As Exception
            ' Same LogCriticalError fallback as the insert builder.
            GetSQL_Update_ServerConsignmentDimensions = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    '''     Delete SQL command line for table ServerConsignmentDimensions
    ''' </summary>
    ''' <param name="typServerConsignmentDimension">ServerConsignmentDimension</param>
    ''' <param name="typConnection">Typed DBConnection object</param>
    ''' <returns>(String) SQL Command</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Delete_ServerConsignmentDimensions(ByVal typServerConsignmentDimension As Entities.cls_ServerConsignmentDimensions, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        ' Only builds the text; nothing in this class executes it. ID 57 gives " DELETE
        ' [ServerConsignmentDimensions]  WHERE  [ID] = 57".
        Try
            GetSQL_Delete_ServerConsignmentDimensions = " DELETE [ServerConsignmentDimensions] "
            GetSQL_Delete_ServerConsignmentDimensions += " WHERE "
            GetSQL_Delete_ServerConsignmentDimensions += " [ID] = " & typServerConsignmentDimension.ID

        Catch ex As Exception
            GetSQL_Delete_ServerConsignmentDimensions = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    '''     Select query for data table ServerConsignmentDimensions
    ''' </summary>
    ''' <param name="typConnection">Typed DBConnection object</param>
    ''' <param name="sCondition">Condition for select statement</param>
    ''' <returns>(String) Query statement</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_ServerConsignmentDimensions(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Try
            ' Selects the fifteen columns that Populate_ServerConsignmentDimensionList reads, so a
            ' column added to one must be added to the other.
            GetSQL_ServerConsignmentDimensions = " SELECT "
            GetSQL_ServerConsignmentDimensions += "  [ID] "
            GetSQL_ServerConsignmentDimensions += ", [ConsignmentID] "
            GetSQL_ServerConsignmentDimensions += ", [ConsignmentLineID] "
            GetSQL_ServerConsignmentDimensions += ", [Items] "
            GetSQL_ServerConsignmentDimensions += ", [Pallets] "
            GetSQL_ServerConsignmentDimensions += ", [Weight] "
            GetSQL_ServerConsignmentDimensions += ", [Width] "
            GetSQL_ServerConsignmentDimensions += ", [Length] "
            GetSQL_ServerConsignmentDimensions += ", [Cubic] "
            GetSQL_ServerConsignmentDimensions += ", [Height] "
            GetSQL_ServerConsignmentDimensions += ", [PrintLabelsFlag] "
            GetSQL_ServerConsignmentDimensions += ", [CNItemLineID] "
            GetSQL_ServerConsignmentDimensions += ", [ServerQueueID] "
            GetSQL_ServerConsignmentDimensions += ", [IsDeletionFlag] "
            GetSQL_ServerConsignmentDimensions += ", [LineReference] "

            GetSQL_ServerConsignmentDimensions += " FROM [ServerConsignmentDimensions] "
            ' sCondition is appended verbatim after a FROM clause that already ends in a space, so
            ' a clause such as "WHERE [ConsignmentID] = 12" follows directly; an empty string
            ' selects every row.
            GetSQL_ServerConsignmentDimensions += sCondition
        Catch ex As Exception
            GetSQL_ServerConsignmentDimensions = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns a ServerConsignmentDimension object from the database selected by the ServerConsignmmentDimensionID
    ''' </summary>
    ''' <param name="lServerConsignmentDimensionID">(Long) Primary Key value to search on </param>
    ''' <param name="typConnection">Typed DBConnection object</param>
    ''' <returns>cls_ServerConsignmentDimensions object</returns>
    ''' <remarks></remarks>
    Public Shared Function GetServerConsignmentDimension(ByVal lServerConsignmentDimensionID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Entities.cls_ServerConsignmentDimensions
        GetServerConsignmentDimension = New Entities.cls_ServerConsignmentDimensions
        Try
            ' ID 57 becomes " WHERE [ID] = 57" and goes to the String overload, which Visual Basic
            ' picks because this argument is a String.
            GetServerConsignmentDimension = GetServerConsignmentDimension(" WHERE [ID] = " & lServerConsignmentDimensionID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns a ServerConsignmentDimension object from the database selected by the provided WHERE clause
    ''' </summary>
    ''' <param name="sSearchClause">(String) WHERE Clause to search on</param>
    ''' <param name="typConnection">Typed DBConnection object</param>
    ''' <returns>cls_ServerConsignmentDimensions object</returns>
    ''' <remarks></remarks>
    Public Shared Function GetServerConsignmentDimension(ByVal sSearchClause As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Entities.cls_ServerConsignmentDimensions
        ' Returns only the first row the clause selects, even if several match; with no rows, or
        ' on error, the result is a new empty entity.
        GetServerConsignmentDimension = New Entities.cls_ServerConsignmentDimensions
        Try
            Dim the_List As Generic.List(Of Entities.cls_ServerConsignmentDimensions)
            Dim str_SQL_ServerConsignmentDimensions As String

            str_SQL_ServerConsignmentDimensions = GetSQL_ServerConsignmentDimensions(typConnection, sSearchClause)
            ' The DataSet goes straight to Populate_ServerConsignmentDimensionList, which itself
            ' handles empty and error results.
            the_List = Populate_ServerConsignmentDimensionList(typConnection.dbcConnector.GetDataSet(str_SQL_ServerConsignmentDimensions), typConnection)
            If the_List.Count > 0 Then
                GetServerConsignmentDimension = the_List.Item(0)
            Else
                GetServerConsignmentDimension = New Entities.cls_ServerConsignmentDimensions
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns a Generic.List of ServerConsignmentDimension objects from the database selected by the provided WHERE clause.
    ''' </summary>
    ''' <param name="sSearchClause">(String) WHERE Clause to search on</param>
    ''' <param name="typConnection">Typed DBConnection object</param>
    ''' <returns>Generic.List(Of cls_ServerConsignmentDimensions)</returns>
    ''' <remarks></remarks>
    Public Shared Function GetServerConsignmentDimensionList(ByVal sSearchClause As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Generic.List(Of Entities.cls_ServerConsignmentDimensions)
        GetServerConsignmentDimensionList = New Generic.List(Of Entities.cls_ServerConsignmentDimensions)
        Try
            Dim str_SQL_ServerConsignmentDimensions As String

            str_SQL_ServerConsignmentDimensions = GetSQL_ServerConsignmentDimensions(typConnection, sSearchClause)
            ' Every matching row is returned; if an exception is caught before this assignment,
            ' the empty list created above is returned instead.
            GetServerConsignmentDimensionList = Populate_ServerConsignmentDimensionList(typConnection.dbcConnector.GetDataSet(str_SQL_ServerConsignmentDimensions), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
