' Loads POSLabel rows into cls_POSLabel objects and writes them back with SQL text built here and
' run through the connector on the shared IConnectionVars. The Get methods build a SELECT with
' GetSQL_POSLabel from caller-supplied clause text, fetch a DataSet and hand it to the Populate
' methods for mapping. The Insert, Update and Delete methods open a transaction, run the generated
' statement, then handle linked attributes, data bindings and click functions, and commit only
' when the main statement succeeded. ReferenceTypeID is never read from the table; it is looked up
' through clsParamVar. Errors go to chlHandler.Err_Handler, and the methods return default values
' instead of rethrowing.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

''' <summary>
''' All members are Shared helpers, so the class keeps no state between calls; everything comes in
''' through the label object and the connection.
''' </summary>
Public Class clsPOSLabel

#Region " Populate method POSLabel "

    ' ********************************************************************************************
    ' Procedure:            Populate_POSLabel
    ' Parameters:           dtsDataset  Daten mit welchem die POSLabel-Daten gefuellt werden
    '                       iRow        Zeilen-Index an welchem die POSLabel-Daten gelesen werden sollen
    ' ********************************************************************************************
    Public Shared Function Populate_POSLabel(ByVal dtsDataset As DataSet,
                                             ByVal typConnection As IConnectionVars,
                                             Optional ByVal iRow As Integer = 0) As cls_POSLabel

        ' The object is created up front, so an empty result or an error returns an unpopulated
        ' cls_POSLabel rather than Nothing.
        Dim typPOSLabel As New cls_POSLabel
        Dim typState As TrueFalseErrorType
        Dim drw As DataRow

        Try
            ' DatasetIsEmpty answers in three states: Error (the check failed), True (no rows) and
            ' False (rows present); only False leads to mapping.
            typState = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case typState
                Case TrueFalseErrorType.Error
                    ' The connector's stored exception is reported, and the function still returns
                    ' the empty object.
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.True
                    ' returnvalue: mot populated structure
                Case TrueFalseErrorType.False

                    ' iRow must lie inside the first table's row count. An out-of-range index or a
                    ' failed field conversion below jumps to the catch block, so the returned
                    ' object may be empty or only partly filled.
                    drw = dtsDataset.Tables(0).Rows(iRow)
                    ' ID and POSGroupID take the column values directly, so a DBNull there fails
                    ' conversion and ends in the catch block, while Name and Description use
                    ' ToString and turn DBNull into an empty string.
                    typPOSLabel.ID = drw("ID")
                    typPOSLabel.POSGroupID = drw("POSGroupID")
                    typPOSLabel.Name = drw("Name").ToString
                    typPOSLabel.Description = drw("Description").ToString

                    ' The lookup uses the Label member of ePOSAttributeReference and does not
                    ' depend on the row. Every label therefore gets the same ReferenceTypeID,
                    ' which ties it to its attributes, data bindings and click functions.
                    typPOSLabel.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.Label, False).ID

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typPOSLabel
    End Function

    ''' <summary>
    ''' Maps every row of the first table with the same field rules as Populate_POSLabel. The list
    ''' is empty on an empty DataSet or on an error.
    ''' </summary>
    Public Shared Function Populate_POSLabels(ByVal dtsDataset As DataSet,
                                              ByVal typConnection As IConnectionVars) As List(Of cls_POSLabel)

        Dim alstPOSLabels As New List(Of cls_POSLabel)
        Dim typPOSLabel As cls_POSLabel
        Dim typState As TrueFalseErrorType
        Dim drw As DataRow

        Try
            typState = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case typState
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.True
                    ' returnvalue: mot populated structure
                Case TrueFalseErrorType.False

                    ' An exception on one row stops the loop, and the list is returned holding
                    ' only the rows mapped before it.
                    For Each drw In dtsDataset.Tables(0).Rows
                        typPOSLabel = New cls_POSLabel With {
                            .ID = drw("ID")
                        }

                        typPOSLabel.ID = drw("ID")
                        typPOSLabel.POSGroupID = drw("POSGroupID")
                        typPOSLabel.Name = drw("Name").ToString
                        typPOSLabel.Description = drw("Description").ToString

                        ' The parameter lookup runs once per row, although its result is the same
                        ' each time.
                        typPOSLabel.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.Label, False).ID

                        alstPOSLabels.Add(typPOSLabel)
                    Next drw

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return alstPOSLabels
    End Function

#End Region


#Region " Update/Insert/Delete method POSLabel "

    ' ********************************************************************************************
    ' Procedure:            UpdatePOSLabel
    ' Description:          update einer POSLabel
    ' Parameters:           typPOSLabel   Eintrag welcher geupdated werden soll
    '                       typConnection Verbindung zur Datenbank
    ' ********************************************************************************************
    Public Shared Function UpdatePOSLabel(ByVal typPOSLabel As cls_POSLabel,
                                          ByVal typConnection As IConnectionVars) As Boolean

        Dim bolReturn As Boolean = False
        Dim strSQL As String

        Try
            ' The transaction is opened on the shared connector before any statement runs, so the
            ' UPDATE and the binding save below run between BeginTransaction and the commit or
            ' rollback.
            typConnection.dbcConnector.BeginTransaction()
            strSQL = clsPOSLabel.GetSQL_Update_POSLabel(typPOSLabel, typConnection)
            bolReturn = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' The bindings are saved whatever the UPDATE returned, and their result is not
            ' checked; the commit decision rests only on bolReturn.
            clsPOSDataBinding.SavePOSDataBindings(typPOSLabel.ID, typPOSLabel.ReferenceTypeID, typConnection, typPOSLabel.DataBindingList)

            ' bolReturn takes the commit's result, so a failed commit also falls into the rollback
            ' branch below.
            If bolReturn Then bolReturn = typConnection.dbcConnector.CommitTransaction()
            If Not bolReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' True only when both the UPDATE and the commit succeeded.
        Return bolReturn
    End Function

    ''' <summary>
    ''' Inserts the label row, then its attributes and data bindings, giving each child the new
    ''' label ID inside the same transaction.
    ''' </summary>
    Public Shared Function InsertPOSLabel(ByVal typPOSLabel As cls_POSLabel,
                                          ByVal typConnection As IConnectionVars) As Boolean

        Dim bolReturn As Boolean = False
        Dim strSQL As String
        Try
            typConnection.dbcConnector.BeginTransaction()
            strSQL = clsPOSLabel.GetSQL_Insert_POSLabel(typPOSLabel, typConnection)
            bolReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' The new identity is read right after the INSERT and before any child is written,
            ' because the children need it as their ReferenceID. It is read even if
            ' ExecTransaction reported failure.
            typPOSLabel.ID = typConnection.dbcConnector.Identity()
            ' Set here because the caller's object may not carry it yet, and both child loops copy
            ' it.
            typPOSLabel.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.Label, False).ID

            ' Each attribute is re-pointed at the new label and inserted; the results of the child
            ' inserts do not affect bolReturn.
            For Each typPOSAttribute As cls_POSAttribute In typPOSLabel.AttributeList
                typPOSAttribute.ReferenceID = typPOSLabel.ID
                typPOSAttribute.ReferenceTypeID = typPOSLabel.ReferenceTypeID
                clsPOSAttribute.InsertPOSAttribute(typPOSAttribute, typConnection)
            Next typPOSAttribute

            For Each typPOSDataBinding As cls_POSDataBinding In typPOSLabel.DataBindingList
                typPOSDataBinding.ReferenceID = typPOSLabel.ID
                typPOSDataBinding.ReferenceTypeID = typPOSLabel.ReferenceTypeID
                clsPOSDataBinding.InsertPOSDataBinding(typPOSDataBinding, typConnection)
            Next typPOSDataBinding

            If bolReturn Then bolReturn = typConnection.dbcConnector.CommitTransaction()
            If Not bolReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' The stored exception is cleared after being reported, so the next caller that
                ' checks GetErrorException does not see this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' The caller's object has been changed in place: ID, ReferenceTypeID and the children's
        ' references stay set even when the method returns False.
        Return bolReturn
    End Function

    ' ********************************************************************************************
    ' Procedure:            DeletePOSLabel
    ' Description:          Markiert den Eintrag als geloescht
    ' ********************************************************************************************
    Public Shared Function DeletePOSLabel(ByVal typPOSLabel As cls_POSLabel, ByVal typConnection As IConnectionVars) As Boolean

        Dim bolReturn As Boolean = False
        Dim strSQL As String

        Try
            typConnection.dbcConnector.BeginTransaction()
            ' The row is not removed; POSGroupID is set to 0 on the caller's object and written
            ' with the update SQL, so group 0 marks the deleted state.
            typPOSLabel.POSGroupID = 0
            strSQL = GetSQL_Update_POSLabel(typPOSLabel, typConnection)
            bolReturn = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' Links are removed by label ID and ReferenceTypeID, so the object should come from
            ' Populate or Insert, which both set ReferenceTypeID.
            clsPOSDataBinding.RemovePOSDataBindingLinksForControl(typPOSLabel.ID, typPOSLabel.ReferenceTypeID, typConnection)
            clsPOSClickFunction.RemovePOSClickFunctionsLinksForControl(typPOSLabel.ID, typPOSLabel.ReferenceTypeID, typConnection)

            If bolReturn Then bolReturn = typConnection.dbcConnector.CommitTransaction()
            If Not bolReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bolReturn
    End Function

    ' ********************************************************************************************
    ' Procedure:            GetSQL_Insert_POSLabel
    ' Description:          Gibt das SQL für ein Insert den POSLabel zurück
    ' ********************************************************************************************
    Public Shared Function GetSQL_Insert_POSLabel(ByVal typPOSLabel As cls_POSLabel, ByVal typConnection As IConnectionVars) As String

        ' An empty string is returned on error, so callers get no statement rather than a partial
        ' one.
        Dim strReturn As String = ""

        Try
            With typPOSLabel

                strReturn = " INSERT INTO [POSLabel] "
                strReturn &= " ( "
                ' ID is left out because the database assigns it; InsertPOSLabel reads it back
                ' through Identity.
                strReturn &= "  [POSGroupID] "
                strReturn &= ", [Name] "
                strReturn &= ", [Description] "
                strReturn &= " ) "
                strReturn &= " VALUES "
                strReturn &= " ( "
                ' POSGroupID goes in as a bare number, while Name and Description pass through the
                ' connector's Str2SQL. For POSGroupID 3 the values part starts " (   3, " followed
                ' by the two converted strings.
                strReturn &= "  " & .POSGroupID
                strReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                strReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Description)

                strReturn &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            strReturn = ""
        End Try

        Return strReturn
    End Function

    ' ********************************************************************************************
    ' Procedure:            GetSQL_Update_POSLabel
    ' Description:          Gibt das SQL für ein Update den POSLabel zurück
    ' ********************************************************************************************
    Public Shared Function GetSQL_Update_POSLabel(ByVal typPOSLabel As cls_POSLabel, ByVal typConnection As IConnectionVars) As String

        Dim strReturn As String = ""

        Try
            With typPOSLabel

                strReturn = " UPDATE [POSLabel] "
                strReturn &= " SET "
                ' All three columns are overwritten, so the object must carry the full current
                ' values, not only the changed ones.
                strReturn &= "  [POSGroupID] = " & .POSGroupID
                strReturn &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                strReturn &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)

                strReturn &= " WHERE "
                strReturn &= " [ID] "
                strReturn &= " = "
                ' For ID 12 the statement ends " WHERE  [ID]  = 12", which limits the update to
                ' that single row.
                strReturn &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            strReturn = ""
        End Try

        Return strReturn
    End Function

    ' ********************************************************************************************
    ' Procedure:            GetSQL_Delete_POSLabel
    ' Description:          Gibt das SQL für ein Delete den POSLabel zurück
    ' ********************************************************************************************
    Public Shared Function GetSQL_Delete_POSLabel(ByVal typPOSLabel As cls_POSLabel, ByVal typConnection As IConnectionVars) As String


        Dim strReturn As String = ""

        Try
            ' This is a physical delete. For ID 7 it yields " DELETE [POSLabel]  WHERE  [ID] = 7".
            strReturn = " DELETE [POSLabel] "
            strReturn &= " WHERE "
            strReturn &= " [ID] = " & typPOSLabel.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            strReturn = ""
        End Try

        Return strReturn
    End Function

#End Region


#Region " Get method <POSLabel> "

    ''' <summary>
    ''' sCondition is inserted verbatim between FROM and GROUP BY, so it must be empty or a complete
    ''' clause starting with WHERE, for example " WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetSQL_POSLabel(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            strSQL &= "  [PL].[ID] "
            strSQL &= ", [PL].[POSGroupID] "
            strSQL &= ", [PL].[Name] "
            strSQL &= ", [PL].[Description] "
            strSQL &= " FROM [POSLabel] [PL] "
            strSQL &= sCondition
            ' Grouping over all selected columns collapses identical rows into one, and it
            ' requires any condition to come before it, as placed above.
            strSQL &= " GROUP BY "
            strSQL &= "  [PL].[ID] "
            strSQL &= ", [PL].[POSGroupID] "
            strSQL &= ", [PL].[Name] "
            strSQL &= ", [PL].[Description] "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            strSQL = ""
        End Try

        Return strSQL
    End Function

    Public Shared Function GetPOSLabel(ByVal lPOSLabelID As Long, ByVal typConnection As IConnectionVars) As cls_POSLabel
        Dim typPOSLabel As New cls_POSLabel

        Try

            ' Builds the WHERE clause from the numeric ID and delegates to the string overload; if
            ' no row matches, the object comes back unpopulated.
            typPOSLabel = GetPOSLabel(" WHERE [ID] = " & lPOSLabelID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typPOSLabel
    End Function

    Public Shared Function GetPOSLabel(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_POSLabel
        Dim typPOSLabel As New cls_POSLabel
        Dim strSQL As String

        Try

            strSQL = GetSQL_POSLabel(typConnection, sSearchClause)
            ' Only the first row of the result is mapped, because Populate_POSLabel is called with
            ' its default iRow of 0.
            typPOSLabel = Populate_POSLabel(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typPOSLabel
    End Function

    Public Shared Function GetPOSLabels(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_POSLabel)
        Dim alstPOSLabels As New List(Of cls_POSLabel)
        Dim strSQL As String

        Try

            strSQL = GetSQL_POSLabel(typConnection, sSearchClause)
            ' Every matching row is mapped; the list is empty when nothing matches or an error
            ' occurs.
            alstPOSLabels = Populate_POSLabels(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return alstPOSLabels
    End Function

    ''' <summary>
    ''' Tells whether a label other than lExceptID already uses the name sCode; when editing, pass
    ''' the label's own ID so it doesn't match itself.
    ''' </summary>
    Public Shared Function IsExist_POSLabel(ByVal sCode As String,
                                            ByVal typConnection As IConnectionVars,
                                            Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bolReturn As Boolean = False
        Dim strSQL As String
        Dim dtsDataset As DataSet
        Dim typState As TrueFalseErrorType

        Try

            ' The name goes through Str2SQL, while the ID is concatenated as a number; the
            ' condition joins both with AND.
            strSQL = clsPOSLabel.GetSQL_POSLabel(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
            typState = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case typState
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    ' An error returns False, the same as "not found", so callers cannot tell the
                    ' two cases apart.
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' Reached only after an exception, because every Select branch returns; the result is then
        ' False.
        Return bolReturn
    End Function

#End Region


End Class
