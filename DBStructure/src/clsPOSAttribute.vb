' Maps rows of the POSAttribute table to cls_POSAttribute objects and writes them back, each
' attribute being a name/value string pair linked to an owner through ReferenceTypeID and
' ReferenceID. Reads go from GetSQL_POSAttribute through dbcConnector.GetDataSet into
' Populate_POSAttribute or Populate_POSAttributes. Writes build SQL with the GetSQL_ helpers and
' run it in a transaction. GetAttributes and GetAttributesFromNewObject fill an owner's
' AttributeList, and Save and Delete choose which write to run. Every method reports failures
' through typConnection.chlHandler instead of throwing, so callers get a default, empty or partial
' result.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsPOSAttribute
    ''' <summary>
    ''' Returns the object built from row iRow of the first table. If the dataset is empty, or the
    ''' connector reports an error, the returned object has no values taken from the database. An
    ''' iRow past the last row throws, and the exception is reported in the catch.
    ''' </summary>
    Public Shared Function Populate_POSAttribute(dtsDataset As DataSet, typConnection As IConnectionVars, Optional iRow As Integer = 0) As cls_POSAttribute
        Dim typReturn As New cls_POSAttribute
        Try
            ' DatasetIsEmpty has three outcomes: Error is reported, True (empty) skips population,
            ' and False means there are rows to read.
            Dim enmDatasetError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If enmDatasetError <> TrueFalseErrorType.Error Then
                If enmDatasetError = TrueFalseErrorType.False Then
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' ID and the reference columns are assigned without conversion, so a
                        ' DBNull there fails and lands in the catch; the name and value columns
                        ' use ToString, which turns DBNull into an empty string.
                        typReturn.ID = .Item("ID")

                        typReturn.ReferenceID = .Item("ReferenceID")
                        typReturn.ReferenceTypeID = .Item("ReferenceTypeID")
                        typReturn.AttributeName = .Item("AttributeName").ToString
                        typReturn.AttributeValue = .Item("AttributeValue").ToString

                    End With
                End If
            Else
                ' The connector keeps the exception from its last failed operation, and that
                ' exception is reported here.
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
    ''' <summary>
    ''' Builds one object per row of the first table. An empty dataset gives an empty list, and an
    ''' exception partway through returns the rows added so far.
    ''' </summary>
    Public Shared Function Populate_POSAttributes(dtsDataset As DataSet, typConnection As IConnectionVars) As List(Of cls_POSAttribute)
        Dim typReturn As New List(Of cls_POSAttribute)
        Try
            Dim enmDatasetError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If enmDatasetError <> TrueFalseErrorType.Error Then
                If enmDatasetError = TrueFalseErrorType.False Then
                    For Each drwDataROw As DataRow In dtsDataset.Tables(0).Rows
                        Dim typNew As New cls_POSAttribute
                        With drwDataROw
                            typNew.ID = .Item("ID")

                            typNew.ReferenceID = .Item("ReferenceID")
                            typNew.ReferenceTypeID = .Item("ReferenceTypeID")
                            typNew.AttributeName = .Item("AttributeName").ToString
                            typNew.AttributeValue = .Item("AttributeValue").ToString

                        End With
                        typReturn.Add(typNew)
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Always opens its own transaction, unlike InsertPOSAttribute, and commits it only after the
    ''' statement succeeds. A failed execute or commit is rolled back and reported, and the function
    ''' returns False.
    ''' </summary>
    Public Shared Function UpdatePOSAttribute(typPOSAttribute As cls_POSAttribute, typConnection As IConnectionVars) As Boolean
        UpdatePOSAttribute = False
        Try
            Dim strSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Update_POSAttribute(typPOSAttribute, typConnection)
            UpdatePOSAttribute = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' Short-circuits so that a failed execute skips the commit and falls through to the
            ' rollback below.
            If UpdatePOSAttribute Then UpdatePOSAttribute = typConnection.dbcConnector.CommitTransaction()
            If Not UpdatePOSAttribute Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Can join a transaction the caller already holds. In that case it only executes the statement
    ''' and returns the result, leaving commit or rollback to the caller, who owns that transaction.
    ''' </summary>
    Public Shared Function InsertPOSAttribute(typPOSAttribute As cls_POSAttribute, typConnection As IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Dim blnInTransaction As Boolean = False
        Try
            ' Read before anything else so that the catch knows whether this call opened the
            ' transaction and so may roll it back.
            blnInTransaction = typConnection.dbcConnector.IsInTransaction
            Dim strSQL As String = ""
            ' An AttributeValue equal to vbNullChar is treated as nothing to store: the method
            ' returns True and writes nothing.
            If typPOSAttribute.AttributeValue = vbNullChar Then Return True
            If Not blnInTransaction Then typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Insert_POSAttribute(typPOSAttribute, typConnection)
            blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            If Not blnInTransaction Then
                If blnReturn Then blnReturn = typConnection.dbcConnector.CommitTransaction()
                If Not blnReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    ' Clears the stored connector error after reporting it, so a later check does
                    ' not report the same failure again.
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch ex As Exception
            If Not blnInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Does not remove the row. It sets ReferenceTypeID and ReferenceID to 0 on the passed object
    ''' and writes them with the update statement, so the row stays but is no longer linked to its
    ''' owner. The caller's object keeps those zeroed references afterwards.
    ''' </summary>
    Public Shared Function DeletePOSAttribute(typPOSAttribute As cls_POSAttribute, typConnection As IConnectionVars) As Boolean
        DeletePOSAttribute = False
        Try
            Dim strSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            typPOSAttribute.ReferenceTypeID = 0
            typPOSAttribute.ReferenceID = 0
            strSQL = GetSQL_Update_POSAttribute(typPOSAttribute, typConnection)
            DeletePOSAttribute = typConnection.dbcConnector.ExecTransaction(strSQL)
            If DeletePOSAttribute Then DeletePOSAttribute = typConnection.dbcConnector.CommitTransaction()
            If Not DeletePOSAttribute Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Numeric fields are concatenated as they are, and the two strings go through Str2SQL for
    ''' quoting. ID is not in the column list. For example, ReferenceID 5 and ReferenceTypeID 3 give
    ''' VALUES (  5, 3, followed by the quoted name and value.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSAttribute(typPOSAttribute As cls_POSAttribute, typConnection As IConnectionVars) As String
        GetSQL_Insert_POSAttribute = ""
        Try
            With typPOSAttribute
                GetSQL_Insert_POSAttribute = " INSERT INTO [POSAttribute] "
                GetSQL_Insert_POSAttribute &= " ( "
                GetSQL_Insert_POSAttribute &= "  [ReferenceID] "
                GetSQL_Insert_POSAttribute &= ", [ReferenceTypeID] "
                GetSQL_Insert_POSAttribute &= ", [AttributeName] "
                GetSQL_Insert_POSAttribute &= ", [AttributeValue] "

                GetSQL_Insert_POSAttribute &= " ) "
                GetSQL_Insert_POSAttribute &= " VALUES "
                GetSQL_Insert_POSAttribute &= " ( "

                GetSQL_Insert_POSAttribute &= "  " & typPOSAttribute.ReferenceID
                GetSQL_Insert_POSAttribute &= ", " & typPOSAttribute.ReferenceTypeID
                GetSQL_Insert_POSAttribute &= ", " & typConnection.dbcConnector.Str2SQL(typPOSAttribute.AttributeName)
                GetSQL_Insert_POSAttribute &= ", " & typConnection.dbcConnector.Str2SQL(typPOSAttribute.AttributeValue)

                GetSQL_Insert_POSAttribute &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            GetSQL_Insert_POSAttribute = ""
        End Try
    End Function

    ''' <summary>
    ''' Writes all four data columns and stamps LastUpdated with the current time through Date2SQL.
    ''' The row is chosen only by ID, so ID 42 ends the statement with WHERE  [ID]  = 42.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSAttribute(typPOSAttribute As cls_POSAttribute, typConnection As IConnectionVars) As String
        GetSQL_Update_POSAttribute = ""
        Try
            With typPOSAttribute
                GetSQL_Update_POSAttribute = " UPDATE [POSAttribute] "
                GetSQL_Update_POSAttribute &= " SET "
                GetSQL_Update_POSAttribute &= "  [ReferenceID] = " & .ReferenceID
                GetSQL_Update_POSAttribute &= ", [ReferenceTypeID] = " & .ReferenceTypeID
                GetSQL_Update_POSAttribute &= ", [AttributeName] = " & typConnection.dbcConnector.Str2SQL(.AttributeName)
                GetSQL_Update_POSAttribute &= ", [AttributeValue] = " & typConnection.dbcConnector.Str2SQL(.AttributeValue)
                GetSQL_Update_POSAttribute &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(Now)

                GetSQL_Update_POSAttribute &= " WHERE "
                GetSQL_Update_POSAttribute &= " [ID] "
                GetSQL_Update_POSAttribute &= " = "
                GetSQL_Update_POSAttribute &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            GetSQL_Update_POSAttribute = ""
        End Try
    End Function

    ''' <summary>
    ''' Builds a DELETE statement keyed only on the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSAttribute(typPOSAttribute As cls_POSAttribute, typConnection As IConnectionVars) As String
        Try
            GetSQL_Delete_POSAttribute = " DELETE [POSAttribute] "
            GetSQL_Delete_POSAttribute &= " WHERE "
            GetSQL_Delete_POSAttribute &= " [ID] = " & typPOSAttribute.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            GetSQL_Delete_POSAttribute = ""
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so callers must include the WHERE
    ''' keyword themselves, as in " WHERE [ID] = 7". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_POSAttribute(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        Try
            GetSQL_POSAttribute = " SELECT "
            GetSQL_POSAttribute &= "  [ID] "
            GetSQL_POSAttribute &= ", [ReferenceID] "
            GetSQL_POSAttribute &= ", [ReferenceTypeID] "
            GetSQL_POSAttribute &= ", [AttributeName] "
            GetSQL_POSAttribute &= ", [AttributeValue] "

            GetSQL_POSAttribute &= " FROM [POSAttribute] "
            GetSQL_POSAttribute &= sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            GetSQL_POSAttribute = ""
        End Try
    End Function
    ''' <summary>
    ''' Turns the ID into a WHERE clause and hands it to the string overload. With no matching row,
    ''' it returns an object with no values taken from the database.
    ''' </summary>
    Public Shared Function GetPOSAttribute(lPOSAttributeID As Long, typConnection As IConnectionVars) As cls_POSAttribute
        GetPOSAttribute = New cls_POSAttribute
        Try
            GetPOSAttribute = GetPOSAttribute(" WHERE [ID] = " & lPOSAttributeID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Reads only the first row of the result, so when the search clause matches several rows, the
    ''' others are ignored.
    ''' </summary>
    Public Shared Function GetPOSAttribute(sSearchClause As String, typConnection As IConnectionVars) As cls_POSAttribute
        GetPOSAttribute = New cls_POSAttribute
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_POSAttribute(typConnection, sSearchClause)
            GetPOSAttribute = Populate_POSAttribute(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Runs the search clause and returns every matching row. No match gives an empty list.
    ''' </summary>
    Public Shared Function GetPOSAttributes(sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_POSAttribute)
        GetPOSAttributes = New List(Of cls_POSAttribute)
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_POSAttribute(typConnection, sSearchClause)
            GetPOSAttributes = Populate_POSAttributes(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Loads the stored attributes for an owner object. The owner's class must carry a Table custom
    ''' attribute, whose Name is looked up with clsParamVar.GetClass under the key
    ''' POS_ATTRIBUTE_REFERENCE to get the ReferenceTypeID. Rows are then selected by that type ID
    ''' together with the owner's own ID. Without a Table attribute, the Name access throws and is
    ''' reported.
    ''' </summary>
    Public Function GetAttributes(typPOSAttribute As cls_POSAttributeBase, typConnection As IConnectionVars) As List(Of cls_POSAttribute)
        Try
            Dim lstAttributes = Attribute.GetCustomAttributes(typPOSAttribute.GetType).ToList
            ' Picks the custom attribute whose type is named Table, excluding any whose full
            ' type name contains lantaviaSync. Its Name identifies the table the object belongs to.
            Dim attTableAttribute As cls_POSAttribute.Table = lstAttributes.Where(Function(f) f.TypeId.Name = "Table" AndAlso Not f.TypeId.FullName.Contains("lantaviaSync")).FirstOrDefault
            ' With no connection, nothing is looked up, and ReferenceTypeID and AttributeList keep
            ' their current values.
            If typConnection IsNot Nothing Then
                typPOSAttribute.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.DateField1, attTableAttribute.Name, False).ID
                typPOSAttribute.AttributeList = GetPOSAttributes("WHERE ReferenceTypeID = " & typPOSAttribute.ReferenceTypeID & " AND ReferenceID = " & typPOSAttribute.ID, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Adds entries to AttributeList for the layout properties of a live object, found by
    ''' reflection from the fixed name list below. A property whose name already appears in
    ''' AttributeList is skipped, so values loaded earlier by GetAttributes take precedence over the
    ''' object's current values.
    ''' </summary>
    Public Function GetAttributesFromNewObject(typPOSAttribute As LANTAVIA.Entities.cls_POSAttributeBase, objPOSObject As Object, typConnection As IConnectionVars)
        Try
            ' Only properties with exactly these names are captured, and a property missing from
            ' the object is simply not found.
            Dim lstAttributeNames As New List(Of String)({"Width", "Height", "Top", "Left", "BackColor", "BorderStyle", "Font", "Text", "TextAlign", "MultiLine"})
            Dim lstProperties As List(Of System.Reflection.PropertyInfo) = objPOSObject.GetType.GetProperties.ToList
            For Each tpiProperty As System.Reflection.PropertyInfo In lstProperties.Where(Function(f) lstAttributeNames.Contains(f.Name))
                Dim typAttribute As cls_POSAttribute = typPOSAttribute.AttributeList.Where(Function(f) f.AttributeName = tpiProperty.Name).FirstOrDefault
                If typAttribute Is Nothing Then
                    typAttribute = New cls_POSAttribute
                    Try
                        ' A property whose value is Nothing still gets an entry with its name but
                        ' no value.
                        If tpiProperty.GetValue(objPOSObject) IsNot Nothing Then
                            Select Case tpiProperty.PropertyType
                                Case GetType(Integer)
                                    typAttribute.AttributeValue = tpiProperty.GetValue(objPOSObject).ToString
                                Case GetType(String)
                                    typAttribute.AttributeValue = tpiProperty.GetValue(objPOSObject).ToString
                                Case GetType(BorderStyle)
                                    ' Enum values are stored as their numeric value rather than
                                    ' their name.
                                    typAttribute.AttributeValue = Val(tpiProperty.GetValue(objPOSObject)).ToString
                                Case GetType(ContentAlignment)
                                    typAttribute.AttributeValue = Val(tpiProperty.GetValue(objPOSObject)).ToString
                                Case GetType(System.Drawing.Color)
                                    ' Colours are stored by their Name, which is a known colour
                                    ' name or, for other colours, a hex ARGB string.
                                    typAttribute.AttributeValue = CType(tpiProperty.GetValue(objPOSObject), Drawing.Color).Name
                                Case GetType(Drawing.Font)
                                    Dim fntTemp As Font = tpiProperty.GetValue(objPOSObject)
                                    ' A font is stored as name|size|style, with the size in points
                                    ' and the style as its numeric flags; a 9-point bold Arial
                                    ' becomes Arial|9|1.
                                    typAttribute.AttributeValue = fntTemp.Name.ToString & "|" & fntTemp.SizeInPoints.ToString & "|" & Val(fntTemp.Style)
                                Case GetType(Boolean)
                                    typAttribute.AttributeValue = tpiProperty.GetValue(objPOSObject).ToString
                                Case Else
                                    ' An unhandled property type is only written to debug output,
                                    ' and the entry is still added below with no value.
                                    clsCommonFunctions.DebugWriteline("cls_POSAttributeBase.GetAttributesFromNewObject, Unknown type: " & tpiProperty.PropertyType.ToString)
                            End Select
                        End If
                        typAttribute.AttributeName = tpiProperty.Name
                        ' Marked as changed so a later save writes it, because it has no row in
                        ' the database yet.
                        typAttribute.Changed = True
                        ' Any exception while reading one property leaves that property out, and
                        ' the loop goes on to the next one.
                        typPOSAttribute.AttributeList.Add(typAttribute)
                    Catch
                    End Try
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Decides between insert and update. An ID of 0 means the object has not been stored yet, but
    ''' a row with the same owner and attribute name may already exist. In that case the object
    ''' takes over that row's ID and updates it instead of inserting a second row with the same
    ''' name. The Boolean results of the insert and update are not passed on.
    ''' </summary>
    Friend Sub Save(typPOSAttribute As cls_POSAttribute, typConnection As IConnectionVars)
        Try
            If typPOSAttribute.ID = 0 Then
                Dim typCheckAttribute As cls_POSAttribute = GetPOSAttribute(" WHERE ReferenceID = " & typPOSAttribute.ReferenceID & " AND ReferenceTypeID = " & typPOSAttribute.ReferenceTypeID & " AND AttributeName = " & typConnection.dbcConnector.Str2SQL(typPOSAttribute.AttributeName), typConnection)
                ' The Nothing test covers a lookup that returned no object, and ID 0 covers a
                ' lookup that found no row.
                If typCheckAttribute Is Nothing OrElse typCheckAttribute.ID = 0 Then
                    InsertPOSAttribute(typPOSAttribute, typConnection)
                Else
                    typPOSAttribute.ID = typCheckAttribute.ID
                    UpdatePOSAttribute(typPOSAttribute, typConnection)
                End If
            Else
                UpdatePOSAttribute(typPOSAttribute, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Only objects with a positive ID are passed on; an object that was never stored is ignored.
    ''' </summary>
    Friend Sub Delete(typPOSAttribute As LANTAVIA.Entities.cls_POSAttribute, typConnection As IConnectionVars)
        Try
            If typPOSAttribute.ID > 0 Then
                DeletePOSAttribute(typPOSAttribute, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
