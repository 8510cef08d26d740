' Maps rows of the WMS_PalletLoadLine table to pallet load line entities and back by building SQL
' text and passing it to the connector in typConnection. Reads build a SELECT (or load a stored
' grid statement for a whole load), fetch a DataSet, wrap its first table in a DataView and hand
' row indexes to Populate_WMS_PalletLoadLine. Writes build INSERT, UPDATE or DELETE text with the
' GetSQL_ builders and run it singly through ExecSQL or, in SaveLines, statement by statement
' through ExecTransaction. Exceptions are caught and passed to chlHandler.Err_Handler, after which
' the methods return a blank entity, an empty list, Nothing or False.
Imports System.Data
Imports System.Data.OleDb
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Interfaces.Enums
Imports LANTAVIA.Interfaces.Globals
Imports LANTAVIA.Interfaces.BusinessObjects
Imports LANTAVIA.Connections
Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' Has only shared members and keeps no state; every call takes its connector and error handler
''' from the IConnectionVars passed in.
''' </summary>
Public Class clsPalletLoadLine
   ''' <summary>
   ''' Copies row iRow of the view into a new entity. A missing view or table reports the
   ''' connector's last error, and an iRow at or past Count returns the blank entity untouched, e.g.
   ''' a 2-row view with iRow 2 fills nothing.
   ''' </summary>
   Public Shared Function Populate_WMS_PalletLoadLine(ByVal dtvLines As DataView, _
                                                      ByVal typConnection As IConnectionVars, _
                                                      Optional ByVal iRow As Integer = 0) As LANTAVIA.Entities.cls_WMS_PalletLoadLine
      Dim typWMS_PalletLoadLine As New LANTAVIA.Entities.cls_WMS_PalletLoadLine

      Try
         If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
         Else
            If dtvLines.Count > iRow Then
               With dtvLines.Item(iRow)
                  ' These column names must be present in the row, as returned by
                  ' GetSQL_WMS_PalletLoadLine or the grid statement; a missing column throws and
                  ' lands in the Catch with the entity partly filled.
                  typWMS_PalletLoadLine.ID = .Item("ID")
                  typWMS_PalletLoadLine.PalletLoadID = .Item("PalletLoadID")
                  typWMS_PalletLoadLine.PackageID = .Item("PackageID")
                  typWMS_PalletLoadLine.SalesOrderLineID = .Item("SalesOrderLineID")
                  ' SalesOrderID and PalletNo come from the joined tables, not from
                  ' WMS_PalletLoadLine, and neither the insert nor the update builder writes them
                  ' back.
                  typWMS_PalletLoadLine._SalesOrderID = .Item("SalesOrderID")
                  ' ToString turns a DBNull from the LEFT JOIN, where no package matches, into an
                  ' empty string.
                  typWMS_PalletLoadLine._PalletNo = .Item("PalletNo").ToString
               End With
            End If
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return typWMS_PalletLoadLine
   End Function

   ''' <summary>
   ''' Runs the UPDATE for the entity's ID through ExecSQL; a False result is reported with the
   ''' connector's last error and also returned to the caller.
   ''' </summary>
   Public Shared Function UpdateWMS_PalletLoadLine(ByVal typWMS_PalletLoadLine As LANTAVIA.Entities.cls_WMS_PalletLoadLine, _
                                                   ByVal typConnection As IConnectionVars) As Boolean
      Dim bResult As Boolean = False
      Dim sSQL As String = ""

      Try
         sSQL = GetSQL_Update_WMS_PalletLoadLine(typWMS_PalletLoadLine, typConnection)
         bResult = typConnection.dbcConnector.ExecSQL(sSQL)
         If bResult = False Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return bResult
   End Function

   ''' <summary>
   ''' Runs the INSERT through ExecSQL; nothing here reads back the generated key, so the entity's
   ''' ID is left as it was.
   ''' </summary>
   Public Shared Function InsertWMS_PalletLoadLine(ByVal typWMS_PalletLoadLine As LANTAVIA.Entities.cls_WMS_PalletLoadLine, _
                                                   ByVal typConnection As IConnectionVars) As Boolean
      Dim bResult As Boolean = False
      Dim sSQL As String = ""

      Try
         sSQL = GetSQL_Insert_WMS_PalletLoadLine(typWMS_PalletLoadLine, typConnection)
         bResult = typConnection.dbcConnector.ExecSQL(sSQL)
         If bResult = False Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return bResult
   End Function

   ''' <summary>
   ''' Saves every line of the load, then deletes the removed ones, stopping at the first statement
   ''' ExecTransaction reports as failed; unlike the single-row methods, that False is returned
   ''' without a call to Err_Handler.
   ''' </summary>
   Public Shared Function SaveLines(ByVal typPalletLoad As LANTAVIA.Entities.cls_WMS_PalletLoad,
                                    ByVal typConnection As IConnectionVars) As Boolean
      Try
         Dim bResult As Boolean = True
         Dim sSQL As String = ""

         For i As Integer = 0 To typPalletLoad.PalletLines.Count - 1
            ' Whatever value the load's ID holds at this point is written to every line, so new
            ' lines and lines moved from another load both point at this load.
            typPalletLoad.PalletLines(i).PalletLoadID = typPalletLoad.ID

            ' ID 0 marks a line not yet stored: lines with IDs 0 and 17 give one INSERT and one
            ' UPDATE ending WHERE [ID] = 17.
            If typPalletLoad.PalletLines(i).ID = 0 Then
               sSQL = GetSQL_Insert_WMS_PalletLoadLine(typPalletLoad.PalletLines(i), typConnection)
            Else
               sSQL = GetSQL_Update_WMS_PalletLoadLine(typPalletLoad.PalletLines(i), typConnection)
            End If
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult = False Then
               Return False
            End If
         Next

         ' Deletions run only after all inserts and updates succeeded; each ID n gives DELETE ...
         ' WHERE [ID] = n.
         For i As Integer = 0 To typPalletLoad.DeletedPalletLineIDs.Count - 1
            sSQL = GetSQL_Delete_WMS_PalletLoadLine(typPalletLoad.DeletedPalletLineIDs(i), typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult = False Then
               Return False
            End If
         Next

         ' With both lists empty, bResult keeps its initial True, so the save succeeds without
         ' touching the database.
         Return bResult
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
         Return False
      End Try
   End Function

   ''' <summary>
   ''' The ID column is not supplied and is left to the database. PalletLoadID 5, PackageID 12 and
   ''' SalesOrderLineID 40 give INSERT INTO [WMS_PalletLoadLine] ( [PalletLoadID], [PackageID],
   ''' [SalesOrderLineID] ) VALUES ( 5, 12, 40 ), with extra spaces.
   ''' </summary>
   Public Shared Function GetSQL_Insert_WMS_PalletLoadLine(ByVal typWMS_PalletLoadLine As LANTAVIA.Entities.cls_WMS_PalletLoadLine, _
                                                           ByVal typConnection As IConnectionVars) As String
      Dim sSQL As String = ""

      Try
         With typWMS_PalletLoadLine
            sSQL = " INSERT INTO [WMS_PalletLoadLine] "
            sSQL += " ( "
            sSQL += "  [PalletLoadID] "
            sSQL += ", [PackageID] "
            sSQL += ", [SalesOrderLineID] "
            sSQL += " ) "
            sSQL += " VALUES "
            sSQL += " ( "
            sSQL += "  " & .PalletLoadID
            sSQL += ", " & .PackageID
            sSQL += ", " & .SalesOrderLineID
            sSQL += " ) "
         End With
      Catch ex As Exception
         ' On failure the returned text executes the LogCriticalError procedure with this method's
         ' name, so a caller running the result does not run a half-built statement.
         sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return sSQL
   End Function

   ''' <summary>
   ''' Rewrites all three stored columns of the one row whose ID matches; for ID 17 the text ends
   ''' with WHERE [ID] = 17, values joined in as plain numbers.
   ''' </summary>
   Public Shared Function GetSQL_Update_WMS_PalletLoadLine(ByVal typWMS_PalletLoadLine As LANTAVIA.Entities.cls_WMS_PalletLoadLine, _
                                                           ByVal typConnection As IConnectionVars) As String
      Dim sSQL As String = ""

      Try
         With typWMS_PalletLoadLine
            sSQL = " UPDATE [WMS_PalletLoadLine] "
            sSQL += " SET "
            sSQL += "  [PalletLoadID] = " & .PalletLoadID
            sSQL += ", [PackageID] = " & .PackageID
            sSQL += ", [SalesOrderLineID] = " & .SalesOrderLineID
            sSQL += " WHERE "
            sSQL += " [ID] "
            sSQL += " = "
            sSQL &= .ID
         End With
      Catch ex As Exception
         sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return sSQL
   End Function

   ''' <summary>
   ''' For lPalletLoadLineID 23 the result is DELETE [WMS_PalletLoadLine] WHERE [ID] = 23, without a
   ''' FROM keyword.
   ''' </summary>
   Public Shared Function GetSQL_Delete_WMS_PalletLoadLine(ByVal lPalletLoadLineID As Long,
                                                           ByVal typConnection As IConnectionVars) As String
      Dim sSQL As String = ""

      Try
         sSQL = " DELETE [WMS_PalletLoadLine] "
         sSQL += " WHERE "
         sSQL += " [ID] = " & lPalletLoadLineID
      Catch ex As Exception
         sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return sSQL
   End Function

   ''' <summary>
   ''' sCondition is appended verbatim after the joins, so it must bring its own leading space and
   ''' keyword, e.g. " WHERE [WMS_PalletLoadLine].[ID] = 9"; the empty default selects every line.
   ''' </summary>
   Public Shared Function GetSQL_WMS_PalletLoadLine(ByVal typConnection As IConnectionVars, _
                                                    Optional ByVal sCondition As String = "") As String
      Dim sSQL As String = ""

      Try
         sSQL = " SELECT "
         sSQL += "  [WMS_PalletLoadLine].[ID] "
         sSQL += ", [WMS_PalletLoadLine].[PalletLoadID] "
         sSQL += ", [WMS_PalletLoadLine].[PackageID] "
         sSQL += ", [WMS_PalletLoadLine].[SalesOrderLineID] "
         sSQL += ", SalesOrderLine.SalesOrderID "
         sSQL += ", WMS_Package.PalletNo "
         sSQL += " FROM [WMS_PalletLoadLine] "
         ' Both joins are LEFT, so a line with no matching order line or package is still
         ' returned, with a null SalesOrderID or PalletNo.
         sSQL += " LEFT JOIN SalesOrderLine ON SalesOrderLine.ID = [WMS_PalletLoadLine].SalesOrderLineID "
         sSQL += " LEFT JOIN WMS_Package ON WMS_Package.ID = WMS_PalletLoadLine.PackageID "
         sSQL += sCondition
      Catch ex As Exception
         sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return sSQL
   End Function

   ''' <summary>
   ''' Qualifies the ID column because the joined tables also have an ID column, then delegates to
   ''' the clause overload.
   ''' </summary>
   Public Shared Function GetWMS_PalletLoadLine(ByVal lWMS_PalletLoadLineID As Long, _
                                                ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_WMS_PalletLoadLine
      Dim typWMS_PalletLoadLine As New LANTAVIA.Entities.cls_WMS_PalletLoadLine

      Try
         typWMS_PalletLoadLine = GetWMS_PalletLoadLine(" WHERE [WMS_PalletLoadLine].[ID] = " & lWMS_PalletLoadLineID, _
                                                       typConnection)
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return typWMS_PalletLoadLine
   End Function

   ''' <summary>
   ''' Only row 0 of the result is used: extra matches are ignored and no match yields the blank
   ''' entity.
   ''' </summary>
   Public Shared Function GetWMS_PalletLoadLine(ByVal sSearchClause As String, _
                                                ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_WMS_PalletLoadLine
      Dim typWMS_PalletLoadLine As New LANTAVIA.Entities.cls_WMS_PalletLoadLine

      Try
         Dim sSQL As String = ""
         Dim dstData As System.Data.DataSet
         Dim dtvData As New System.Data.DataView

         sSQL = GetSQL_WMS_PalletLoadLine(typConnection, sSearchClause)
         dstData = typConnection.dbcConnector.GetDataSet(sSQL)
         ' On an Error result dtvData stays the unbound DataView, whose Table is Nothing, so
         ' Populate reports the connector's error and returns a blank entity.
         If Not typConnection.dbcConnector.DatasetIsEmpty(dstData) = LANTAVIA.Enums.TrueFalseErrorType.Error Then
            dtvData = New DataView(dstData.Tables(0))
         End If
         typWMS_PalletLoadLine = Populate_WMS_PalletLoadLine(dtvData, typConnection, 0)
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return typWMS_PalletLoadLine
   End Function

   ''' <summary>
   ''' Builds one entity per row in view order; since every index is below Count, no blank entities
   ''' are added, and a Nothing view gives an empty list.
   ''' </summary>
   Public Shared Function GetPalletLoadLines(ByVal lPalletLoadID As Long,
                                             ByVal typConnection As IConnectionVars) As List(Of LANTAVIA.Entities.cls_WMS_PalletLoadLine)
      Dim lstPalletLines As New List(Of LANTAVIA.Entities.cls_WMS_PalletLoadLine)

      Try
         Dim dtvLines As DataView = clsPalletLoadLine.GetPalletLoadLinesView(lPalletLoadID, typConnection)
         If dtvLines IsNot Nothing AndAlso dtvLines.Table IsNot Nothing Then
            Dim typPalletLoadLine As LANTAVIA.Entities.cls_WMS_PalletLoadLine
            For iRow = 0 To dtvLines.Count - 1
               typPalletLoadLine = clsPalletLoadLine.Populate_WMS_PalletLoadLine(dtvLines, typConnection, iRow)
               lstPalletLines.Add(typPalletLoadLine)
            Next
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return lstPalletLines
   End Function

   ''' <summary>
   ''' Loads the stored SQL of the grid named grdPalletLoadProducts and fills its placeholders; for
   ''' load 42, %PalletLoadID% becomes 42 and %LangID% the current language ID.
   ''' </summary>
   Public Shared Function GetPalletLoadLinesView(ByVal lPalletLoadID As Long,
                                                 ByVal typConnection As IConnectionVars) As DataView
      Try
         Dim sSQL As String = ""
         sSQL = clsGridInfo.GetSQLStatement("WHERE Name = " & typConnection.dbcConnector.Str2SQL("grdPalletLoadProducts"), typConnection).SQL_Statement
         ' The stored statement must return the columns Populate reads, since GetPalletLoadLines
         ' feeds this view to it.
         sSQL = sSQL.Replace("%LangID%", CStr(typConnection.chlHandler.Language.CurrentLanguageID))
         sSQL = sSQL.Replace("%PalletLoadID%", CStr(lPalletLoadID))

         Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
         Dim eRes As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstData)

         ' Only Error counts as failure; any other result is wrapped as a view, so callers get
         ' Nothing only after an error or exception.
         If eRes = LANTAVIA.Enums.TrueFalseErrorType.Error Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
         Else
            Return New DataView(dstData.Tables(0))
         End If

         Return Nothing
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
         Return Nothing
      End Try
   End Function
End Class
