' Shared helpers for grid-based data entry screens. They show messages through the connection's
' handler and move keyboard focus to a grid cell, including a cell inside an expanded detail view.
' They also show, hide and place columns, toggle a grid's context menu items, build
' expression-based style conditions, clean file names and open a second SQL Server connection with
' the current credentials. Every routine reports its own exceptions through
' typConnection.chlHandler.Err_Handler and never rethrows, so functions return a fallback value
' instead. The focusing routines share one order: focus the grid control, set the focused row,
' then the column, then open the editor and focus the view.
Imports CentralHandlerLibrary
Imports System.Net.Mail
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports LANTAVIA.Interfaces
Imports DBConnector
Imports LANTAVIA.Enums
Imports LANTAVIA_DX_Controls

Partial Public Class clsCommonFunctions

   ''' <summary>
   ''' Shows the "stdDocumentSaved" message with the description for the lock type and the document
   ''' number as its two arguments.
   ''' </summary>
   Public Shared Sub ShowSavedMessage(eType As eRecordLockType, sDocumentNo As String, typConnection As IConnectionVars)
      Try
         Dim sDescription As String = ""

         sDescription = clsRecordLock.GetRecordLockDescription(eType, typConnection)
         ' An empty description from the lock lookup is replaced by "Document" so the message
         ' never has a blank argument.
         If sDescription = "" Then sDescription = "Document"
         typConnection.chlHandler.MLMsg_Handler("stdDocumentSaved", MsgBoxStyle.Information, sDescription, sDocumentNo)
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Sub
   ''' <summary>
   ''' iDataSourceRow is an index into the data source, not a row handle, and is converted with
   ''' GetRowHandle. When the view is sorted, filtered or grouped the two differ, so passing a
   ''' handle here would focus the wrong row.
   ''' </summary>
   Public Shared Sub SetGridTextFieldFocus(gdvView As LANTAVIAGrid.XtraDBGridView, iDataSourceRow As Integer,
                                           sFieldName As String, typConnection As IConnectionVars)
      Try
         ' A view with no columns or an unknown field leaves focus and selection untouched and
         ' raises no message; the Count test comes first so an empty view is never indexed.
         If gdvView.Columns.Count = 0 OrElse gdvView.Columns(sFieldName) Is Nothing Then Exit Sub

         ' Clearing the selection first means that, in a multi-select view, only the newly focused
         ' row ends up selected.
         gdvView.ClearSelection()

         SetControlFocus(gdvView.GridControl, typConnection)

         gdvView.FocusedRowHandle = gdvView.GetRowHandle(iDataSourceRow)
         gdvView.FocusedColumn = gdvView.Columns(sFieldName)

         gdvView.ShowEditor()
         gdvView.Focus()
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Sub

   ''' <summary>
   ''' With no message arguments, the column's caption becomes the single argument, so the user sees
   ''' the screen caption rather than the field name. When arguments are given they are passed
   ''' unchanged and the caption is not used. iRowHandle must already be a row handle. An unknown
   ''' sFieldName makes the caption lookup throw, which is reported, and focus is then not moved.
   ''' </summary>
   Public Shared Sub ShowCellError(sMessageName As String, gdvGridView As GridView, sFieldName As String, iRowHandle As Integer,
                                   typConnection As IConnectionVars, ParamArray sMessageArgs() As String)
      Try
         'now display error message and if ok selected, set focus to date field on record just moved from
         If sMessageArgs Is Nothing OrElse sMessageArgs.Length = 0 Then
            typConnection.chlHandler.MLMsg_Handler(sMessageName, MsgBoxStyle.Exclamation, gdvGridView.Columns(sFieldName).Caption)
         Else
            typConnection.chlHandler.MLMsg_Handler(sMessageName, MsgBoxStyle.Exclamation, sMessageArgs)
         End If

         SetCellFocus(gdvGridView, sFieldName, iRowHandle, typConnection)
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Sub
   ''' <summary>
   ''' The array is passed on as a whole, so the other overload receives the same arguments rather
   ''' than an array wrapped in another array.
   ''' </summary>
   Public Shared Sub ShowCellError(sMessageName As String, grdGrid As LANTAVIAGrid.XtraDBGrid, sFieldName As String, iRowHandle As Integer,
                                   typConnection As IConnectionVars, ParamArray sMessageArgs() As String)
      Try
         ShowCellError(sMessageName, grdGrid.MainView, sFieldName, iRowHandle, typConnection, sMessageArgs)
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Sub
   ''' <summary>
   ''' Takes a row handle directly, unlike SetGridTextFieldFocus, and makes no check that sFieldName
   ''' exists in the view.
   ''' </summary>
   Public Shared Sub SetCellFocus(gdvGridView As GridView, sFieldName As String, iRowHandle As Integer, typConnection As IConnectionVars)
      Try
         SetControlFocus(gdvGridView.GridControl, typConnection)

         gdvGridView.FocusedRowHandle = iRowHandle
         gdvGridView.FocusedColumn = gdvGridView.Columns(sFieldName)

         gdvGridView.ShowEditor()
         gdvGridView.Focus()
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Sub
   ''' <summary>
   ''' Shows a message for a cell in a detail view and focuses it. The grid's DataSource must be a
   ''' DataView whose table belongs to a DataSet holding sRelationName. iTopLevelRow and iNestedRow
   ''' are data-source indices converted to handles. If no detail view is obtained, the message
   ''' still appears with an empty caption and focus stays on the master row.
   ''' </summary>
   Public Shared Sub ShowSubGridCellError(sMessageName As String, sColumn As String, grdGrid As LANTAVIAGrid.XtraDBGrid, sRelationName As String,
                                          iTopLevelRow As Integer, iNestedRow As Integer, typConnection As IConnectionVars)
      Try
         Dim iMainViewRow As Integer = grdGrid.MainView.GetRowHandle(iTopLevelRow), iChildLookupIndex As Integer
         Dim gdvChild As LANTAVIAGrid.XtraDBGridView
         Dim sColumnCaption As String = "", gdvMaster As LANTAVIAGrid.XtraDBGridView = grdGrid.MainView

         ' The relation's position in the DataSet's Relations collection is used as the detail
         ' level index, so the grid's relation order has to match the DataSet's.
         iChildLookupIndex = CType(grdGrid.DataSource, DataView).Table.DataSet.Relations.IndexOf(sRelationName)

         gdvMaster.FocusedRowHandle = iMainViewRow
         ' The master row is expanded before GetDetailView because a detail view only exists for
         ' an expanded master row.
         gdvMaster.ExpandMasterRow(iMainViewRow)

         gdvChild = gdvMaster.GetDetailView(iMainViewRow, iChildLookupIndex)
         If Not gdvChild Is Nothing Then
            sColumnCaption = gdvChild.Columns(sColumn).Caption    'get user defined caption, not db column name
         End If

         typConnection.chlHandler.MLMsg_Handler(sMessageName, MsgBoxStyle.Exclamation, sColumnCaption)

         ' The focus steps run only when the detail view was found, since every one of them needs
         ' gdvChild.
         If Not gdvChild Is Nothing Then
            'set focus on cmb field in expanded detail view
            SetControlFocus(grdGrid, typConnection)

            'set focus to the nested row in the detail view
            gdvChild.FocusedRowHandle = gdvChild.GetRowHandle(iNestedRow)
            gdvChild.FocusedColumn = gdvChild.Columns(sColumn)

            gdvChild.ShowEditor()
            gdvChild.Focus()
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Sub
   ''' <summary>
   ''' Returns True only when the column exists in the view, is Visible and has a width above zero.
   ''' Any error returns False after being reported.
   ''' </summary>
   Public Shared Function IsColumnVisible(gdvView As LANTAVIAGrid.XtraDBGridView, sColumnName As String, typConnection As IConnectionVars) As Boolean
      Try
         'does column exist in dataview ?
         If Not gdvView.DataSource Is Nothing AndAlso CType(gdvView.DataSource, DataView).Table.Columns.Contains(sColumnName) Then
            ' DataTable column lookup ignores case, so this swaps the caller's spelling for the
            ' table's exact name before searching the grid columns. For example, "custname"
            ' becomes "CustName" when the table column is "CustName".
            sColumnName = CType(gdvView.DataSource, DataView).Table.Columns.Item(sColumnName).ColumnName
         End If

         'check column name can be located in grid view
         If gdvView.Columns(sColumnName) Is Nothing Then Return False

         'is column visible on view ?
         If gdvView.Columns(sColumnName).Width > 0 Then
            Return gdvView.Columns(sColumnName).Visible
         Else
            Return False
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
         Return False
      End Try
   End Function
   ''' <summary>
   ''' Checks a lookup pair on one line: an ID field holding the chosen key and a display field
   ''' holding the typed text. iRow is a DataView index, used both to read dtvLines and to find the
   ''' view's row handle, so both must describe the same rows. On failure the error is shown on the
   ''' display column and the cell is focused.
   ''' </summary>
   Public Shared Function ValidateGridLookupField(sIDField As String, sDisplayField As String, iRow As Integer, dtvLines As DataView,
                                                  bRequired As Boolean, gdvLines As LANTAVIAGrid.XtraDBGridView, typConnection As IConnectionVars) As Boolean
      Try
         Dim iRowHandle As Integer = gdvLines.GetRowHandle(iRow), drvRow As DataRowView

         drvRow = dtvLines.Item(iRow)
         ' An ID of 0 with display text "ABC" gives "stdInvalid". An ID of 0 with empty text and
         ' bRequired True gives "stdEmptyInvalid". Any non-zero ID returns True. And evaluates
         ' both sides every time.
         If drvRow.Item(sIDField) = 0 And drvRow.Item(sDisplayField).ToString <> "" Then
            'the user has entered an invalid code
            ShowCellError("stdInvalid", gdvLines, sDisplayField, iRowHandle, typConnection)
            Return False
         ElseIf bRequired And drvRow.Item(sIDField) = 0 Then
            'if the field is required and has no value, its invalid
            ShowCellError("stdEmptyInvalid", gdvLines, sDisplayField, iRowHandle, typConnection)
            Return False
         End If
         drvRow = Nothing
         Return True
      Catch ex As Exception
         ' Exceptions fall through to the final Return False, so a failed check is treated as
         ' invalid.
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
      'if we get here, something is wrong, so return error
      Return False
   End Function
   ''' <summary>
   ''' Removes the characters that Windows forbids in file names, plus CR+LF pairs. For example,
   ''' "Inv: 12/3?" becomes "Inv 123". Nothing returns an empty string. A lone CR or LF is not
   ''' removed.
   ''' </summary>
   Public Shared Function GetValidFilename(sFilename As String, typConnection As IConnectionVars) As String
      Try
         If sFilename Is Nothing Then Return ""

         sFilename = sFilename.Replace("\", "")
         sFilename = sFilename.Replace("/", "")
         sFilename = sFilename.Replace(":", "")
         sFilename = sFilename.Replace("*", "")
         sFilename = sFilename.Replace("?", "")
         sFilename = sFilename.Replace("""", "")
         sFilename = sFilename.Replace("<", "")
         sFilename = sFilename.Replace(">", "")
         sFilename = sFilename.Replace("|", "")
         sFilename = sFilename.Replace(vbCrLf, "")
      Catch ex As Exception
         ' After an exception the string is returned as far as it was cleaned.
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
      Return sFilename
   End Function
   ''' <summary>
   ''' Opens a new, separate SQLServer connection using the server, port, database, user name and
   ''' password of the current connector, and returns it to the caller, who then owns it. The
   ''' current connector must be a SQLServer. Any other type fails the cast, which is reported, and
   ''' Nothing is returned.
   ''' </summary>
   Public Shared Function OpenDBConnection(typConnection As IConnectionVars) As IDatabaseInterface
      Try
         Dim sServerName As String = "", sPort As String = "", sUserName As String = "", sDBName As String = "", sPassword As String = ""
         Dim dbcConnector1 As SQLServer = CType(typConnection.dbcConnector, SQLServer), dbcConnector2 As SQLServer

         sServerName = dbcConnector1.IPAddress
         sUserName = dbcConnector1.UserName
         sPort = dbcConnector1.PortNo
         sPassword = dbcConnector1.Password
         sDBName = dbcConnector1.DatabaseName

         'remote database
         dbcConnector2 = New SQLServer

         'open db connection
         If dbcConnector2.OpenConnection(sServerName, sPort, sDBName, sUserName, sPassword, "") Then
            Return dbcConnector2
         Else
            ' On a failed open, the connector's own exception is reported and the new connector is
            ' closed before Nothing is returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, dbcConnector2.GetErrorException, MsgBoxStyle.Critical)
            dbcConnector2.CloseDatabase()
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
      Return Nothing
   End Function
   Public Shared Sub HideColumn(grdGrid As LANTAVIAGrid.XtraDBGrid, sColumnName As String, typConnection As IConnectionVars)
      Try
         ' A grid without a main view is ignored.
         If grdGrid.MainView Is Nothing Then Exit Sub

         HideColumn(grdGrid.MainView, sColumnName, typConnection)
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Sub
   ''' <summary>
   ''' Besides hiding the column, removes it from the column customization form and from printing,
   ''' so the user cannot bring it back from the column chooser. An unknown column name is ignored.
   ''' </summary>
   Public Shared Sub HideColumn(gdvView As LANTAVIAGrid.XtraDBGridView, sColumnName As String, typConnection As IConnectionVars)
      Try
         If gdvView.Columns(sColumnName) Is Nothing Then Exit Sub

         gdvView.Columns(sColumnName).Visible = False
         gdvView.Columns(sColumnName).OptionsColumn.ShowInCustomizationForm = False
         gdvView.Columns(sColumnName).OptionsColumn.ShowCaption = False
         gdvView.Columns(sColumnName).OptionsColumn.Printable = False

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Sub
   ''' <summary>
   ''' Shows each menu item except the exceptions, compared without regard to case. The exceptions
   ''' keep whatever state they had and are not hidden. With no exceptions, every item is shown.
   ''' </summary>
   Public Shared Sub ShowAllMenuItems(grdGrid As LANTAVIAGrid.XtraDBGrid, typConnection As IConnectionVars, ParamArray sExceptions() As String)
      Try
         For Each sItem As String In grdGrid.MenuNames
            If Not sExceptions.Contains(sItem, StringComparer.OrdinalIgnoreCase) Then
               grdGrid.SetMenuVisible(sItem, True)
            End If
         Next
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Sub
   ''' <summary>
   ''' Showing a column always uses minimum width 0, so its width is kept, and can then set
   ''' read-only to either value. Hiding applies read-only only when both flags are True, so a
   ''' hidden column is never made editable here. For example, (False, True, False) hides the column
   ''' and leaves read-only unchanged.
   ''' </summary>
   Public Shared Sub SetColumnVisible(gdvView As LANTAVIAGrid.XtraDBGridView, sColumnName As String, bMakeVisible As Boolean,
                                      typConnection As IConnectionVars, Optional bSetReadOnlyAttribute As Boolean = False,
                                      Optional bMakeReadOnly As Boolean = True)
      Try
         If bMakeVisible Then
            MakeColumnVisible(gdvView, sColumnName, typConnection, 0)

            If bSetReadOnlyAttribute Then
               ChangeReadOnlyColumn(gdvView, sColumnName, bMakeReadOnly, typConnection)
            End If
         Else
            HideColumn(gdvView, sColumnName, typConnection)

            If bSetReadOnlyAttribute And bMakeReadOnly Then
               ChangeReadOnlyColumn(gdvView, sColumnName, bMakeReadOnly, typConnection)
            End If
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Sub
   ''' <summary>
   ''' Shows a column and restores its caption, chooser entry and printing, then places it just
   ''' right of the nearest visible column before it in the Columns collection. That collection
   ''' order, not the visible order, is what is scanned.
   ''' </summary>
   Public Shared Sub MakeColumnVisible(gdvView As LANTAVIAGrid.XtraDBGridView, sColumnName As String, typConnection As IConnectionVars, Optional iMinWidth As Integer = 0)
      Dim i As Integer, iLeftColumnIndex As Integer = -1

      Try
         If gdvView.Columns(sColumnName) Is Nothing Then Exit Sub

         ' For the first column the loop runs from -1 down to 0 and never executes, so
         ' iLeftColumnIndex stays -1 and the VisibleIndex from setting Visible is kept.
         For i = gdvView.Columns.IndexOf(gdvView.Columns(sColumnName)) - 1 To 0 Step -1
            If gdvView.Columns(i).Visible Then
               iLeftColumnIndex = i
               Exit For
            End If
         Next

         gdvView.Columns(sColumnName).Visible = True
         gdvView.Columns(sColumnName).OptionsColumn.ShowInCustomizationForm = True
         gdvView.Columns(sColumnName).OptionsColumn.ShowCaption = True
         gdvView.Columns(sColumnName).OptionsColumn.Printable = True

         'Place the column immediately to the right of the nearest visible column to its left.
         If iLeftColumnIndex > -1 Then
            ' For example, with A visible at VisibleIndex 0, B hidden and target C, the scan stops
            ' at A and C gets VisibleIndex 1.
            gdvView.Columns(sColumnName).VisibleIndex = gdvView.Columns(iLeftColumnIndex).VisibleIndex + 1
         End If

         'make sure column is wide enough
         If gdvView.Columns(sColumnName).Width < iMinWidth Then gdvView.Columns(sColumnName).Width = iMinWidth
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Sub
   ''' <summary>
   ''' The same as the view overload but works on the grid's main view, and widens the column to at
   ''' least 90 by default. For example, a column 50 wide becomes 90.
   ''' </summary>
   Public Shared Sub MakeColumnVisible(grdGrid As LANTAVIAGrid.XtraDBGrid, sColumnName As String, typConnection As IConnectionVars,
                                       Optional iWidth As Integer = 90, Optional sWideColumn As String = "")
      Dim gdvGridView As LANTAVIAGrid.XtraDBGridView
      Dim i As Integer, iLeftColumnIndex As Integer = -1

      Try
         gdvGridView = grdGrid.MainView
         If gdvGridView.Columns(sColumnName) Is Nothing Then Exit Sub

         For i = gdvGridView.Columns.IndexOf(gdvGridView.Columns(sColumnName)) - 1 To 0 Step -1
            If gdvGridView.Columns(i).Visible Then
               iLeftColumnIndex = i
               Exit For
            End If
         Next

         gdvGridView.Columns(sColumnName).Visible = True
         gdvGridView.Columns(sColumnName).OptionsColumn.ShowInCustomizationForm = True
         gdvGridView.Columns(sColumnName).OptionsColumn.ShowCaption = True
         gdvGridView.Columns(sColumnName).OptionsColumn.Printable = True

         'Place the column immediately to the right of the nearest visible column to its left.
         If iLeftColumnIndex > -1 Then
            gdvGridView.Columns(sColumnName).VisibleIndex = gdvGridView.Columns(iLeftColumnIndex).VisibleIndex + 1
         End If

         'make sure column is wide enough
         If gdvGridView.Columns(sColumnName).Width < iWidth Then gdvGridView.Columns(sColumnName).Width = iWidth

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Sub
   ''' <summary>
   ''' Hides every menu item not listed and explicitly shows the listed ones. This differs from
   ''' ShowAllMenuItems, which leaves its exceptions untouched.
   ''' </summary>
   Public Shared Sub HideAllMenuItems(grdGrid As LANTAVIAGrid.XtraDBGrid, typConnection As IConnectionVars, ParamArray sExceptions() As String)
      Dim bLeaveVisible As Boolean

      Try
         For Each sItem As String In grdGrid.MenuNames
            bLeaveVisible = False

            If sExceptions.Contains(sItem, StringComparer.OrdinalIgnoreCase) Then
               bLeaveVisible = True
            End If

            'this was a sub requirement that the hide all could accept parameters and 
            'only hide those specified.
            If Not bLeaveVisible Then grdGrid.SetMenuVisible(sItem, bLeaveVisible)
            If bLeaveVisible Then grdGrid.SetMenuVisible(sItem, True)
         Next
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Sub
   ''' <summary>
   ''' The listed items are hidden and every other item is shown, so this also reveals items hidden
   ''' by an earlier call. Here bLeaveVisible is True for an item that is to be hidden.
   ''' </summary>
   Public Shared Sub HideMenuItems(grdGrid As LANTAVIAGrid.XtraDBGrid, typConnection As IConnectionVars, ParamArray sMenuItemsToHide() As String)
      Dim bLeaveVisible As Boolean

      Try
         For Each sItem As String In grdGrid.MenuNames
            bLeaveVisible = False

            If sMenuItemsToHide.Contains(sItem, StringComparer.OrdinalIgnoreCase) Then
               bLeaveVisible = True
            End If

            'this was a sub requirement that the hide all could accept parameters and 
            'only hide those specified.
            If Not bLeaveVisible Then grdGrid.SetMenuVisible(sItem, True)
            If bLeaveVisible Then grdGrid.SetMenuVisible(sItem, False)
         Next
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Sub
   ''' <summary>
   ''' Builds an expression condition whose appearance uses a colour only when that colour is not
   ''' Color.Empty, so a caller can set just the back or the fore colour. With bApplyToRow False the
   ''' style applies only to the condition's column, which is not set here. The condition is not
   ''' added to any view, and it is returned even if setup failed partway.
   ''' </summary>
   Public Shared Function GetExpressionCondition(sExpression As String, colBackColor As Drawing.Color, colForeColour As Drawing.Color,
                                                 typConnection As IConnectionVars, Optional bApplyToRow As Boolean = True) As StyleFormatCondition
      Dim styFormatCondition As StyleFormatCondition = New StyleFormatCondition(DevExpress.XtraGrid.FormatConditionEnum.Expression)

      Try
         styFormatCondition.Expression = sExpression
         styFormatCondition.ApplyToRow = bApplyToRow
         If Not colBackColor.IsEmpty Then
            styFormatCondition.Appearance.BackColor = colBackColor
            styFormatCondition.Appearance.Options.UseBackColor = True
         End If
         If Not colForeColour.IsEmpty Then
            styFormatCondition.Appearance.ForeColor = colForeColour
            styFormatCondition.Appearance.Options.UseForeColor = True
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
      Return styFormatCondition
   End Function
   ''' <summary>
   ''' The font overload sets the font and UseFont. Colours are left as they are.
   ''' </summary>
   Public Shared Function GetExpressionCondition(sExpression As String, fntFont As System.Drawing.Font,
                                                 typConnection As IConnectionVars, Optional bApplyToRow As Boolean = True) As StyleFormatCondition
      Dim styFormatCondition As StyleFormatCondition = New StyleFormatCondition(DevExpress.XtraGrid.FormatConditionEnum.Expression)

      Try
         styFormatCondition.Expression = sExpression
         styFormatCondition.ApplyToRow = bApplyToRow
         styFormatCondition.Appearance.Font = fntFont
         styFormatCondition.Appearance.Options.UseFont = True
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
      Return styFormatCondition
   End Function
End Class
