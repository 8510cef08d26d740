''' <summary>
''' Reads and writes directory paths stored in the DirectoryConfig table, one row for each directory
''' type ID. An enum directory type is first turned into a type ID through the connection's
''' parameter lookup, and that ID is cached in a shared dictionary. GetDirectoryConfig then selects
''' the row for the ID, and Populate_DirectoryConfig copies it into an entity. SaveDirectoryConfig
''' joins the generated insert and update statements into one batch that inserts when no row has the
''' type ID and updates the existing row otherwise. Every method takes the connection as an argument
''' and reports errors through its chlHandler, returning an empty or default result.
''' </summary>
Public Class clsDirectoryConfig : Implements IDisposable

    ''' <summary>
    ''' Maps directory type enum values to type IDs. It is shared by all callers for the life of the
    ''' process, filled on the first request for each type, and no entries are ever removed.
    ''' </summary>
    Private Shared _dicDirectoryType As New Dictionary(Of Integer, Long)

#Region " Directory Config "

    Private Shared Function GetDirectoryTypeID(eType As LANTAVIA.Enums.eDirectoryType, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long
        Try

            ' Only the first lookup for each type queries the parameters; Val turns a non-numeric
            ' result into 0, and that 0 is cached as well.
            If Not _dicDirectoryType.ContainsKey(eType) Then
                _dicDirectoryType.Add(eType, Val(typConnection.prmParameters.GetParamID("DIRECTORY_TYPE", LANTAVIA.Enums.SearchParam_Types.Param_Special, eType, LANTAVIA.Enums.SearchParam_SortByTypes.sortNone)))
            End If

            GetDirectoryTypeID = _dicDirectoryType.Item(eType)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the configured path trimmed and ending in a backslash, so "C:\Data" gives
    ''' "C:\Data\"; a missing row or a blank path gives an empty string.
    ''' </summary>
    Public Shared Function GetDirectoryPath(eType As LANTAVIA.Enums.eDirectoryType, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetDirectoryPath = ""
        Try

            Dim typConfig As LANTAVIA.Entities.cls_DirectoryConfig = clsDirectoryConfig.GetDirectoryConfig(eType, typConnection)

            typConfig.DirectoryPath = typConfig.DirectoryPath.Trim
            If Not typConfig.DirectoryPath = "" Then
                GetDirectoryPath = typConfig.DirectoryPath
                If Not GetDirectoryPath.EndsWith("\") Then
                    GetDirectoryPath &= "\"
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds one T-SQL batch in which IF NOT EXISTS on the type ID runs the insert and otherwise
    ''' runs the update. The batch goes to clsCommonFunctions.CompleteTransaction and that result is
    ''' returned; an exception returns False.
    ''' </summary>
    Public Shared Function SaveDirectoryConfig(typConfig As LANTAVIA.Entities.cls_DirectoryConfig, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try

            Dim sSQL As String = ""

            sSQL = "IF NOT EXISTS(SELECT ID FROM DirectoryConfig WHERE DirectoryTypeID = " & typConfig.DirectoryTypeID & ")" & vbCrLf
            sSQL &= " BEGIN " & vbCrLf
            sSQL &= clsDirectoryConfig.GetSQL_Insert_DirectoryConfig(typConfig, typConnection) & vbCrLf
            sSQL &= " END ELSE BEGIN" & vbCrLf
            sSQL &= clsDirectoryConfig.GetSQL_Update_DirectoryConfig(typConfig, typConnection) & vbCr
            sSQL &= "END "

            Return clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Resolves the enum through the cached ID lookup and then loads the row by ID; a failure
    ''' leaves a new, unfilled entity.
    ''' </summary>
    Public Shared Function GetDirectoryConfig(eType As LANTAVIA.Enums.eDirectoryType, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_DirectoryConfig
        GetDirectoryConfig = New LANTAVIA.Entities.cls_DirectoryConfig
        Try

            GetDirectoryConfig = GetDirectoryConfig(GetDirectoryTypeID(eType, typConnection), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Selects the rows with the given type ID; only the first returned row is used, and an empty
    ''' result gives a blank entity.
    ''' </summary>
    Public Shared Function GetDirectoryConfig(lTypeID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_DirectoryConfig
        GetDirectoryConfig = New LANTAVIA.Entities.cls_DirectoryConfig
        Try

            Dim sSQL As String = ""

            sSQL = clsDirectoryConfig.GetSQL_DirectoryConfig(typConnection, " WHERE DirectoryTypeID = " & lTypeID)
            GetDirectoryConfig = clsDirectoryConfig.Populate_DirectoryConfig(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' DatasetIsEmpty answers in three states. Error reports the connector's stored exception, True
    ''' leaves the entity blank, and False copies row lRow, which defaults to the first row.
    ''' </summary>
    Friend Shared Function Populate_DirectoryConfig(ByVal dtsDataset As DataSet, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_DirectoryConfig
        Populate_DirectoryConfig = New LANTAVIA.Entities.cls_DirectoryConfig
        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        Populate_DirectoryConfig.ID = .Item("ID")
                        Populate_DirectoryConfig.DirectoryTypeID = .Item("DirectoryTypeID")
                        Populate_DirectoryConfig.DirectoryPath = .Item("DirectoryPath").ToString
                        ' Only LastUpdated is guarded against DBNull and keeps its default when
                        ' null; the other columns are assigned directly.
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            Populate_DirectoryConfig.LastUpdated = .Item("LastUpdated")
                        End If
                        Populate_DirectoryConfig.LastUserID = .Item("LastUserID")
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an INSERT for one row. The path is quoted through Str2SQL, the time is stamped by the
    ''' server's getdate(), and the user ID is taken from the entity.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_DirectoryConfig(typDirectoryConfig As LANTAVIA.Entities.cls_DirectoryConfig, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Insert_DirectoryConfig = ""
        Try

            With typDirectoryConfig
                GetSQL_Insert_DirectoryConfig = " INSERT INTO [DirectoryConfig] "
                GetSQL_Insert_DirectoryConfig &= " ( "
                GetSQL_Insert_DirectoryConfig &= "  [DirectoryTypeID] "
                GetSQL_Insert_DirectoryConfig &= ", [DirectoryPath] "
                GetSQL_Insert_DirectoryConfig &= ", [LastUpdated] "
                GetSQL_Insert_DirectoryConfig &= ", [LastUserID] "
                GetSQL_Insert_DirectoryConfig &= " ) "
                GetSQL_Insert_DirectoryConfig &= " VALUES "
                GetSQL_Insert_DirectoryConfig &= " ( "

                GetSQL_Insert_DirectoryConfig &= "  " & .DirectoryTypeID
                GetSQL_Insert_DirectoryConfig &= ", " & typConnection.dbcConnector.Str2SQL(.DirectoryPath)
                GetSQL_Insert_DirectoryConfig &= ", " & "getdate() "
                GetSQL_Insert_DirectoryConfig &= ", " & .LastUserID
                GetSQL_Insert_DirectoryConfig &= " ) "


            End With

        Catch ex As Exception
            ' On failure the returned text calls LogCriticalError with this method's name, so a
            ' batch that embeds it still runs and logs rather than executing a half-built
            ' statement.
            GetSQL_Insert_DirectoryConfig = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE keyed on DirectoryTypeID; unlike the insert, the last user comes from
    ''' chlHandler.UserID rather than from the entity.
    ''' </summary>
    Friend Shared Function GetSQL_Update_DirectoryConfig(typDirectoryConfig As LANTAVIA.Entities.cls_DirectoryConfig, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Update_DirectoryConfig = ""
        Try

            With typDirectoryConfig
                GetSQL_Update_DirectoryConfig = " UPDATE [DirectoryConfig] "
                GetSQL_Update_DirectoryConfig &= " SET "
                GetSQL_Update_DirectoryConfig &= "  [DirectoryTypeID] = " & .DirectoryTypeID
                GetSQL_Update_DirectoryConfig &= ", [DirectoryPath] = " & typConnection.dbcConnector.Str2SQL(.DirectoryPath)
                GetSQL_Update_DirectoryConfig &= ", [LastUpdated] = " & "getdate() "
                GetSQL_Update_DirectoryConfig &= ", [LastUserID] = " & typConnection.chlHandler.UserID
                GetSQL_Update_DirectoryConfig &= " WHERE "
                GetSQL_Update_DirectoryConfig &= " [DirectoryTypeID] "
                GetSQL_Update_DirectoryConfig &= " = "
                GetSQL_Update_DirectoryConfig &= .DirectoryTypeID
            End With

        Catch ex As Exception
            GetSQL_Update_DirectoryConfig = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' sCondition is appended as raw SQL after FROM, so it must carry its own WHERE keyword, as the
    ''' GetDirectoryConfig overload that takes an ID does.
    ''' </summary>
    Friend Shared Function GetSQL_DirectoryConfig(typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_DirectoryConfig = ""
        Try

            GetSQL_DirectoryConfig = " SELECT "
            GetSQL_DirectoryConfig &= "  [ID] "
            GetSQL_DirectoryConfig &= ", [DirectoryTypeID] "
            GetSQL_DirectoryConfig &= ", [DirectoryPath] "
            GetSQL_DirectoryConfig &= ", [LastUpdated] "
            GetSQL_DirectoryConfig &= ", [LastUserID] "
            GetSQL_DirectoryConfig &= " FROM [DirectoryConfig] "
            GetSQL_DirectoryConfig &= sCondition

        Catch ex As Exception
            GetSQL_DirectoryConfig = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region
#Region "IDisposable Support"
    ' To detect redundant calls
    Private disposedValue As Boolean = False

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The class holds no resources, so disposing only sets the flag.
        If Not Me.disposedValue Then
        End If

        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
