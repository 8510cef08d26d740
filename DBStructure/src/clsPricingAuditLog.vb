' Reads, writes and lists rows of the PricingAuditLog table for pricing headers. Reads go through
' GetPricingAuditLog, which builds a select with GetSQL_PricingAuditLog, fetches a DataSet and
' maps one row with Populate_PricingAuditLog. Writes build SQL with the GetSQL_ helpers and run it
' in a connector transaction. SetGrid stores the connection in a shared field that RefreshGridData
' and the DoubleClick handler later read, so SetGrid has to run before either of them. Failures go
' to Err_Handler rather than being thrown, so callers see a default entity, an empty string or
' False.
Imports CentralHandlerLibrary
Imports LANTAVIAEntities = LANTAVIA.Entities
Imports DBConnector
Imports LANTAVIA.Enums

Imports LANTAVIA.Interfaces


Public Class clsPricingAuditLog

	''' <summary>
	''' Shared by every grid wired through SetGrid, so the connection passed to the most recent
	''' SetGrid call is the one DoubleClick and RefreshGridData use.
	''' </summary>
	Private Shared _typConnection As IConnectionVars

  ''' <summary>
  ''' Maps row iRow of the first table into a new entity. If the DataSet is empty, the untouched
  ''' default entity is returned. If the emptiness check reports an error, the connector's stored
  ''' exception is reported.
  ''' </summary>
  Public Shared Function Populate_PricingAuditLog( _
     ByVal dtsDataset As DataSet, _
     ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, _
     Optional ByVal iRow As Integer = 0) As LANTAVIAEntities.cls_PricingAuditLog

    Dim typPricingAuditLog As New LANTAVIAEntities.cls_PricingAuditLog

    Try
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case LANTAVIA.Enums.TrueFalseErrorType.FalseCondition
          With dtsDataset.Tables(0).Rows(iRow)
            typPricingAuditLog.ID = CType(.Item("ID"), Long)
            typPricingAuditLog.PricingHeaderID = CType(.Item("PricingHeaderID"), Long)
            typPricingAuditLog.PricingCodeID = CType(.Item("PricingCodeID"), Long)
            ' A DBNull EffectiveDate or ChangeDate leaves the entity's default date. The other
            ' columns are cast directly, so a DBNull in them goes to the Catch block.
            If IsDBNull(.Item("EffectiveDate")) = False Then
              typPricingAuditLog.EffectiveDate = CType(.Item("EffectiveDate"), Date)
            End If
            typPricingAuditLog.UserID = CType(.Item("UserID"), Long)
            If IsDBNull(.Item("ChangeDate")) = False Then
              typPricingAuditLog.ChangeDate = CType(.Item("ChangeDate"), Date)
            End If
            typPricingAuditLog.SourceIPAddress = .Item("SourceIPAddress").ToString
            typPricingAuditLog.SourcePCName = .Item("SourcePCName").ToString
            typPricingAuditLog.LangID = CType(.Item("LangID"), Long)
            typPricingAuditLog.Description = .Item("Description").ToString
            ' UserName is read only when the row carries that column; the select built by
            ' GetSQL_PricingAuditLog does not include it.
            If .Table.Columns.Contains("UserName") Then
              typPricingAuditLog._UserName = .Item("UserName").ToString
            End If
          End With

        Case LANTAVIA.Enums.TrueFalseErrorType.ErrorCondition
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typPricingAuditLog
  End Function


  ''' <summary>
  ''' Runs an update in its own transaction. It commits only if ExecTransaction succeeds, and rolls
  ''' back and reports on any False result or exception.
  ''' </summary>
  Public Shared Function UpdatePricingAuditLog( _
     ByVal typPricingAuditLog As LANTAVIAEntities.cls_PricingAuditLog, _
     ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
    Dim bResult As Boolean = False

    Try
      Dim sSQL As String = ""

      typConnection.dbcConnector.BeginTransaction()

      sSQL = clsPricingAuditLog.GetSQL_Update_PricingAuditLog( _
         typPricingAuditLog, _
         typConnection)

      bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

      ' A failed commit also sets bResult to False, so the rollback below runs in that case too.
      If bResult = True Then
        bResult = typConnection.dbcConnector.CommitTransaction()
      End If

      If bResult = False Then
        typConnection.dbcConnector.RollbackTransaction()
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If

    Catch ex As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bResult
  End Function


  ''' <summary>
  ''' With bWithinTxn True, the caller owns the transaction: this only executes the insert and
  ''' returns its result, leaving commit, rollback and reporting of a False result to the caller.
  ''' </summary>
  Public Shared Function InsertPricingAuditLog(ByVal typPricingAuditLog As LANTAVIAEntities.cls_PricingAuditLog, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
    Dim bResult As Boolean = False

    Try
      Dim sSQL As String = ""

      If Not bWithinTxn Then
        typConnection.dbcConnector.BeginTransaction()
      End If

      sSQL = clsPricingAuditLog.GetSQL_Insert_PricingAuditLog( _
         typPricingAuditLog, _
         typConnection)

      bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

      If Not bWithinTxn Then
        If bResult = True Then
          bResult = typConnection.dbcConnector.CommitTransaction()
        End If

        If bResult = False Then
          typConnection.dbcConnector.RollbackTransaction()
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          ' Clears the connector's error after reporting it, so a later GetErrorException call
          ' does not pick up this failure again.
          typConnection.dbcConnector.ClearErrorException()
        End If
      End If

    Catch ex As Exception
      ' Inside a caller's transaction the rollback is skipped, so the caller decides what happens
      ' to its other statements.
      If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bResult
  End Function


  ''' <summary>
  ''' Returns an empty string after reporting if SourceIPAddress, SourcePCName or Description is
  ''' empty. Each check returns at the first empty field, so only one message is shown.
  ''' </summary>
  Public Shared Function GetSQL_Insert_PricingAuditLog(ByVal typPricingAuditLog As LANTAVIAEntities.cls_PricingAuditLog, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

    Dim sSQL As String = ""

    Try

      With typPricingAuditLog
		If .SourceIPAddress = "" Then
		   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[SourceIPAddress] cannot be empty.", MsgBoxStyle.Critical)
			Return sSQL
		  End If

		  If .SourcePCName = "" Then
		   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[SourcePCName] cannot be empty.", MsgBoxStyle.Critical)

			Return sSQL
		  End If

		  If .Description = "" Then
		   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)

			Return sSQL
		  End If

		sSQL = " INSERT INTO [PricingAuditLog] "
        sSQL &= " ( "
        sSQL &= "  [PricingHeaderID] "
        sSQL &= ", [PricingCodeID] "
        sSQL &= ", [EffectiveDate] "
        sSQL &= ", [UserID] "
        sSQL &= ", [ChangeDate] "
        sSQL &= ", [SourceIPAddress] "
        sSQL &= ", [SourcePCName] "
        sSQL &= ", [LangID] "
        sSQL &= ", [Description] "
        sSQL &= " ) "

        sSQL &= " VALUES "

		sSQL &= " ( "

        sSQL &= "  " & .PricingHeaderID
        sSQL &= ", " & .PricingCodeID
        ' Dates and strings are formatted through the connector's Date2SQL and Str2SQL, while
        ' numeric ids are concatenated as they are.
        sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EffectiveDate)
        ' UserID and LangID come from the current session, not from the entity, and ChangeDate is
        ' set by the server's GETDATE(). Any values the caller puts in those three properties are
        ' ignored on insert.
        sSQL &= ", " & typConnection.chlHandler.UserID
	  sSQL &= ", GETDATE() "
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SourceIPAddress)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SourcePCName)
        sSQL &= ", " & typConnection.chlHandler.Language.CurrentLanguageID
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
        sSQL &= " ) "

      End With

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL
  End Function


  ''' <summary>
  ''' Unlike the insert, every column including UserID, ChangeDate and LangID is written from the
  ''' entity. The same three empty-field checks apply.
  ''' </summary>
  Public Shared Function GetSQL_Update_PricingAuditLog(ByVal typPricingAuditLog As LANTAVIAEntities.cls_PricingAuditLog, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

    Dim sSQL As String = ""

    Try

      With typPricingAuditLog

		If .SourceIPAddress = "" Then
		   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[SourceIPAddress] cannot be empty.", MsgBoxStyle.Critical)
			Return sSQL
		  End If

		  If .SourcePCName = "" Then
		   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[SourcePCName] cannot be empty.", MsgBoxStyle.Critical)

			Return sSQL
		  End If

		  If .Description = "" Then
		   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)

			Return sSQL
		  End If

		sSQL = " UPDATE [PricingAuditLog] "
        sSQL &= " SET "
        sSQL &= "  [PricingHeaderID] = " & .PricingHeaderID
        sSQL &= ", [PricingCodeID] = " & .PricingCodeID
        sSQL &= ", [EffectiveDate] = " & typConnection.dbcConnector.Date2SQL(.EffectiveDate)
        sSQL &= ", [UserID] = " & .UserID
        sSQL &= ", [ChangeDate] = " & typConnection.dbcConnector.Date2SQL(.ChangeDate)
        sSQL &= ", [SourceIPAddress] = " & typConnection.dbcConnector.Str2SQL(.SourceIPAddress)
        sSQL &= ", [SourcePCName] = " & typConnection.dbcConnector.Str2SQL(.SourcePCName)
        sSQL &= ", [LangID] = " & .LangID
        sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)

        ' Targets a single row by the entity's ID, so an entity that was never loaded keeps its
        ' default ID in the WHERE clause.
        sSQL &= " WHERE "
        sSQL &= " [ID] "
        sSQL &= " = "
        sSQL &= .ID

      End With

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL
  End Function


  ''' <summary>
  ''' Only builds the statement; nothing in this class executes it.
  ''' </summary>
  Public Shared Function GetSQL_Delete_PricingAuditLog( _
     ByVal typPricingAuditLog As LANTAVIAEntities.cls_PricingAuditLog, _
     ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

    Dim sSQL As String = ""

    Try
      sSQL = " DELETE [PricingAuditLog] "
      sSQL &= " WHERE "
      sSQL &= " [ID] = " & (typPricingAuditLog.ID)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL
  End Function


  ''' <summary>
  ''' sCondition is appended verbatim after the table name, so it must start with a space. For
  ''' example, " WHERE [ID] = 5" gives "... FROM [PricingAuditLog]  WHERE [ID] = 5". UserName is not
  ''' selected.
  ''' </summary>
  Public Shared Function GetSQL_PricingAuditLog(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

    Dim sSQL As String = ""

    Try
      sSQL = " SELECT "
      sSQL &= "  [ID] "
      sSQL &= ", [PricingHeaderID] "
      sSQL &= ", [PricingCodeID] "
      sSQL &= ", [EffectiveDate] "
      sSQL &= ", [UserID] "
      sSQL &= ", [ChangeDate] "
      sSQL &= ", [SourceIPAddress] "
      sSQL &= ", [SourcePCName] "
      sSQL &= ", [LangID] "
      sSQL &= ", [Description] "

      sSQL &= " FROM [PricingAuditLog] "
      sSQL &= sCondition

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL
  End Function

  ''' <summary>
  ''' Wraps the id in a WHERE clause and delegates to the string overload. For example, id 42
  ''' becomes " WHERE [ID] = 42".
  ''' </summary>
  Public Shared Function GetPricingAuditLog( _
    ByVal lPricingAuditLogID As Long, _
    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIAEntities.cls_PricingAuditLog

    Dim typPricingAuditLog As New LANTAVIAEntities.cls_PricingAuditLog

    Try

      typPricingAuditLog = GetPricingAuditLog(" WHERE [ID] = " & (lPricingAuditLogID), typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typPricingAuditLog
  End Function

  ''' <summary>
  ''' Only the first row of the result is mapped, so a clause matching several rows still returns
  ''' one entity, and a clause matching none returns a default entity.
  ''' </summary>
  Public Shared Function GetPricingAuditLog( _
    ByVal sSearchClause As String, _
    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIAEntities.cls_PricingAuditLog

    Dim typPricingAuditLog As New LANTAVIAEntities.cls_PricingAuditLog

    Try
      Dim sSQL As String = ""

      sSQL = clsPricingAuditLog.GetSQL_PricingAuditLog(typConnection, sSearchClause)

      typPricingAuditLog = clsPricingAuditLog.Populate_PricingAuditLog( _
          typConnection.dbcConnector.GetDataSet(sSQL), _
          typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typPricingAuditLog
  End Function

	''' <summary>
	''' Also stores typConnection in the shared field used by DoubleClick.
	''' </summary>
	Public Shared Sub SetGrid(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByRef grdAuditList As LANTAVIAGrid.XtraDBGrid)
	Try

	  _typConnection = typConnection

	  grdAuditList.InitialiseGrid("grdPricingAuditLog_Listing", typConnection.dbcConnector, typConnection.chlHandler)

	  ' Removing before adding keeps repeated SetGrid calls on the same grid from attaching the
	  ' handler twice, which would open the dialog twice per double-click.
	  RemoveHandler grdAuditList.DoubleClick, AddressOf DoubleClick
	  AddHandler grdAuditList.DoubleClick, AddressOf DoubleClick

	Catch ex As Exception
	  typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
	End Try
  End Sub

	Public Shared Sub RefreshGridData(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByRef grdAuditList As LANTAVIAGrid.XtraDBGrid, lPricingHeaderID As Long, bHideIfNoData As Boolean)
	Try
	  ' The %OuterWhere% placeholder of the grid's stored query is replaced with a filter on this
	  ' pricing header. For example, header 7 gives " WHERE PricingHeaderID = 7".
	  grdAuditList.SQLVariables("%OuterWhere%") = " WHERE PricingHeaderID = " & lPricingHeaderID.ToString
	  grdAuditList.RefreshData()
	  If bHideIfNoData Then
		' With bHideIfNoData, the grid shows only if it has rows and the user holds the
		' mnuPricingChangeLog permission. For example, zero rows hides it whatever the permission,
		' because And compares both results. Otherwise visibility depends only on super-user
		' status.
		grdAuditList.Visible = grdAuditList.Rows_Count > 0 And typConnection.chlHandler.SecurityObject.Permission("mnuPricingChangeLog")
	  Else
		 ' Reads the shared connection set by SetGrid, not the typConnection argument.
		 grdAuditList.Visible = _typConnection.chlHandler.SecurityObject.IsSuperUser
	  End If
	Catch ex As Exception
	  typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
	End Try
  End Sub

	''' <summary>
	''' Opens the detail dialog for the focused grid row, using the shared connection stored by
	''' SetGrid.
	''' </summary>
	Public Shared Sub DoubleClick(sender As Object, e As EventArgs)
	Try
	  Dim grdUnderSender As LANTAVIAGrid.XtraDBGrid
	  grdUnderSender = CType(sender, LANTAVIAGrid.XtraDBGrid)
	  Dim dvList As DataView = CType(grdUnderSender.DataSource, DataView)
	  Dim dgvList As LANTAVIAGrid.XtraDBGridView = CType(grdUnderSender.DefaultView, LANTAVIAGrid.XtraDBGridView)

	  ' Converts the view's row handle into a data-source row index; a negative index means no
	  ' data row is focused, so nothing opens.
	  Dim selectedIndex As Integer = dgvList.GetDataSourceRowIndex(dgvList.FocusedRowHandle)
	  If (selectedIndex < 0) Then
		Return
	  End If

	  Dim typPricingAuditLog As New LANTAVIAEntities.cls_PricingAuditLog
	  ' Using disposes the dialog once ShowDialog returns.
	  Using frmPricingAuditLog As New frmPricingAuditLogDialogue(_typConnection)
		' Populate reads Tables(0).Rows(selectedIndex), so this relies on the grid's DataView
		' table being the first table of its DataSet and on the index referring to that table's
		' rows.
		typPricingAuditLog = Populate_PricingAuditLog(dvList.Table.DataSet, _typConnection, selectedIndex)
		frmPricingAuditLog.PricingAuditLog = typPricingAuditLog
		frmPricingAuditLog.ShowDialog()
	  End Using

	Catch ex As Exception
	  _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
	End Try
  End Sub

  End Class
