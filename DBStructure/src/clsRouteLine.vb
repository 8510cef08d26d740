' Maps rows of the RouteLines table to cls_RouteLines objects and builds the SQL text used to read
' and rewrite them. Reads go through GetSQL_RouteLines, whose text GetDataViewRouteLines,
' GetRouteLines and PopulateAllRouteLines run via typConnection.dbcConnector before
' Populate_RouteLines turns rows into objects. Writes replace all lines of a header at once:
' SaveRouteLines joins one delete and one insert per line into a single script for
' ExecTransaction. Failures are passed to typConnection.chlHandler instead of being thrown, so
' callers get empty objects, substitute SQL or default return values.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsRouteLine
    ''' <summary>
    ''' Copies row lRow of the view into a new cls_RouteLines; only Description goes through
    ''' ToString, so a null there becomes text, while any other failing conversion is caught below
    ''' and the object comes back with just the fields set before it.
    ''' </summary>
    Public Shared Function Populate_RouteLines(ByVal dtvView As DataView, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_RouteLines
        Dim typRouteLines As New cls_RouteLines
        Dim drvRow As DataRowView
        Try
            ' With no view or table there is nothing to read, so the connector's last error is
            ' reported and the empty object is returned.
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            Else
                ' An lRow outside the view makes the indexer throw; the catch reports it and the
                ' empty object is still returned.
                drvRow = dtvView(lRow)
                typRouteLines.ID = drvRow.Item("ID")
                typRouteLines.RouteHeaderID = drvRow.Item("RouteHeaderID")
                typRouteLines.ReferenceID = drvRow.Item("ReferenceID")
                typRouteLines.RefType = drvRow.Item("RefType")
                typRouteLines.Distance = drvRow.Item("Distance")
                typRouteLines.Sequence = drvRow.Item("Sequence")
                typRouteLines.Description = drvRow.Item("Description").ToString()
                drvRow = Nothing
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typRouteLines
    End Function

    ' Salva le righe di un determinato cls_RouteHeader
    Friend Overloads Shared Function SaveRouteLines(ByVal typRouteHeader As cls_RouteHeader, ByVal typConnection As IConnectionVars) As Boolean
        Dim sSQL As String
        Dim lIndex As Integer
        Try
            sSQL = ""
            'SAverealizzato per cancellazione e inserimento
            sSQL = GetSQL_Delete_RouteLines(typRouteHeader.ID, typConnection) & ControlChars.NewLine
            For Each lIndex In typRouteHeader.RouteLines.Keys
                ' Each line is stamped with the header's ID before its insert is built, so new or
                ' moved lines end up under this header.
                typRouteHeader.RouteLines(lIndex).RouteHeaderID = typRouteHeader.ID
                sSQL &= GetSQL_Insert_RouteLines(typRouteHeader.RouteLines(lIndex), typConnection) & ControlChars.NewLine
            Next
            ' ID is not among the inserted columns, so the stored rows do not keep the objects' ID
            ' values.
            Return typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            ' The function then ends without a Return, so it yields False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ' Restituisce la sequenza di codici SQL necessari all' INSERIMENTO di un cls_RouteLines
    Public Shared Function GetSQL_Insert_RouteLines(ByVal typRouteLines As cls_RouteLines, ByVal typConnection As IConnectionVars) As String
        ' Numbers are joined to the text as they are and only Description is quoted via Str2SQL;
        ' RefType goes in as the enum's integer value.
        Dim sSQL As String = ""
        Try
            With typRouteLines
                sSQL = " INSERT INTO [RouteLines] "
                sSQL &= " ( "
                sSQL &= "  [RouteHeaderID] "
                sSQL &= ", [ReferenceID] "
                sSQL &= ", [Distance] "
                sSQL &= ", [Sequence] "
                sSQL &= ", [RefType] "
                sSQL &= ", [Description] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .RouteHeaderID
                sSQL &= ", " & .ReferenceID
                sSQL &= ", " & .Distance
                sSQL &= ", " & .Sequence
                sSQL &= ", " & CInt(.RefType)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure the text returned is a call to LogCriticalError naming this method, so a
            ' script built from it runs that call in place of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ' Restituisce la sequenza di codici SQL necessari all' AGGIORNAMENTO di un cls_RouteLines
    Public Shared Function GetSQL_Update_RouteLines(ByVal typRouteLines As cls_RouteLines, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typRouteLines
                ' Every column but ID is rewritten, and the row is picked by ID alone.
                sSQL = " UPDATE [RouteLines] "
                sSQL &= " SET "
                sSQL &= "  [RouteHeaderID] = " & .RouteHeaderID
                sSQL &= ", [ReferenceID] = " & .ReferenceID
                sSQL &= ", [Distance] = " & .Distance
                sSQL &= ", [Sequence] = " & .Sequence
                sSQL &= ", [RefType] = " & CInt(.RefType)
                sSQL &= ", [Description] = " + typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ' Restituisce la sequenza di codici SQL necessari a CANCELLARE le righe di un cls_RouteHeader
    Public Shared Function GetSQL_Delete_RouteLines(ByVal lRouteHeaderID As Long, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' For lRouteHeaderID 12 this gives " DELETE [RouteLines]  WHERE  [RouteHeaderID] =
            ' 12", which removes every line of that header.
            sSQL = " DELETE [RouteLines] "
            sSQL &= " WHERE "
            sSQL &= " [RouteHeaderID] = " & lRouteHeaderID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is placed as given between the joins and ORDER BY, so it must be empty or a whole
    ''' WHERE clause, as the callers here pass.
    ''' </summary>
    Public Shared Function GetSQL_RouteLines(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = "SELECT "
            sSQL &= "   [RouteLines].ID AS ID"
            sSQL &= " , [RouteLines].RouteHeaderID AS RouteHeaderID"
            sSQL &= " , [RouteLines].ReferenceID AS ReferenceID "
            sSQL &= " , [RouteLines].RefType AS RefType"
            sSQL &= " , [RouteLines].Distance AS Distance"
            sSQL &= " , [RouteLines].Sequence AS Sequence"
            ' Code and Description depend on RefType: a depot line takes the depot's Code and
            ' Name, an area line the area's Code and Description, a waypoint line an empty code
            ' and its own Description; any other RefType gives NULL.
            sSQL &= " , CASE WHEN RefType = " & RouteTypeEnum.Depot & " THEN " & vbCrLf
            sSQL &= "    [TMS_Depot].[Code] " & vbCrLf
            sSQL &= "  WHEN RefType = " & RouteTypeEnum.Area & " THEN " & vbCrLf
            sSQL &= "    [PickupDeliveryArea].[Code] " & vbCrLf
            sSQL &= "  WHEN RefType = " & RouteTypeEnum.WayPoint & " THEN " & vbCrLf
            sSQL &= "    '' " & vbCrLf
            sSQL &= "  END AS [Code] "
            sSQL &= " , CASE WHEN RefType = " & RouteTypeEnum.Depot & " THEN " & vbCrLf
            sSQL &= "    [TMS_Depot].[Name] " & vbCrLf
            sSQL &= "  WHEN RefType = " & RouteTypeEnum.Area & " THEN " & vbCrLf
            sSQL &= "    [PickupDeliveryArea].[Description] " & vbCrLf
            sSQL &= "  WHEN RefType = " & RouteTypeEnum.WayPoint & " THEN " & vbCrLf
            sSQL &= "    [RouteLines].[Description] " & vbCrLf
            sSQL &= "  END AS [Description] "
            sSQL &= " , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_LineType", "P_LineType_ML", "RefTypeCode")
            sSQL &= " FROM RouteLines"
            ' RefType is part of each join condition, so a ReferenceID is only matched in the
            ' table of its own type, and LEFT JOIN keeps lines that match nothing.
            sSQL &= " LEFT JOIN [TMS_Depot] ON ReferenceID = TMS_Depot.ID AND RefType = " & RouteTypeEnum.Depot
            sSQL &= " LEFT JOIN [PickupDeliveryArea] ON ReferenceID = PickupDeliveryArea.ID AND RefType = " & RouteTypeEnum.Area
            ' The parameter row of group ROUTE_CODE_LINE_TYPE whose NumField1 equals the line's
            ' RefType supplies the RefTypeCode column built above.
            sSQL &= " LEFT JOIN [Param] AS [P_LineType] ON [P_LineType].[Param] = " & typConnection.dbcConnector.Str2SQL("ROUTE_CODE_LINE_TYPE")
            sSQL &= "   AND [P_LineType].[NumField1] = RouteLines.RefType "
            sSQL &= " LEFT JOIN [Param_ML] AS [P_LineType_ML] ON [P_LineType_ML].[ParamID] = [P_LineType].[ID] "
            sSQL &= sCondition
            sSQL &= " ORDER BY [Sequence] "
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetDataViewRouteLines(ByVal lRouteHeaderID As Long, ByVal typConnection As IConnectionVars) As DataView
        Dim sSQL As String = ""
        Dim dtsDataset As DataSet
        Dim dtvView As New DataView
        Try
            ' Only the lines of one header are read, ordered by Sequence.
            sSQL = GetSQL_RouteLines(typConnection, " WHERE [RouteHeaderID] = " & lRouteHeaderID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only an error result stops here; an empty result still goes on and yields a view
            ' over an empty table.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Null Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            Else
                gcmlFunction.SetDefault(dtsDataset, "")
                ' After SetDefault has run on the dataset, the Sequence column alone has its
                ' default reset to Nothing.
                dtsDataset.Tables(0).Columns("Sequence").DefaultValue = Nothing
                dtvView = New DataView(dtsDataset.Tables(0))
                dtvView.Sort = "Sequence"
            End If
            ' On error the function returns an empty DataView, but after an exception it falls off
            ' the end and returns Nothing.
            Return dtvView
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' sSearchClause must be a WHERE clause, and only the first row by Sequence is used; with no
    ''' match, reading index 0 fails inside Populate_RouteLines, which reports it and returns an
    ''' empty object.
    ''' </summary>
    Public Shared Function GetRouteLines(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_RouteLines
        Dim typRouteLines As New cls_RouteLines
        Dim sSQL As String = ""
        Try
            sSQL = GetSQL_RouteLines(typConnection, sSearchClause)
            typRouteLines = Populate_RouteLines(typConnection.dbcConnector.GetDataView(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typRouteLines
    End Function

    ' Popolamento della collection cls di RouteLines
    Public Overloads Shared Sub PopulateAllRouteLines(ByVal typRouteHeader As cls_RouteHeader, ByVal typConnection As IConnectionVars)
        Dim sSQL As String = ""
        Dim dtsDataset As DataSet
        Dim typRouteLines As cls_RouteLines
        Dim lIndex As Integer
        Dim dtvView As DataView
        Try
            ' The collection is not cleared first, so calling this twice for one header adds the
            ' lines again.
            sSQL = GetSQL_RouteLines(typConnection, "WHERE RouteHeaderID = " & typRouteHeader.ID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Null
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.False
                    dtvView = New DataView(dtsDataset.Tables(0))
                    For lIndex = 0 To dtvView.Count - 1
                        typRouteLines = Populate_RouteLines(dtvView, typConnection, lIndex)
                        ' Lines are keyed by Sequence; if Add rejects a repeated key, the
                        ' exception ends the loop, is reported, and the lines added so far stay.
                        typRouteHeader.RouteLines.Add(typRouteLines.Sequence, typRouteLines)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

End Class
