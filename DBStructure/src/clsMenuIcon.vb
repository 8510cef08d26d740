' Loads rows of the MenuIcon table into cls_MenuIcon objects and writes them back, building each
' SQL statement by string concatenation. Reads build a SELECT in GetSQL_MenuIcon, run it through
' the connector's GetDataSet and map the rows in Populate_MenuIconList; GetMenuIcon and
' GetMenuIconList wrap that path with a caller-supplied clause. Writes open a transaction on the
' connection's dbcConnector, build the statement, bind the image bytes as a parameter only when
' _ImageChanged is set, then commit or roll back. Each method catches its own exceptions and
' reports them through chlHandler.Err_Handler instead of throwing, so callers only see the
' returned value.
Imports System.Reflection
Imports CentralHandlerLibrary.CentralHandler
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

''' <summary>
''' Holds only shared functions; all database access goes through the IConnectionVars passed in, so
''' the class itself keeps no state between calls.
''' </summary>
Public Class clsMenuIcon

#Region "Populator"
    ''' <summary>
    '''   Populates a list of MenuIcon Entitys
    ''' </summary>
    Public Shared Function Populate_MenuIconList(dtsDataset As DataSet, typConnection As IConnectionVars) As List(Of cls_MenuIcon)

        ' Returned even on failure, so callers get an empty list or the rows mapped before an
        ' error instead of Nothing.
        Dim listMenuIcons As New List(Of cls_MenuIcon)

        Try
            ' FalseNone means the dataset holds rows and they are mapped; Errorlvl reports the
            ' connector's stored error; any other result leaves the list empty.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.FalseNone
                    ' Only the first table of the dataset is read.
                    For Each drRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typMenuIcon As New cls_MenuIcon
                        With typMenuIcon


                            ' ID, ThemeID, ImageNameID, EnteredByID and LastUserID are converted
                            ' with CLng without a DBNull check, so a null there throws, jumps to
                            ' the Catch below and returns only the rows added before that one.
                            .ID = CLng(drRow.Item("ID"))

                            .ThemeID = CLng(drRow.Item("ThemeID"))

                            .ImageNameID = CLng(drRow.Item("ImageNameID"))

                            ' ImageData may be null in the table and is then set to Nothing
                            ' explicitly.
                            If Not IsDBNull(drRow.Item("ImageData")) Then
                                .ImageData = CType(drRow.Item("ImageData"), Byte())
                            Else
                                .ImageData = Nothing
                            End If

                            .EnteredByID = CLng(drRow.Item("EnteredByID"))

                            ' A null date or MimeType is skipped, leaving that property at
                            ' whatever value a new cls_MenuIcon starts with.
                            If Not IsDBNull(drRow.Item("EnteredDate")) Then
                                .EnteredDate = CDate(drRow.Item("EnteredDate"))
                            End If

                            .LastUserID = CLng(drRow.Item("LastUserID"))

                            If Not IsDBNull(drRow.Item("LastUpdated")) Then
                                .LastUpdated = CDate(drRow.Item("LastUpdated"))
                            End If

                            If Not IsDBNull(drRow.Item("MimeType")) Then
                                .MimeType = CStr(drRow.Item("MimeType"))
                            End If

                        End With

                        listMenuIcons.Add(typMenuIcon)
                    Next
                Case TrueFalseErrorType.Errorlvl
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return listMenuIcons

    End Function
#End Region

#Region "Update/Insert"

    ''' <summary>
    ''' Saves an existing icon inside one transaction and returns True only if both the statement
    ''' and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateMenuIcon(typMenuIcon As cls_MenuIcon, typConnection As IConnectionVars) As Boolean

        Dim blnResult As Boolean = False

        Try
            ' The same placeholder name is passed to the SQL builder and used as the parameter
            ' key, so the SQL text and the bound value match.
            Dim sImageName As String = "@IconImage"
            Dim htblParameters As Hashtable = New Hashtable
            typConnection.dbcConnector.BeginTransaction()

            ' If building fails, GetSQL_Update_MenuIcon returns an EXEC LogCriticalError
            ' statement, and that statement is what runs in the transaction.
            Dim sSql As String = GetSQL_Update_MenuIcon(typMenuIcon, sImageName, typConnection)

            ' Only when the image changed does the SQL contain the placeholder, so parameters are
            ' bound only then and the stored image is otherwise left untouched.
            If typMenuIcon._ImageChanged Then
                htblParameters(sImageName) = typMenuIcon.ImageData
                blnResult = typConnection.dbcConnector.ExecTransaction(sSql, htblParameters)
            Else
                blnResult = typConnection.dbcConnector.ExecTransaction(sSql)
            End If

            ' A failed commit sets blnResult back to False, which sends it to the rollback below
            ' as well.
            If blnResult Then
                blnResult = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Covers both a failed execute and a failed commit; the connector's stored error is
            ' reported, not an exception.
            If Not blnResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' An exception after BeginTransaction still rolls back so the connector is not left
            ' inside an open transaction.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Same transaction flow as UpdateMenuIcon, but builds an INSERT and clears the connector's
    ''' stored error after reporting a failure.
    ''' </summary>
    Public Shared Function InsertMenuIcon(typMenuIcon As cls_MenuIcon, typConnection As IConnectionVars) As Boolean

        Dim blnResult As Boolean = False

        Try
            Dim sImageName As String = "@IconImage"
            Dim htblParameters As Hashtable = New Hashtable
            typConnection.dbcConnector.BeginTransaction()

            Dim sSql As String = GetSQL_Insert_MenuIcon(typMenuIcon, sImageName, typConnection)

            If typMenuIcon._ImageChanged Then
                htblParameters(sImageName) = typMenuIcon.ImageData
                blnResult = typConnection.dbcConnector.ExecTransaction(sSql, htblParameters)
            Else
                blnResult = typConnection.dbcConnector.ExecTransaction(sSql)
            End If

            If blnResult Then
                blnResult = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the connector's stored error once it has been reported.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult

    End Function
#End Region

#Region "Get SQLs"
    ''' <summary>
    ''' Builds the INSERT; ID is not supplied, and EnteredDate and LastUpdated both take the
    ''' server's GetDate().
    ''' </summary>
    Public Shared Function GetSQL_Insert_MenuIcon(typMenuIcon As cls_MenuIcon, sImageName As String, typConnection As IConnectionVars) As String
        Dim sSql As String = ""

        Try
            With typMenuIcon

                sSql = " INSERT INTO [MenuIcon] "
                sSql &= " ( "
                sSql &= "  [ThemeID] "
                sSql &= ", [ImageNameID] "
                ' The ImageData column and its value are added under the same condition so the
                ' column list and the VALUES list stay aligned.
                If typMenuIcon._ImageChanged Then
                    sSql &= ", [ImageData] "
                End If
                sSql &= ", [EnteredByID] "
                sSql &= ", [EnteredDate] "
                sSql &= ", [LastUpdated] "
                sSql &= ", [LastUserID] "
                sSql &= ", [MimeType] "
                sSql &= " ) "
                sSql &= " VALUES "
                sSql &= " ( "
                ' Numeric values are concatenated directly, e.g. ThemeID 3 and ImageNameID 7 with
                ' a changed image give "VALUES (  3, 7, @IconImage, ...".
                sSql &= "  " & .ThemeID
                sSql &= ", " & .ImageNameID
                If typMenuIcon._ImageChanged Then
                    sSql &= ", " & sImageName
                End If
                sSql &= ", " & .EnteredByID
                sSql &= ", GetDate() "
                sSql &= ", GetDate() "
                sSql &= ", " & .LastUserID
                ' MimeType is the only text value and goes through the connector's Str2SQL before
                ' being placed in the statement.
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.MimeType)
                sSql &= " ) "

            End With

        Catch ex As Exception
            ' On failure the returned statement calls LogCriticalError with this method's name, so
            ' the caller still gets SQL it can execute.
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' Updates by ID; EnteredByID and EnteredDate are not in the SET list, so the original entry
    ''' data is kept.
    ''' </summary>
    Public Shared Function GetSQL_Update_MenuIcon(typMenuIcon As cls_MenuIcon, sImageName As String, typConnection As IConnectionVars) As String
        Dim sSql As String = ""

        Try
            With typMenuIcon

                sSql = " UPDATE [MenuIcon] "
                sSql &= " SET "
                sSql &= " [ThemeID] = " & .ThemeID
                sSql &= ", [ImageNameID] = " & .ImageNameID
                If typMenuIcon._ImageChanged Then
                    sSql &= ", [ImageData] = " & sImageName
                End If
                sSql &= ", [LastUpdated] = GetDate() "
                sSql &= ", [LastUserID] = " & .LastUserID
                sSql &= ", [MimeType] = " & typConnection.dbcConnector.Str2SQL(.MimeType)
                sSql &= " WHERE "
                sSql &= " [ID] = " & .ID

            End With

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function
    ''' <summary>
    ''' Builds a DELETE that matches the record on its ID alone.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MenuIcon(typMenuIcon As cls_MenuIcon, typConnection As IConnectionVars) As String
        Dim sSql As String

        Try
            sSql = " DELETE [MenuIcon] "
            sSql &= " WHERE "
            sSql &= " [ID] = " & typMenuIcon.ID

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function
    ''' <summary>
    ''' sCondition is appended as-is right after the table name, so it needs its own leading space
    ''' and keyword, e.g. " WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetSQL_MenuIcon(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        Dim sSql As String

        Try
            sSql = " SELECT "
            sSql &= "  [ID] "
            sSql &= ", [ThemeID] "
            sSql &= ", [ImageNameID] "
            sSql &= ", [ImageData] "
            sSql &= ", [EnteredByID] "
            sSql &= ", [EnteredDate] "
            sSql &= ", [LastUpdated] "
            sSql &= ", [LastUserID] "
            sSql &= ", [MimeType] "
            sSql &= " FROM [MenuIcon] "
            sSql &= sCondition

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function
#End Region

#Region "Get Record"
    ''' <summary>
    ''' Builds the clause from the ID, e.g. 12 gives " WHERE [ID] = 12", and delegates to the
    ''' clause-based overload.
    ''' </summary>
    Public Shared Function GetMenuIcon(lMenuIconID As Long, typConnection As IConnectionVars) As cls_MenuIcon

        Dim typMenuIcon As New cls_MenuIcon
        Try
            typMenuIcon = GetMenuIcon(" WHERE [ID] = " & lMenuIconID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMenuIcon

    End Function

    ''' <summary>
    ''' Returns the first mapped row, or a new blank cls_MenuIcon when nothing matches; which row is
    ''' first depends on the clause, since the SELECT adds no ORDER BY.
    ''' </summary>
    Public Shared Function GetMenuIcon(sSearchClause As String, typConnection As IConnectionVars) As cls_MenuIcon

        Try
            Dim listMenuIcon As List(Of cls_MenuIcon)
            Dim sSql As String = GetSQL_MenuIcon(typConnection, sSearchClause)

            listMenuIcon = Populate_MenuIconList(typConnection.dbcConnector.GetDataSet(sSql), typConnection)

            If listMenuIcon.Count > 0 Then
                Return listMenuIcon(0)
            End If
            Return New cls_MenuIcon

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

#Region "Get List"
    ''' <summary>
    ''' Returns every row matching the clause; an empty clause selects the whole table.
    ''' </summary>
    Public Shared Function GetMenuIconList(sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_MenuIcon)

        Dim listMenuIcon As New List(Of cls_MenuIcon)
        Try
            Dim sSql As String = GetSQL_MenuIcon(typConnection, sSearchClause)

            listMenuIcon = Populate_MenuIconList(typConnection.dbcConnector.GetDataSet(sSql), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return listMenuIcon

    End Function
#End Region

End Class
