' Maps rows of the SignatureImage table to and from signature image entities. Reads go through
' GetSignatureImage, which builds a SELECT with GetSQL_SignatureImage, fetches a dataset through
' the connection's connector and hands it to Populate_SignatureImage to fill one entity. Writes go
' through InsertSignatureImage and UpdateSignatureImage, which build their SQL with the matching
' GetSQL_ function and pass the image content separately in a hashtable keyed by the same
' parameter name the SQL uses. Errors are reported through the connection's handler rather than
' thrown, so callers get a default entity, False or a logging statement instead of an exception.
Imports LANTAVIA
Imports LANTAVIA.Enums

Public Class clsSignatureImage

#Region "Populate Screen/Form Object from recordset"
    ''' <summary>
    ''' Fills the entity from row lRow of the first table, which defaults to the first row. When the
    ''' connector reports the dataset as empty, the new, unfilled entity is returned; when it
    ''' reports Unavailable, the connector's last error is passed to the handler. A database null
    ''' image gives Nothing; otherwise the raw bytes go through clsImages.BytesToImage. An lRow
    ''' beyond the row count throws and is caught, and the caller gets back whatever fields were set
    ''' before the failure.
    ''' </summary>
    Public Shared Function Populate_SignatureImage(dtsDataset As DataSet, typConnection As Interfaces.IConnectionVars, Optional lRow As Long = 0) As LANTAVIA.Entities.cls_SignatureImage
        Dim typSignatureImage As New LANTAVIA.Entities.cls_SignatureImage
        Try
            Dim enmIsEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If enmIsEmpty <> TrueFalseErrorType.Unavailable Then
                If enmIsEmpty = TrueFalseErrorType.False Then
                    With dtsDataset.Tables(0).Rows(lRow)
                        typSignatureImage.ID = .Item("ID")
                        If IsDBNull(.Item("ImageContent")) Then
                            typSignatureImage.ImageContent = Nothing
                        Else
                            typSignatureImage.ImageContent = clsImages.BytesToImage(CType(.Item("ImageContent"), [Byte]()), typConnection)
                        End If
                        typSignatureImage.ReferenceID = .Item("ReferenceID")
                        typSignatureImage.ReferenceTypeEnum = .Item("ReferenceTypeEnum")
                        typSignatureImage.InvoiceID = .Item("InvoiceID")
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSignatureImage
    End Function
#End Region

#Region "Create INSERT, UPDATE, DELETE & SELECT Statements"
    ''' <summary>
    ''' Builds the UPDATE statement, then supplies ImageContent under sImageName, so the placeholder
    ''' in the SQL and the hashtable key name the same parameter; changing one without the other
    ''' leaves the placeholder unbound. Returns the connector's result, or False if an exception is
    ''' caught, and reports a failed execution with the connector's error.
    ''' </summary>
    Public Shared Function UpdateSignatureImage(typSignatureImage As LANTAVIA.Entities.cls_SignatureImage, typConnection As Interfaces.IConnectionVars,
                                Optional sImageName As String = "@SignatureImage") As Boolean
        UpdateSignatureImage = False
        Try
            Dim sSQL As String = ""

            'Get the full SQL Update SignatureImage
            sSQL = GetSQL_Update_SignatureImage(typSignatureImage, sImageName, typConnection)

            'Create the hashtable
            Dim hshTable As New Hashtable

            'Add Byte Array here:
            hshTable(sImageName) = typSignatureImage.ImageContent

            'Update the table
            UpdateSignatureImage = typConnection.dbcConnector.ExecSQL(sSQL, hshTable)

            If Not UpdateSignatureImage Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same flow as UpdateSignatureImage but with the INSERT statement; ID is not part of the
    ''' column list, and the entity's ID is left unchanged after the insert.
    ''' </summary>
    Public Shared Function InsertSignatureImage(typSignatureImage As LANTAVIA.Entities.cls_SignatureImage, typConnection As Interfaces.IConnectionVars,
                                Optional sImageName As String = "@SignatureImage") As Boolean
        InsertSignatureImage = False
        Try
            Dim sSQL As String = ""

            'Get the full SQL Insert SignatureImage
            sSQL = GetSQL_Insert_SignatureImage(typSignatureImage, sImageName, typConnection)

            'Create the hashtable
            Dim hshTable As New Hashtable

            'Add Byte Array here:
            hshTable(sImageName) = typSignatureImage.ImageContent


            'Insert the table
            InsertSignatureImage = typConnection.dbcConnector.ExecSQL(sSQL, hshTable)

            If Not InsertSignatureImage Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Insert_SignatureImage(typSignatureImage As LANTAVIA.Entities.cls_SignatureImage, sImageName As String, typConnection As Interfaces.IConnectionVars) As String
        GetSQL_Insert_SignatureImage = ""

        Try
            With typSignatureImage
                'Generate the INSERT sql
                GetSQL_Insert_SignatureImage = " INSERT INTO [SignatureImage] "
                GetSQL_Insert_SignatureImage += " ( "
                GetSQL_Insert_SignatureImage += ("" & "  [ImageContent] ")
                GetSQL_Insert_SignatureImage += ("" & ", [ReferenceID] ")
                GetSQL_Insert_SignatureImage += ("" & ", [ReferenceTypeEnum] ")
                GetSQL_Insert_SignatureImage += ("" & ", [InvoiceID] ")
                GetSQL_Insert_SignatureImage += " ) "
                GetSQL_Insert_SignatureImage += " VALUES "
                GetSQL_Insert_SignatureImage += " ( "
                GetSQL_Insert_SignatureImage += ("" & "  " & sImageName)
                GetSQL_Insert_SignatureImage += ("" & ", " & .ReferenceID)
                GetSQL_Insert_SignatureImage += ("" & ", " & CInt(.ReferenceTypeEnum))
                GetSQL_Insert_SignatureImage += ("" & ", " & .InvoiceID)
                GetSQL_Insert_SignatureImage += " ) "
            End With
        Catch ex As Exception
            GetSQL_Insert_SignatureImage = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the insert builder plus a WHERE on ID, so an entity whose ID matches no row
    ''' updates nothing. With ID 12 and the values above, the text ends in [InvoiceID] = 9 WHERE
    ''' [ID] = 12.
    ''' </summary>
    Public Shared Function GetSQL_Update_SignatureImage(typSignatureImage As LANTAVIA.Entities.cls_SignatureImage, sImageName As String, typConnection As Interfaces.IConnectionVars) As String

        GetSQL_Update_SignatureImage = ""

        Try
            With typSignatureImage
                'Generate the UPDATE sql
                GetSQL_Update_SignatureImage = " UPDATE [SignatureImage] "
                GetSQL_Update_SignatureImage += " SET "
                GetSQL_Update_SignatureImage += ("" & "  [ImageContent] = " & sImageName)
                GetSQL_Update_SignatureImage += ("" & ", [ReferenceID] = " & .ReferenceID)
                GetSQL_Update_SignatureImage += ("" & ", [ReferenceTypeEnum] = " & CInt(.ReferenceTypeEnum))
                GetSQL_Update_SignatureImage += ("" & ", [InvoiceID] = " & .InvoiceID)
                GetSQL_Update_SignatureImage += " WHERE "
                GetSQL_Update_SignatureImage += " [ID] "
                GetSQL_Update_SignatureImage += " = "
                GetSQL_Update_SignatureImage += CStr(.ID)

            End With
        Catch ex As Exception
            GetSQL_Update_SignatureImage = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Builds a DELETE keyed on ID alone; unlike insert and update it takes no image parameter, and
    ''' the caller runs the returned text itself.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SignatureImage(typSignatureImage As LANTAVIA.Entities.cls_SignatureImage, typConnection As Interfaces.IConnectionVars) As String
        GetSQL_Delete_SignatureImage = ""

        Try
            GetSQL_Delete_SignatureImage = " DELETE [SignatureImage] "
            GetSQL_Delete_SignatureImage += " WHERE "
            GetSQL_Delete_SignatureImage += (" [ID] = " & typSignatureImage.ID)
        Catch ex As Exception
            GetSQL_Delete_SignatureImage = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must carry its own WHERE or
    ''' ORDER BY keyword; an empty condition selects every row. The columns listed here are the
    ''' names Populate_SignatureImage reads.
    ''' </summary>
    Public Shared Function GetSQL_SignatureImage(typConnection As Interfaces.IConnectionVars, Optional sCondition As String = "") As String
        GetSQL_SignatureImage = ""
        Try
            GetSQL_SignatureImage = " SELECT "
            GetSQL_SignatureImage += "  [ID] "
            GetSQL_SignatureImage += ", [ImageContent] "
            GetSQL_SignatureImage += ", [ReferenceID] "
            GetSQL_SignatureImage += ", [ReferenceTypeEnum] "
            GetSQL_SignatureImage += ", [InvoiceID] "
            GetSQL_SignatureImage += " FROM [SignatureImage] "
            GetSQL_SignatureImage += sCondition
        Catch ex As Exception
            GetSQL_SignatureImage = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Get table populated"
    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the string overload; if no row matches, a
    ''' blank entity comes back, because Populate_SignatureImage leaves it unfilled for an empty
    ''' dataset.
    ''' </summary>
    Friend Shared Function GetSignatureImage(lSignatureImageID As Long, typConnection As Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_SignatureImage
        GetSignatureImage = New LANTAVIA.Entities.cls_SignatureImage
        Try
            GetSignatureImage = GetSignatureImage(" WHERE [ID] = " & lSignatureImageID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Populate_SignatureImage is called without a row index, so when several rows match, only the
    ''' first is returned. The blank entity created first is what callers receive if the fetch
    ''' throws.
    ''' </summary>
    Friend Shared Function GetSignatureImage(sSearchClause As String, typConnection As Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_SignatureImage
        GetSignatureImage = New LANTAVIA.Entities.cls_SignatureImage
        Try
            'Create the sql 
            Dim sSQL As String = ""
            sSQL = clsSignatureImage.GetSQL_SignatureImage(typConnection, sSearchClause)

            'Get the dataset and populate SignatureImage
            GetSignatureImage = Populate_SignatureImage(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

End Class
