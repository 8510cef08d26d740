Option Strict On

Imports DBConnector
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Data access for WidgetLine rows, each tied to one Widget through WidgetID. SaveWidgetLines
''' rewrites all of a widget's lines at once instead of updating them one by one.
''' </summary>
Public Class clsWidgetLine

    ''' <summary>fills a given WidgetLine Entity Object with Values from the DB</summary>
    ''' <param name="dtsDataset">the Dataset to get the values from</param>
    ''' <param name="iRow">the row of the view to use</param>
    ''' <param name="typConnection">the connection to work on</param>
    Public Shared Function Populate_WidgetLine(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Int32 = 0) As cls_WidgetLine

        Dim typWidgetLine As New cls_WidgetLine

        Try

            ' An empty or failed DataSet returns an unfilled line. An iRow past the last row
            ' throws into the Catch with the same result.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try

                Case TrueFalseErrorType.True
                    Exit Try

            End Select

            With dtsDataset.Tables(0).Rows(iRow)

                typWidgetLine.ID = CLng(.Item("ID"))
                typWidgetLine.WidgetID = CLng(.Item("WidgetID"))
                ' A NULL Textifled1 becomes an empty string through ToString. The numeric columns
                ' throw on NULL instead.
                typWidgetLine.Textifled1 = .Item("Textifled1").ToString
                typWidgetLine.ProductID = CLng(.Item("ProductID"))

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWidgetLine

    End Function

#Region "Save & Delete"

    ''' <summary>saves the lines of a given Widget: deletes the existing lines and inserts them again</summary>
    ''' <param name="typWidget">the Widget whose lines to save</param>
    ''' <param name="typConnection"></param>
    Public Shared Function SaveWidgetLines(ByVal typWidget As cls_Widget, ByVal typConnection As IConnectionVars) As Boolean

        Dim sSQL As String = ""
        Dim blnReturn As Boolean

        Try

            ' Lines are replaced, not merged. Every stored row for this widget is deleted and each
            ' entry in typWidget.Lines is inserted again, so lines get new IDs on every save and
            ' lines left out of the list are gone. Both callers open a transaction first, so a
            ' failure partway through rolls the delete back too.
            sSQL = "DELETE FROM WidgetLine WHERE WidgetID = " & typWidget.ID

            ' When Lines is empty, this delete's result is the value returned.
            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not blnReturn Then Return False

            For Each typWidgetLine In typWidget.Lines

                ' WidgetID is always taken from the widget, so lines built before an insert pick
                ' up the new identity.
                typWidgetLine.WidgetID = typWidget.ID

                sSQL = clsWidgetLine.GetSQL_Insert_WidgetLine(typWidgetLine, typConnection)

                blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

                ' The first failed insert ends the loop with False, and the caller then rolls
                ' back.
                If Not blnReturn Then Return False

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            blnReturn = False
        End Try

        Return blnReturn

    End Function

#End Region

#Region "SQL Functions"

    ''' <summary>returns a string to insert a new record into WidgetLine</summary>
    ''' <param name="typWidgetLine">the entityobject to save</param>
    ''' <param name="typConnection"></param>
    Public Shared Function GetSQL_Insert_WidgetLine(ByVal typWidgetLine As cls_WidgetLine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typWidgetLine
                sSQL = " INSERT INTO [WidgetLine] "
                sSQL &= " ( "
                sSQL &= "  [WidgetID] "
                sSQL &= ", [Textifled1] "
                sSQL &= ", [ProductID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .WidgetID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Textifled1)
                sSQL &= ", " & .ProductID
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' Builders in this class return an empty string on failure, not the LogCriticalError
            ' call that clsWidget returns.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
        Return sSQL
    End Function

    ''' <summary>returns a string to update a record in WidgetLine</summary>
    ''' <param name="typWidgetLine">the entityobject to save</param>
    ''' <param name="typConnection"></param>
    Public Shared Function GetSQL_Update_WidgetLine(ByVal typWidgetLine As cls_WidgetLine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typWidgetLine
                sSQL = " UPDATE [WidgetLine] "
                sSQL &= " SET "
                ' WidgetID is part of the SET list, so this update can move a line to another
                ' widget.
                sSQL &= "  [WidgetID] = " & .WidgetID
                sSQL &= ", [Textifled1] = " & typConnection.dbcConnector.Str2SQL(.Textifled1)
                sSQL &= ", [ProductID] = " & .ProductID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
        Return sSQL
    End Function

    ''' <summary>returns a string to delete a record in WidgetLine</summary>
    ''' <param name="typWidgetLine">the entityobject to save</param>
    ''' <param name="typConnection"></param>
    Public Shared Function GetSQL_Delete_WidgetLine(ByVal typWidgetLine As cls_WidgetLine, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [WidgetLine] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typWidgetLine.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
        Return sSQL
    End Function

    ''' <summary>returns a string to select one or all records from WidgetLine</summary>
    ''' <param name="typConnection"></param>
    ''' <param name="sCondition">WHERE... part of the SQL String</param>
    Public Shared Function GetSQL_WidgetLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [WidgetID] "
            sSQL &= ", [Textifled1] "
            sSQL &= ", [ProductID] "
            sSQL &= " FROM [WidgetLine] "
            sSQL &= sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
        Return sSQL
    End Function

    ''' <summary>checks if the given Textifled1 allready exists</summary>
    ''' <param name="sCode">the Textifled1 to check</param>
    ''' <param name="lExceptID">ignores the record with this ID</param>
    ''' <param name="typConnection">the Connection to work on</param>
    ''' <returns>True if exists else false</returns>
    Public Shared Function IsExist_WidgetLine(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            ' The check runs across the lines of every widget, not just one. With lExceptID left
            ' at 0, only a row with ID 0 is skipped.
            sSQL = GetSQL_WidgetLine(typConnection, " WHERE [Textifled1] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' As in IsExist_Widget, False from DatasetIsEmpty means a matching row exists.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.False
                    Return True

                Case TrueFalseErrorType.True
                    Return False

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return blnReturn
    End Function

#End Region

End Class
