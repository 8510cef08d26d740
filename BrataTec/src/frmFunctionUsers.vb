' Shows which active users, function groups and user groups are linked to the function chosen in
' txtFunction, in three side-by-side single-column tree lists. Load hands the text box the shared
' handler and formats the trees. Each ID_Changed event formats the trees again, which also empties
' them, and then fills them from three SQL queries run through gdbcConnector. Resize lays the
' trees out in equal thirds. Every handler catches its own exceptions and passes them to
' gchlHandler.Err_Handler with the method's name, so a failure shows a message box instead of
' ending the form.
Imports DevExpress.XtraTreeList

Public Class frmFunctionUsers

    #Region " Private Sub Form_Load "

	    Private Sub frmFunctionUsers_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
	        Try
	            Call InitialiseTextboxes()
	            Call InitialiseTreeLists()
	        Catch ex As Exception
	            ' Reflection supplies the running method's name, so the error report says where it
	            ' happened without a hardcoded string.
	            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
	        End Try
	    End Sub

    #End Region
	
    #Region " Private Sub InitialiseTextboxes "

	    Private Sub InitialiseTextboxes()
	        Try
	            ' Gives the function picker the same central handler object that this form reports
	            ' its errors to.
	            txtFunction.CentralHandler = gchlHandler
	        Catch ex As Exception
	            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
	        End Try
	    End Sub

    #End Region
	
    #Region " Private Sub InitialiseTreeLists "

	    Private Sub InitialiseTreeLists()
		
	        ' Besides formatting, this empties every tree. That is why txtFunction_ID_Changed
	        ' calls it first: it removes the previous function's results.
	        Try
	            'Function Groups
	            trvFunctionGroups.Nodes.Clear()
	            trvFunctionGroups.FormatAndCreateSingleColumn("Function Groups")
	            trvFunctionGroups.UISettings.ShowIcons = True
	            ' A single image collection is created and assigned to all three trees. Each later
	            ' ImageSize line resizes that same object, so the size taken from trvUsers' font
	            ' is the one left in force.
	            Dim theImageCollection As DevExpress.Utils.ImageCollection = (New LANTAVIA_DX_TreeList.frmImageLibrary()).imgcol
	            ' Icons are 1.5 times the font size in each dimension. For example, a 9 point font
	            ' gives CInt(13.5), which rounds to 14, so the icons are 14 by 14.
	            theImageCollection.ImageSize = New Size(CInt(1.5 * trvFunctionGroups.Font.Size), CInt(1.5 * trvFunctionGroups.Font.Size))
	            trvFunctionGroups.StateImageList = theImageCollection

	            'User Groups
	            trvUserGroups.Nodes.Clear()
	            trvUserGroups.FormatAndCreateSingleColumn("User Groups")
	            trvUserGroups.UISettings.ShowIcons = True
	            theImageCollection.ImageSize = New Size(CInt(1.5 * trvUserGroups.Font.Size), CInt(1.5 * trvUserGroups.Font.Size))
	            trvUserGroups.StateImageList = theImageCollection

	            'Users
	            trvUsers.Nodes.Clear()
	            trvUsers.FormatAndCreateSingleColumn("Users")
	            trvUsers.UISettings.ShowIcons = True
	            theImageCollection.ImageSize = New Size(CInt(1.5 * trvUsers.Font.Size), CInt(1.5 * trvUsers.Font.Size))
	            trvUsers.StateImageList = theImageCollection
	            ' All user nodes are appended at root level, so no indent per level is needed for
	            ' this tree.
	            trvUsers.TreeLevelWidth = 0
	        Catch ex As Exception
	            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
	        End Try
	    End Sub

    #End Region

    #Region " Private Sub Form_Resize "
	
	    Private Sub frmFunctionUsers_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
	        Try
		
	            ' Eighty pixels are held back for margins and gaps, and the rest is split into
	            ' thirds. With a form width of 980, each tree is (980-80)/3 = 300 wide, and the
	            ' trees sit at left 15, 330 and 645.
	            Dim theWidth As Decimal = (Me.Width - 80) / 3
	            trvUsers.Left = 15
	            trvUsers.Width = theWidth
	            ' The trees leave 120 pixels of the form's height unused, and the other two trees
	            ' copy this height.
	            trvUsers.Height = Me.Height - 120
	            trvFunctionGroups.Left = trvUsers.Left + theWidth + 15
	            trvFunctionGroups.Width = theWidth
	            trvFunctionGroups.Height = trvUsers.Height
	            trvUserGroups.Left = trvFunctionGroups.Left + theWidth + 15
	            trvUserGroups.Width = theWidth
	            trvUserGroups.Height = trvUsers.Height
	        Catch ex As Exception
	            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
	        End Try
	    End Sub

    #End Region
	
    #Region " Private Sub txtFunction_ID_Changed "

	    Private Sub txtFunction_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFunction.ID_Changed
	        Try
	            ' Resets all three trees first, so an ID of zero or less leaves them empty.
	            InitialiseTreeLists()
	            If txtFunction.ID > 0 Then
	                'Users
	                Dim sSql As String = "SELECT DISTINCT [User].[ID], [User].[UserName], [User].[Name] "
	                sSql &= " FROM [Function_FunctionGroup] "
	                sSql &= " INNER JOIN [UserGroup_FunctionGroup] ON [UserGroup_FunctionGroup].[FunctionGroupID] = [Function_FunctionGroup].[FunctionGroupID] "
	                sSql &= " INNER JOIN [User_UserGroup] ON [User_UserGroup].[UserGroupID] = [UserGroup_FunctionGroup].[UserGroupID] "
	                sSql &= " INNER JOIN [User] ON [User].[ID] = [User_UserGroup].[UserID] "
	                sSql &= " WHERE [User].Active = 1 AND [Function_FunctionGroup].[FunctionID] = " & CStr(txtFunction.ID)
	                sSql &= " ORDER BY [User].[UserName] "
				
	                'Retrieve the records from the database
	                Dim tblData As System.Data.DataSet
	                tblData = gdbcConnector.GetDataSet(sSql)
	                ' Only an Error result is reported, using the exception the connector stored.
	                ' Any other result goes on to the loop, which adds nothing when there are no
	                ' rows.
	                Dim enmTfe As LANTAVIA.Enums.TrueFalseErrorType = gdbcConnector.DatasetIsEmpty(tblData)
	                If enmTfe = LANTAVIA.Enums.TrueFalseErrorType.Error Then
	                    gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
	                Else
	                    For Each drRecord As System.Data.DataRow In tblData.Tables(0).Rows
	                        ' The single-element object array supplies the value for the tree's
	                        ' only column, formatted as the bracketed user name followed by the
	                        ' full name.
	                        Dim sDescription As Object = New Object() {"[" & drRecord("UserName").ToString & "] " & drRecord("Name")}
	                        ' A parent of -1 appends the node at root level.
	                        Dim tmlNode As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode = trvUsers.AppendNode(sDescription, -1)
	                        tmlNode.StateImageIndex = 27
	                        ' The node keeps the user's database ID in its Tag and starts
	                        ' unchecked.
	                        tmlNode.Tag = drRecord("ID")
	                        tmlNode.CheckState = System.Windows.Forms.CheckState.Unchecked
	                    Next drRecord
	                End If

	                'Function Groups
	                sSql = "SELECT DISTINCT [FunctionGroup].[ID], [FunctionGroup].[Code], [FunctionGroup].[Description] "
	                sSql &= " FROM [Function_FunctionGroup] "
	                sSql &= " INNER JOIN [FunctionGroup] ON [FunctionGroup].[ID] = [Function_FunctionGroup].[FunctionGroupID] "
	                sSql &= " WHERE [Function_FunctionGroup].[FunctionID] = " & CStr(txtFunction.ID)
	                sSql &= " ORDER BY [FunctionGroup].[Code] "
				
	                'Retrieve the records from the database
	                tblData = gdbcConnector.GetDataSet(sSql)
	                enmTfe = gdbcConnector.DatasetIsEmpty(tblData)
	                If enmTfe = LANTAVIA.Enums.TrueFalseErrorType.Error Then
	                    gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
	                Else
	                    For Each row As System.Data.DataRow In tblData.Tables(0).Rows
	                        Dim sDescription As Object = New Object() {"[" & row("Code").ToString & "] " & row("Description")}
	                        Dim tmlNode As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode = trvFunctionGroups.AppendNode(sDescription, -1)
	                        tmlNode.StateImageIndex = 26
	                        tmlNode.Tag = row("ID")
	                    Next row
	                End If

	                'User Groups
	                sSql = "SELECT DISTINCT [UserGroup].[ID], [UserGroup].[Code], [UserGroup].[Description] "
	                sSql &= " FROM [Function_FunctionGroup] "
	                sSql &= " INNER JOIN [UserGroup_FunctionGroup] ON [UserGroup_FunctionGroup].[FunctionGroupID] = [Function_FunctionGroup].[FunctionGroupID] "
	                sSql &= " INNER JOIN [User_UserGroup] ON [User_UserGroup].[UserGroupID] = [UserGroup_FunctionGroup].[UserGroupID] "
	                sSql &= " INNER JOIN [UserGroup] ON [UserGroup].[ID] = [User_UserGroup].[UserGroupID] "
	                sSql &= " WHERE [Function_FunctionGroup].[FunctionID] = " & CStr(txtFunction.ID)
	                sSql &= " ORDER BY [UserGroup].[Code] "
				
	                'Retrieve the records from the database
	                tblData = gdbcConnector.GetDataSet(sSql)
	                enmTfe = gdbcConnector.DatasetIsEmpty(tblData)
	                If enmTfe = LANTAVIA.Enums.TrueFalseErrorType.Error Then
	                    gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, gdbcConnector.GetErrorException, MsgBoxStyle.Critical)
	                Else
	                    For Each row As System.Data.DataRow In tblData.Tables(0).Rows
	                        Dim sDescription As Object = New Object() {"[" & row("Code").ToString & "] " & row("Description")}
	                        Dim tmlNode As LANTAVIA_DX_TreeList.LANTAVIA_DX_TreeListNode = trvUserGroups.AppendNode(sDescription, -1)
	                        tmlNode.StateImageIndex = 26
	                        tmlNode.Tag = row("ID")
	                    Next row
	                End If
			
	            End If

	        Catch ex As Exception
	            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
	        End Try
	    End Sub

    #End Region
	
    #Region " Private Sub btnClear_Click "

	    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
	        Try
	            ' Empties the function text and the function-group and user trees. The user-group
	            ' tree keeps its nodes.
	            txtFunction.Text = ""
	            trvFunctionGroups.Nodes.Clear()
	            trvUsers.Nodes.Clear()
	        Catch ex As Exception
	            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
	        End Try
	    End Sub

    #End Region

    #Region " Private Sub btnExit_Click "

	    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
	        Try
	            ' Closes the form, which ends all three trees and the function picker with it.
	            Me.Close()
	        Catch ex As Exception
	            gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
	        End Try
	    End Sub

    #End Region
	
End Class
