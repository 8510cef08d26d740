' Reads rows of the TMS_POP_CNItemLine table, joined through its manifest line to the consignment,
' into cls_TMS_POP_CNItemLine objects, and builds and runs insert, update and delete SQL for that
' table. The Get functions build a SELECT with GetSQL_TMS_POP_CNItemLine, fetch a DataSet through
' typConnection.dbcConnector and hand it to the Populate functions. Insert and Update wrap a SQL
' builder in a begin, execute, commit sequence on the same connector and roll back on failure.
' Errors are reported through typConnection.chlHandler.Err_Handler instead of being thrown, so
' callers get default objects, empty lists, empty strings or False. An event-args type carrying
' consignment IDs and the connection is also defined here.
Imports System.Data.SqlClient
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports System.Reflection

''' <summary>
''' Carries a list of consignment IDs together with the connection to whoever handles a reprice
''' event; the constructor sets both.
''' </summary>
Public Class RepriceRequiredEventArgs
    Inherits EventArgs

    Private _RepriceConsignments As List(Of Long)
    Private _Connection As IConnectionVars

    ''' <summary>
    ''' The getter and setter pass the list reference through as is, so changes made to the list by
    ''' a handler are seen by whoever else holds it.
    ''' </summary>
    Public Property RepriceConsignments As List(Of Long)
        Get
            Return _RepriceConsignments
        End Get
        Set(ByVal Value As List(Of Long))
            _RepriceConsignments = Value
        End Set
    End Property

    Public Property Connection As IConnectionVars
        Get
            Return _Connection
        End Get
        Set(ByVal Value As IConnectionVars)
            _Connection = Value
        End Set
    End Property


    Public Sub New(ByVal lstRepriceConsignments As List(Of Long), typConnection As IConnectionVars)
        RepriceConsignments = lstRepriceConsignments
        Connection = typConnection
    End Sub
End Class

''' <summary>
''' Holds only Shared functions and no state of its own; every database call and error report goes
''' through the IConnectionVars passed in.
''' </summary>
Public Class clsTMSPOPCNItemLine
    ''' <summary>
    ''' Converts every row of the first table into an object. An empty dataset or a connector error
    ''' gives an empty list. If a row fails conversion, the rows converted before it are still
    ''' returned and the rest are skipped.
    ''' </summary>
    Public Shared Function Populate_TMS_POP_CNItemLines(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_POP_CNItemLine)
        Dim typTMS_POP_CNItemLines As New List(Of cls_TMS_POP_CNItemLine)
        Dim dtrDatarow As DataRow
        Dim typTMS_POP_CNItemLine As cls_TMS_POP_CNItemLine
        Dim tfeResult As TrueFalseErrorType

        Try

            ' DatasetIsEmpty answers with three states: Error_ is reported using the connector's
            ' stored exception, True_ leaves quietly with the empty list, and only the remaining
            ' case goes on to read rows.
            tfeResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If tfeResult = TrueFalseErrorType.Error_ Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Exit Try
            ElseIf tfeResult = TrueFalseErrorType.True_ Then
                Exit Try
            End If

            With dtsDataset.Tables(0)
                For Each dtrDatarow In .Rows
                    typTMS_POP_CNItemLine = New cls_TMS_POP_CNItemLine
                    With dtrDatarow
                        ' These columns must be non-null: CLng on a DBNull throws, which jumps to
                        ' the Catch and stops the loop.
                        typTMS_POP_CNItemLine.ID = CLng(.Item("ID"))
                        typTMS_POP_CNItemLine.CNItemLineID = CLng(.Item("CNItemLineID"))
                        typTMS_POP_CNItemLine.ReasonID = CLng(.Item("ReasonID"))
                        ' DBNull.ToString gives an empty string, so a NULL note becomes "" rather
                        ' than failing.
                        typTMS_POP_CNItemLine.ReasonNote = .Item("ReasonNote").ToString()
                        typTMS_POP_CNItemLine.POPID = CLng(.Item("POPID"))
                        typTMS_POP_CNItemLine.ManifestLineID = CLng(.Item("ManifestLineID"))
                        ' When the column is NULL, ProcessedDatetime keeps the Date default of the
                        ' new object.
                        If Not IsDBNull(.Item("ProcessedDatetime")) Then
                            typTMS_POP_CNItemLine.ProcessedDatetime = CDate(.Item("ProcessedDatetime"))
                        End If
                        typTMS_POP_CNItemLine.TailLiftOnPickupFlag = CType(.Item("TailLiftOnPickupFlag"), YesNoType)
                        typTMS_POP_CNItemLine.SideLoaderOnPickupFlag = CType(.Item("SideLoaderOnPickupFlag"), YesNoType)


                        ' These four columns only exist when the SELECT came from
                        ' GetSQL_TMS_POP_CNItemLine, so datasets from other queries still load.
                        ' The LEFT JOINs return NULL here when the manifest line or consignment is
                        ' missing, which the IsDBNull checks cover.
                        If dtsDataset.Tables(0).Columns.Contains("FreightTypeID") Then
                            If Not IsDBNull(.Item("FreightTypeID")) Then
                                typTMS_POP_CNItemLine._FreightTypeID = CLng(.Item("FreightTypeID"))
                            End If
                        End If
                        If dtsDataset.Tables(0).Columns.Contains("ConsignmentID") Then
                            If Not IsDBNull(.Item("ConsignmentID")) Then
                                typTMS_POP_CNItemLine._ConsignmentID = CLng(.Item("ConsignmentID"))
                            End If
                        End If
                        If dtsDataset.Tables(0).Columns.Contains("ConsignTailLiftOnPickupFlag") Then
                            If Not IsDBNull(.Item("ConsignTailLiftOnPickupFlag")) Then
                                typTMS_POP_CNItemLine._ConsignTailLiftOnPickupFlag = CType(.Item("ConsignTailLiftOnPickupFlag"), YesNoType)
                            End If
                        End If
                        If dtsDataset.Tables(0).Columns.Contains("ConsignSideLoaderOnPickupFlag") Then
                            If Not IsDBNull(.Item("ConsignSideLoaderOnPickupFlag")) Then
                                typTMS_POP_CNItemLine._ConsignSideLoaderOnPickupFlag = CType(.Item("ConsignSideLoaderOnPickupFlag"), YesNoType)
                            End If
                        End If

                    End With
                    ' The object is added only after all of its fields are set, so a row that
                    ' throws part way through never appears in the list.
                    typTMS_POP_CNItemLines.Add(typTMS_POP_CNItemLine)

                Next
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_POP_CNItemLines
    End Function

    ''' <summary>
    ''' Reads the single row at iRow, defaulting to the first. Unlike the list version it does not
    ''' read FreightTypeID, ConsignmentID or the two consignment flag columns. An empty dataset or
    ''' any error returns a new, default object.
    ''' </summary>
    Public Shared Function Populate_TMS_POP_CNItemLine(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TMS_POP_CNItemLine
        Dim typTMS_POP_CNItemLine As New cls_TMS_POP_CNItemLine
        Dim dtrDatarow As DataRow
        Dim tfeResult As TrueFalseErrorType

        Try

            tfeResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If tfeResult = TrueFalseErrorType.Error_ Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Exit Try
            ElseIf tfeResult = TrueFalseErrorType.True_ Then
                Exit Try
            End If

            With dtsDataset.Tables(0)
                ' An iRow past the last row throws, and the Catch reports it; the object is then
                ' returned with default values.
                dtrDatarow = .Rows(iRow)
                With dtrDatarow
                    typTMS_POP_CNItemLine.ID = CLng(.Item("ID"))
                    typTMS_POP_CNItemLine.CNItemLineID = CLng(.Item("CNItemLineID"))
                    typTMS_POP_CNItemLine.ReasonID = CLng(.Item("ReasonID"))
                    typTMS_POP_CNItemLine.ReasonNote = .Item("ReasonNote").ToString()
                    typTMS_POP_CNItemLine.POPID = CLng(.Item("POPID"))
                    typTMS_POP_CNItemLine.ManifestLineID = CLng(.Item("ManifestLineID"))
                    If Not IsDBNull(.Item("ProcessedDatetime")) Then
                        typTMS_POP_CNItemLine.ProcessedDatetime = CDate(.Item("ProcessedDatetime"))
                    End If
                    typTMS_POP_CNItemLine.TailLiftOnPickupFlag = CType(.Item("TailLiftOnPickupFlag"), YesNoType)
                    typTMS_POP_CNItemLine.SideLoaderOnPickupFlag = CType(.Item("SideLoaderOnPickupFlag"), YesNoType)
                End With
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_POP_CNItemLine
    End Function

#Region " Update / Insert / Delete "

    ''' <summary>
    ''' Runs the update in its own transaction and returns True only when both the statement and the
    ''' commit succeed.
    ''' </summary>
    Public Shared Function UpdateTMS_POP_CNItemLine(ByVal typTMS_POP_CNItemLine As cls_TMS_POP_CNItemLine, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Dim sSQL As String
        Try

            sSQL = ""

            ' The transaction is opened before the SQL is built, so every path after this point
            ' either commits or rolls back.
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_TMS_POP_CNItemLine(typTMS_POP_CNItemLine, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commit is attempted only after a successful execute; a failed commit also falls into
            ' the rollback branch below.
            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()

            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                ' The connector's stored exception is reported here but not cleared, unlike in
                ' InsertTMS_POP_CNItemLine.
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function
    ''' <summary>
    ''' Inserts one row in its own transaction. ID is not in the column list, so the object's ID is
    ''' neither sent nor updated by this call.
    ''' </summary>
    Public Shared Function InsertTMS_POP_CNItemLine(ByVal typTMS_POP_CNItemLine As cls_TMS_POP_CNItemLine, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Dim sSQL As String
        Try

            sSQL = ""

            typConnection.dbcConnector.BeginTransaction()


            sSQL = GetSQL_Insert_TMS_POP_CNItemLine(typTMS_POP_CNItemLine, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)


            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()

            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Clears the exception just reported so that it is no longer held by the
                ' connector.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Builds the INSERT text for one object, or returns "" when ReasonNote is empty or building
    ''' fails.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_POP_CNItemLine(ByVal typTMS_POP_CNItemLine As cls_TMS_POP_CNItemLine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_POP_CNItemLine
                ' An empty ReasonNote is reported and "" is returned, which
                ' InsertTMS_POP_CNItemLine then passes to ExecTransaction. The update builder has
                ' no such check.
                If .ReasonNote = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, "[ReasonNote] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                ' The column list and the VALUES list are written in the same order, so adding a
                ' column means adding it at the same position in both.
                sSQL = " INSERT INTO [TMS_POP_CNItemLine] "
                sSQL &= " ( "
                sSQL &= "  [CNItemLineID] "
                sSQL &= ", [ReasonID] "
                sSQL &= ", [ReasonNote] "
                sSQL &= ", [POPID] "
                sSQL &= ", [ManifestLineID] "
                sSQL &= ", [ProcessedDatetime] "
                sSQL &= ", [TailLiftOnPickupFlag] "
                sSQL &= ", [SideLoaderOnPickupFlag] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Numeric IDs are concatenated as they are; only the note and the date are
                ' formatted through Str2SQL and Date2SQL.
                sSQL &= "  " & .CNItemLineID
                sSQL &= ", " & .ReasonID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ReasonNote)
                sSQL &= ", " & .POPID
                sSQL &= ", " & .ManifestLineID
                ' An object whose ProcessedDatetime was NULL when loaded carries the Date default,
                ' and that value is what Date2SQL receives here.
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ProcessedDatetime)
                ' Enum flags joined with & are written as their numeric values.
                sSQL &= ", " & .TailLiftOnPickupFlag
                sSQL &= ", " & .SideLoaderOnPickupFlag
                sSQL &= " ) "
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites every column from the object's current values, matched on ID. For example, an
    ''' object with ID 42 ends with " WHERE  [ID]  = 42", and any field left at its default
    ''' overwrites the stored value.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_POP_CNItemLine(ByVal typTMS_POP_CNItemLine As cls_TMS_POP_CNItemLine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typTMS_POP_CNItemLine
                sSQL = " UPDATE [TMS_POP_CNItemLine] "
                sSQL &= " SET "
                sSQL &= "  [CNItemLineID] = " & .CNItemLineID
                sSQL &= ", [ReasonID] = " & .ReasonID
                sSQL &= ", [ReasonNote] = " & typConnection.dbcConnector.Str2SQL(.ReasonNote)
                sSQL &= ", [POPID] = " & .POPID
                sSQL &= ", [ManifestLineID] = " & .ManifestLineID
                sSQL &= ", [ProcessedDatetime] = " & typConnection.dbcConnector.Date2SQL(.ProcessedDatetime)
                sSQL &= ", [TailLiftOnPickupFlag] = " & .TailLiftOnPickupFlag
                sSQL &= ", [SideLoaderOnPickupFlag] = " & .SideLoaderOnPickupFlag
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the DELETE text for the object's ID; nothing in this class executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_POP_CNItemLine(ByVal typTMS_POP_CNItemLine As cls_TMS_POP_CNItemLine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TMS_POP_CNItemLine] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typTMS_POP_CNItemLine.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

#End Region

#Region " Gets "


    ''' <summary>
    ''' Builds the SELECT used by both Get functions. sCondition is appended directly after the
    ''' joins, so it must start with a space and its own WHERE or ORDER BY. The consignment columns
    ''' are aliased so that they do not clash with the item line's own ID and flag columns.
    ''' </summary>
    Public Shared Function GetSQL_TMS_POP_CNItemLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [TMS_POP_CNItemLine].[ID] "
            sSQL &= ", [TMS_POP_CNItemLine].[CNItemLineID] "
            sSQL &= ", [TMS_POP_CNItemLine].[ReasonID] "
            sSQL &= ", [TMS_POP_CNItemLine].[ReasonNote] "
            sSQL &= ", [TMS_POP_CNItemLine].[POPID] "
            sSQL &= ", [TMS_POP_CNItemLine].[ManifestLineID] "
            sSQL &= ", [TMS_POP_CNItemLine].[ProcessedDatetime] "
            sSQL &= ", [TMS_POP_CNItemLine].[TailLiftOnPickupFlag] "
            sSQL &= ", [TMS_POP_CNItemLine].[SideLoaderOnPickupFlag] "
            sSQL &= ", TMS_Consignment.ID AS ConsignmentID "
            sSQL &= ", TMS_Consignment.FreightTypeID "
            sSQL &= ", TMS_Consignment.TailLiftOnPickupFlag AS ConsignTailLiftOnPickupFlag "
            sSQL &= ", TMS_Consignment.SideLoaderOnPickupFlag AS ConsignSideLoaderOnPickupFlag "
            sSQL &= " FROM [TMS_POP_CNItemLine] "
            ' LEFT JOINs keep item lines that have no manifest line or consignment; their
            ' consignment columns then come back NULL.
            sSQL &= " LEFT JOIN TMS_ManifestLine ON TMS_ManifestLine.ID = TMS_POP_CNItemLine.ManifestLineID "
            sSQL &= " LEFT JOIN TMS_Consignment ON TMS_Consignment.ID= TMS_ManifestLine.ConsignmentID "
            sSQL &= sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL
    End Function

    Public Shared Function GetTMS_POP_CNItemLine(lTMS_POP_CNItemLineID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_POP_CNItemLine
        Dim typTMS_POP_CNItemLine As New cls_TMS_POP_CNItemLine

        Try
            ' The ID column is qualified with the table name because the joined tables also have
            ' an ID column. For example, ID 42 appends " WHERE [TMS_POP_CNItemLine].[ID] = 42".
            typTMS_POP_CNItemLine = GetTMS_POP_CNItemLine(" WHERE [TMS_POP_CNItemLine].[ID] = " & lTMS_POP_CNItemLineID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_POP_CNItemLine
    End Function

    ''' <summary>
    ''' Takes the first matching row only: extra matches are ignored, and no match gives a default
    ''' object.
    ''' </summary>
    Public Shared Function GetTMS_POP_CNItemLine(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_POP_CNItemLine
        Dim typTMS_POP_CNItemLine As New cls_TMS_POP_CNItemLine
        Dim sSQL As String = ""
        Dim dtsDataset As DataSet

        Try


            sSQL = GetSQL_TMS_POP_CNItemLine(typConnection, sSearchClause)

            ' The DataSet is passed straight on, leaving empty and error results to the Populate
            ' function's checks.
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            typTMS_POP_CNItemLine = Populate_TMS_POP_CNItemLine(dtsDataset, typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_POP_CNItemLine
    End Function

    ''' <summary>
    ''' Returns every matching row as an object, or an empty list when nothing matches or an error
    ''' is reported.
    ''' </summary>
    Public Shared Function GetTMS_POP_CNItemLines(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_POP_CNItemLine)
        Dim typTMS_POP_CNItemLines As New List(Of cls_TMS_POP_CNItemLine)
        Dim sSQL As String = ""
        Dim dtsDataset As DataSet

        Try


            sSQL = GetSQL_TMS_POP_CNItemLine(typConnection, sSearchClause)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            typTMS_POP_CNItemLines = Populate_TMS_POP_CNItemLines(dtsDataset, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_POP_CNItemLines
    End Function

#End Region


End Class
