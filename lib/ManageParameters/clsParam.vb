Imports LANTAVIA.Entities

''' <summary>
''' Reads [Param] rows by a condition the caller writes (" WHERE ... [ORDER BY ...]") or by ID,
''' through the handler's database object.
''' </summary>
Public Class clsParam

    ''' <summary>The first row that sWhere selects; an empty class when none.</summary>
    Public Shared Function GetParam(ByVal sWhere As String, ByVal chlHandler As CentralHandlerLibrary.IHandler) As cls_Param
        Dim lstParams As List(Of cls_Param) = GetParamList(sWhere, chlHandler)
        If lstParams.Count > 0 Then Return lstParams(0)
        Return New cls_Param
    End Function

    ''' <summary>Row lID of list sParam; an empty class when none.</summary>
    Public Shared Function GetParam(ByVal lID As Long, ByVal sParam As String, ByVal chlHandler As CentralHandlerLibrary.IHandler) As cls_Param
        Return New clsManageParameters(chlHandler).GetParamClass(sParam, lID)
    End Function

    Public Shared Function GetParamList(ByVal sWhere As String, ByVal chlHandler As CentralHandlerLibrary.IHandler) As List(Of cls_Param)
        Dim lstParams As New List(Of cls_Param)
        Try
            Dim dtsParams As DataSet = chlHandler.DatabaseObject.GetDataSet("SELECT * FROM [Param] " & sWhere)
            If dtsParams Is Nothing Then
                chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                Return lstParams
            End If
            Dim prmParameters As New clsManageParameters(chlHandler)
            For iRow As Integer = 0 To dtsParams.Tables(0).Rows.Count - 1
                lstParams.Add(prmParameters.PopulateParam(dtsParams, iRow))
            Next
        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstParams
    End Function

End Class
