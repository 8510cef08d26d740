' Maps rows of the POSImage table to cls_POSImage objects and back. The Get functions build a
' SELECT with GetSQL_POSImage, run it through the connector and pass the DataSet to the Populate
' functions. Insert, Update and Delete build SQL text with the GetSQL_ helpers and run it inside
' one connector transaction together with the related binding or click-function work.
' ReferenceTypeID comes from the POS_ATTRIBUTE_REFERENCE parameter entry for images, and together
' with the image ID it keys the data bindings and click functions. Each function catches
' exceptions, passes them to chlHandler.Err_Handler and returns a default value, so callers must
' check the returned Boolean, blank object or list.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIAGrid
Imports ManageParameters

''' <summary>
''' Has only Shared functions and keeps no state of its own. All data travels through the
''' cls_POSImage argument and the IConnectionVars connection.
''' </summary>
Public Class clsPOSImage
#Region "Populate"

    ''' <summary>
    ''' Reads row iRow of the first table into a new cls_POSImage; the default 0 takes the first
    ''' row. Both Populate functions and IsExist_POSImage treat TrueVal from DatasetIsEmpty as a
    ''' dataset with rows. With FalseVal the blank object is returned unchanged, and with
    ''' ErrorOccure the connector's stored exception is reported. An iRow past the last row throws,
    ''' and the catch returns the blank object.
    ''' </summary>
    Public Shared Function Populate_POSImage(dtsDataset As DataSet, typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSImage
        Dim typNewPOSAttribute As New cls_POSImage

        Try
            Dim typTrueFalseErr As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If typTrueFalseErr <> TrueFalseErrorType.ErrorOccure Then
                If typTrueFalseErr = TrueFalseErrorType.TrueVal Then
                    With dtsDataset.Tables(0).Rows(iRow)

                        ' CLng on a DBNull ID or POSGroupID throws, so the object comes back
                        ' holding only the fields set before the failure.
                        typNewPOSAttribute.ID = CLng(.Item("ID"))
                        typNewPOSAttribute.POSGroupID = CLng(.Item("POSGroupID"))
                        typNewPOSAttribute.Name = .Item("Name").ToString
                        typNewPOSAttribute.Description = .Item("Description").ToString

                        ' ReferenceTypeID is not a POSImage column. It is looked up from the
                        ' POS_ATTRIBUTE_REFERENCE parameter with the Image enum value, so every
                        ' image receives the same value.
                        Dim lPOSAttrRefId = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.Image, False).ID
                        typNewPOSAttribute.ReferenceTypeID = lPOSAttrRefId
                    End With

                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typNewPOSAttribute
    End Function

    ''' <summary>
    ''' Applies the same mapping as Populate_POSImage to every row of the first table, in row order.
    ''' An empty dataset or an error gives an empty list, and an exception part way through keeps
    ''' the objects already added.
    ''' </summary>
    Public Shared Function Populate_POSImages(dtsDataset As DataSet, typConnection As IConnectionVars) As List(Of cls_POSImage)
        Dim lstPOSAttributes As New List(Of cls_POSImage)
        Try
            Dim typTrueFalseErr As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If typTrueFalseErr <> TrueFalseErrorType.ErrorOccure Then
                If typTrueFalseErr = TrueFalseErrorType.TrueVal Then
                    For Each row As DataRow In dtsDataset.Tables(0).Rows
                        Dim typTemp As New cls_POSImage With {.ID = CLng(row.Item("ID"))}

                        typTemp.ID = CLng(row.Item("ID"))
                        typTemp.POSGroupID = CLng(row.Item("POSGroupID"))
                        typTemp.Name = row.Item("Name").ToString
                        typTemp.Description = row.Item("Description").ToString

                        ' The parameter lookup runs once per row and gives the same ID each time,
                        ' because its arguments never change.
                        Dim lPOSAttrRefId = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.Image, False).ID
                        typTemp.ReferenceTypeID = lPOSAttrRefId
                        lstPOSAttributes.Add(typTemp)
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstPOSAttributes
    End Function

#End Region

#Region "Exist"

    ''' <summary>
    ''' Tells whether an image other than lExceptID already uses sCode as its Name. For example,
    ''' editing image 7 named "Logo" passes lExceptID 7, so the result is True only when some other
    ''' row is also named "Logo". With the default 0, no row is left out unless one has ID 0.
    ''' </summary>
    Public Shared Function IsExist_POSImage(sCode As String, typConnection As IConnectionVars, Optional ByVal lExceptID As Int64 = 0) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim CustomerSql = GetSQL_POSImage(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim DatasetCustomer As DataSet = typConnection.dbcConnector.GetDataSet(CustomerSql)

            ' A query error returns False, the same as no match, so the result alone cannot tell
            ' the two apart.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(DatasetCustomer)
                Case TrueFalseErrorType.ErrorOccure
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.TrueVal
                    Return True
                Case TrueFalseErrorType.FalseVal
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, and then returns False.
        Return bResult
    End Function

#End Region

#Region "Update"
    ''' <summary>
    ''' Update the POS Image
    ''' </summary>
    Public Shared Function UpdatePOSImage(ByVal typPOSImage As cls_POSImage, typConnection As IConnectionVars) As Boolean
        ' Writes the row and saves its data bindings in one transaction.
        Dim bResult As Boolean = False
        Try
            ' The transaction must begin first so the UPDATE and the binding save share it, and
            ' the commit or rollback below closes it.
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = GetSQL_Update_POSImage(typPOSImage, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            'Save binding information
            clsPOSDataBinding.SavePOSDataBindings(typPOSImage.ID, typPOSImage.ReferenceTypeID, typConnection, typPOSImage.DataBindingList)
            ' Only the UPDATE result decides whether the commit is attempted.
            If bResult Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Covers both a failed UPDATE and a failed commit, and reports the connector's stored
            ' exception.
            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' Any exception, including one raised while saving bindings, rolls back the whole
            ' update.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function


#End Region

#Region "Insert Entity"
    ''' <summary>
    ''' The Insert System will insert all values, except values that are 
    ''' considered as default, if not forced.
    ''' </summary>
    ''' <param name="typPOSImage">The structure that needs to be inserted</param>
    ''' <returns>If the function is successful True is returned.</returns>
    Public Shared Function InsertPOSImage(ByVal typPOSImage As cls_POSImage, typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = GetSQL_Insert_POSImage(typPOSImage, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Identity is read right after the INSERT, with no other statement in between, so the
            ' bindings below can take the new ID as their ReferenceID.
            typPOSImage.ID = typConnection.dbcConnector.Identity
            ' The caller's ReferenceTypeID is overwritten with the image reference type before the
            ' bindings copy it.
            typPOSImage.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.Image, False).ID
            'Save binding information
            For Each typBinding In typPOSImage.DataBindingList
                ' Each binding is tied to the new image and inserted inside the open
                ' transaction. Their results do not affect the commit.
                typBinding.ReferenceID = typPOSImage.ID
                typBinding.ReferenceTypeID = typPOSImage.ReferenceTypeID
                clsPOSDataBinding.InsertPOSDataBinding(typBinding, typConnection)
            Next
            ' As in the update, only the INSERT result decides whether the commit is attempted.
            If bResult Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If

            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

#End Region

#Region "Delete"
    ''' <summary>
    ''' Delete a POSImage
    ''' </summary>
    Public Shared Function DeletePOSImage(ByVal typPOSImage As cls_POSImage, typConnection As IConnectionVars) As Boolean
        ' The row is kept: POSGroupID is set to 0 through the ordinary UPDATE, and the control's
        ' binding and click-function links are removed in the same transaction. The caller's
        ' object keeps POSGroupID 0 even when the transaction rolls back.
        Dim bResult As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            ' Must be set before the SQL is built, because GetSQL_Update_POSImage reads POSGroupID
            ' from the object.
            typPOSImage.POSGroupID = 0
            Dim sSQL As String = GetSQL_Update_POSImage(typPOSImage, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            'Delete the binding and the click funciton
            clsPOSDataBinding.RemovePOSDataBindingLinksForControl(typPOSImage.ID, typPOSImage.ReferenceTypeID, typConnection)
            clsPOSClickFunction.RemovePOSClickFunctionsLinksForControl(typPOSImage.ID, typPOSImage.ReferenceTypeID, typConnection)
            ' The link removals do not decide the commit; only the UPDATE result does.
            If bResult Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If

            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function
#End Region

#Region "SQL Strings"

    ''' <summary>
    ''' Writes POSGroupID as a bare number and passes Name and Description through Str2SQL. ID is
    ''' left out; InsertPOSImage reads the assigned value from Identity. With POSGroupID 3, the
    ''' VALUES part begins "( 3, " followed by the two converted strings. On an exception an empty
    ''' string is returned.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSImage(typPOSImage As cls_POSImage, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSImage
                sSQL = " INSERT INTO [POSImage] "
                sSQL &= " ( "
                sSQL &= "  [POSGroupID] "
                sSQL &= ", [Name] "
                sSQL &= ", [Description] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .POSGroupID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Writes all three data columns for the row whose ID equals .ID, and an ID with no row changes
    ''' nothing. For ID 12 after DeletePOSImage, the text holds SET [POSGroupID] = 0 ... WHERE [ID]
    ''' = 12.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSImage(typPOSImage As cls_POSImage, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSImage
                sSQL = " UPDATE [POSImage] "
                sSQL &= " SET "
                sSQL &= "  [POSGroupID] = " & .POSGroupID
                sSQL &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE that removes the row itself, unlike DeletePOSImage, which only detaches it
    ''' from its group.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSImage(typPOSImage As cls_POSImage, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [POSImage] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPOSImage.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is inserted as raw text between FROM and GROUP BY, so it must be empty or start
    ''' with WHERE. Its columns may be bare or qualified with [PI], because only one table is read.
    ''' </summary>
    Public Shared Function GetSQL_POSImage(typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [PI].[ID] "
            sSQL &= ", [PI].[POSGroupID] "
            sSQL &= ", [PI].[Name] "
            sSQL &= ", [PI].[Description] "
            sSQL &= " FROM [POSImage] [PI] "
            sSQL &= sCondition
            ' GROUP BY names every selected column, as SQL requires for a grouped select that has
            ' no aggregates.
            sSQL &= " GROUP BY "
            sSQL &= "  [PI].[ID] "
            sSQL &= ", [PI].[POSGroupID] "
            sSQL &= ", [PI].[Name] "
            sSQL &= ", [PI].[Description] "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

#End Region

#Region "Get"

    ''' <summary>
    ''' Wraps the clause version with a WHERE on ID. When nothing matches, the blank cls_POSImage is
    ''' returned rather than Nothing.
    ''' </summary>
    Public Shared Function GetPOSImage(lPOSImageID As Int64, typConnection As IConnectionVars) As cls_POSImage
        Dim typPOSImage As New cls_POSImage

        Try
            typPOSImage = GetPOSImage(" WHERE [ID] = " & lPOSImageID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSImage
    End Function

    ''' <summary>
    ''' sSearchClause goes straight into GetSQL_POSImage, so it must follow the same form, and only
    ''' the first returned row is mapped.
    ''' </summary>
    Public Shared Function GetPOSImage(sSearchClause As String, typConnection As IConnectionVars) As cls_POSImage
        Dim typPOSImage As New cls_POSImage
        Try
            Dim sSQL As String = GetSQL_POSImage(typConnection, sSearchClause)
            Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            typPOSImage = Populate_POSImage(dtsDataSet, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOSImage
    End Function

    ''' <summary>
    ''' Returns every matching row. An empty clause fetches all images, including those left with
    ''' POSGroupID 0 by DeletePOSImage.
    ''' </summary>
    Public Shared Function GetPOSImages(sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_POSImage)
        Dim lstPOSImages As New List(Of cls_POSImage)
        Try
            Dim sSQL As String = GetSQL_POSImage(typConnection, sSearchClause)
            Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            lstPOSImages = Populate_POSImages(dtsDataSet, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstPOSImages
    End Function

#End Region

End Class
