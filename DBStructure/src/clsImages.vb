Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Stored pictures ([Images]: logos, icons, by Name) and the conversion of pictures to and from
''' the bytes kept in image columns.
''' </summary>
Public Class clsImages

    ''' <summary>The picture held in the bytes; Nothing for no bytes or bytes that are no picture.</summary>
    Public Shared Function BytesToImage(ByVal oBytes As Object, ByVal typConnection As IConnectionVars) As Image
        Try
            If oBytes Is Nothing OrElse IsDBNull(oBytes) Then Return Nothing
            Dim bytContent As Byte() = TryCast(oBytes, Byte())
            If bytContent Is Nothing OrElse bytContent.Length = 0 Then Return Nothing
            ' The stream must stay open for the life of an Image made from it, so the picture is
            ' copied into a Bitmap of its own.
            Using stmContent As New IO.MemoryStream(bytContent)
                Using imgContent As Image = Image.FromStream(stmContent)
                    Return New Bitmap(imgContent)
                End Using
            End Using
        Catch ex As ArgumentException
            Return Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>The picture as bytes: JPEG for photos, PNG for everything else (signatures, barcodes, icons).</summary>
    Public Shared Function ImageToBytes(ByVal imgImage As Image, ByVal eDocType As EImageDocType, ByVal typConnection As IConnectionVars) As Byte()
        Try
            If imgImage Is Nothing Then Return Nothing
            Dim fmtFormat As Imaging.ImageFormat = Imaging.ImageFormat.Png
            Select Case eDocType
                Case EImageDocType.ConsignmentPhoto, EImageDocType.QAPhoto, EImageDocType.StockOrderPhoto, EImageDocType.EventScanningPhoto
                    fmtFormat = Imaging.ImageFormat.Jpeg
            End Select
            Using stmContent As New IO.MemoryStream
                imgImage.Save(stmContent, fmtFormat)
                Return stmContent.ToArray
            End Using
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    Public Shared Function Populate_Images(ByVal drwRow As DataRow, ByVal typConnection As IConnectionVars) As cls_Images
        Dim typImages As New cls_Images
        Try
            With drwRow
                typImages.ID = CLng(.Item("ID"))
                typImages.Name = .Item("Name").ToString
                If .Table.Columns.Contains("Filename") Then typImages.Filename = .Item("Filename").ToString
                If Not IsDBNull(.Item("ImageContent")) Then typImages.ImageContent = CType(.Item("ImageContent"), Byte())
                If .Table.Columns.Contains("Width") AndAlso Not IsDBNull(.Item("Width")) Then typImages.Width = CDbl(.Item("Width"))
                If .Table.Columns.Contains("Height") AndAlso Not IsDBNull(.Item("Height")) Then typImages.Height = CDbl(.Item("Height"))
                If .Table.Columns.Contains("Size") AndAlso Not IsDBNull(.Item("Size")) Then typImages.Size = CDbl(.Item("Size"))
                If .Table.Columns.Contains("ReleaseTypeID") AndAlso Not IsDBNull(.Item("ReleaseTypeID")) Then typImages.ReleaseTypeID = CLng(.Item("ReleaseTypeID"))
                If .Table.Columns.Contains("Active") AndAlso Not IsDBNull(.Item("Active")) Then typImages.Active = CType(CInt(.Item("Active")), YesNoType)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typImages
    End Function

    ''' <summary>The first stored picture sCondition (a WHERE clause) finds; an empty cls_Images (no content) when none.</summary>
    Public Shared Function GetImages(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As cls_Images
        Try
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT * FROM [Images] " & sCondition)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    Return Populate_Images(dtsData.Tables(0).Rows(0), typConnection)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New cls_Images
    End Function

End Class
