' Builds and runs the SQL for PrintingFormat_ML, which holds a Report text per printing format and
' language, keyed by PrintingFormatID and LanguageID. Update_PrintingFormat_ML, called by
' UpdatePrintingFormat, asks IsExist_PrintingFormat_ML (built on GetSQL_PrintingFormat_ML) whether
' the row exists, then runs either the UPDATE or the INSERT text. The language always comes from
' the connection's current language, not from the entity. Nothing here begins or commits a
' transaction; statements go through ExecTransaction inside whatever the caller opened.
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

''' <summary>
''' Holds only Shared methods; all context comes from the connection argument.
''' </summary>
Public Class clsPrintingFormat_ML
    ''' <summary>
    ''' The entity's ID must already be the saved master ID, because it becomes PrintingFormatID as
    ''' is.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PrintingFormat_ML(ByVal typPrintingFormat As cls_PrintingFormat, ByVal typConnection As IConnectionVars) As String
        '------------------------------------------------------------
        '   DESCRIPTION:	This function generates an SQL Commandline 
        '               to Insert data into table <PrintingFormat_ML>. 
        '-----------------------Paramerters list----------------------------
        '<typPrintingFormat> (IN) - PrintingFormat Entity
        '<strCommand> - (Return) SQL Commandline

        Dim strCommand As String = ""

        Try
            '---------------------------------------------------------------
            With typPrintingFormat
                strCommand = " INSERT INTO [PrintingFormat_ML] "
                strCommand &= " ( "
                strCommand &= "  [PrintingFormatID] "
                strCommand &= ", [Report] "
                strCommand &= ", [LanguageID] "
                strCommand &= " ) "
                strCommand &= " VALUES "
                strCommand &= " ( "
                strCommand &= "  " & .ID
                strCommand &= ", " & typConnection.dbcConnector.Str2SQL(.Report)
                ' The language is not stored in the entity, so the row is always written for the
                ' connection's current language.
                strCommand &= ", " & typConnection.chlHandler.Language.CurrentLanguageID
                strCommand &= " ) "

            End With

            '---------------------------------------------------------------
        Catch ex As Exception
            '---------------------------------------------------------------
            strCommand = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strCommand
    End Function

    ''' <summary>
    ''' PrintingFormatID and LanguageID are set to the same values the WHERE clause matches, so in
    ''' effect only Report changes. For ID 12 and language 3 it updates WHERE [PrintingFormatID] =
    ''' 12 AND LanguageID = 3.
    ''' </summary>
    Public Shared Function GetSQL_Update_PrintingFormat_ML(ByVal typPrintingFormat As cls_PrintingFormat, ByVal typConnection As IConnectionVars) As String

        '------------------------------------------------------------
        '   DESCRIPTION:	This function generates an SQL Commandline 
        '               to Update data into table 'PrintingFormat_ML'. 
        '-----------------------Paramerters list----------------------------
        '<typPrintingFormat> (IN) - PrintingFormat Entity
        '<strCommand> - (Return) SQL Commandline

        Dim strCommand As String = ""


        Try
            '---------------------------------------------------------------
            With typPrintingFormat
                strCommand = " UPDATE [PrintingFormat_ML] "
                strCommand &= " SET "
                strCommand &= " [PrintingFormatID] = " & .ID & ", "
                strCommand &= " [Report] = " & typConnection.dbcConnector.Str2SQL(.Report) & ", "
                strCommand &= " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " "

                strCommand &= " WHERE "
                strCommand &= " [PrintingFormatID] "
                strCommand &= " = "
                strCommand &= .ID

                strCommand &= " AND LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID

            End With

        Catch ex As Exception
            '---------------------------------------------------------------
            strCommand = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strCommand
    End Function

    '----------------------------------Return List -----------------------------------
    'strCmd  (Return)
    '--------------------------------------------------------------------------------
    Public Shared Function GetSQL_PrintingFormat_ML(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        '------------------------------------------------------------
        '   DESCRIPTION:	This function generates an SQL Commandline 
        '               to select data from table 'PrintingFormat_ML'. 
        '-----------------------Paramerters list----------------------------
        '<sCondition> - Condition Statement when retrieve data from <PrintingFormat_ML> table.  
        '<strCmd> - (Return) SQL Commandline
        '-------------------------------------------------------------
        Dim strCmd As String = ""

        Try
            '--------------------------------------------

            strCmd = " SELECT "
            strCmd &= "  [ID] "
            strCmd &= ", [PrintingFormatID] "
            strCmd &= ", [Report] "
            strCmd &= ", [LanguageID] "
            strCmd &= " FROM [PrintingFormat_ML] "
            strCmd &= sCondition

            '--------------------------------------------
        Catch ex As Exception
            strCmd = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strCmd
    End Function

    ''' <summary>
    ''' Upserts the current-language row: UPDATE if it exists, INSERT otherwise. Returns True only
    ''' when ExecTransaction succeeds. In UpdatePrintingFormat it runs between BeginTransaction and
    ''' CommitTransaction, so it commits or rolls back together with the master update.
    ''' </summary>
    Public Shared Function Update_PrintingFormat_ML(ByVal typPrintingFormat As cls_PrintingFormat, ByVal typConnection As IConnectionVars) As Boolean
        '------------------------------------------------------------
        '   DESCRIPTION:	This function updates or inserts the PrintingFormat_ML row
        '               of the current language for the master table 'PrintingFormat'.
        '-----------------------Paramerters list----------------------------
        '<typPrintingFormat> (IN) - Entity of the table 'PrintingFormat'
        '--Return list----------------------------------------------------------
        '<True> when update successfully
        '-------------------------------------------------------------
        Dim blnReturn As Boolean = False
        Try
            '-------------------------------------------
            Dim strCommand As String = ""

            ' The existence check and the write are two separate round trips.
            If IsExist_PrintingFormat_ML(typPrintingFormat.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
                strCommand = GetSQL_Update_PrintingFormat_ML(typPrintingFormat, typConnection)
            Else
                strCommand = GetSQL_Insert_PrintingFormat_ML(typPrintingFormat, typConnection)
            End If
            If typConnection.dbcConnector.ExecTransaction(strCommand) = True Then
                blnReturn = True
            Else
                ' A failed statement is reported here, and the False result makes
                ' UpdatePrintingFormat roll back.
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

            '-------------------------------------------
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Maps DatasetIsEmpty to a Boolean: not empty gives True, empty gives False. An error is
    ''' reported and also gives False, so Update_PrintingFormat_ML would then try an INSERT.
    ''' </summary>
    Public Shared Function IsExist_PrintingFormat_ML(ByVal lPrintingFormatID As Long, ByVal iLanguageID As Integer, ByVal typConnection As IConnectionVars) As Boolean
        '------------------------------------------------------------
        '   DESCRIPTION:	This function checks whether a PrintingFormat_ML row
        '               exists for the printing format and language.
        '-----------------------Paramerters list----------------------------
        '<lPrintingFormatID> (IN) - ID of the printing format.
        '<iLanguageID> (IN) - Language ID of the Language table.
        '--Return list----------------------------------------------------------
        '<True> when the row exists
        '-------------------------------------------------------------
        Dim blnReturn As Boolean = False

        Try
            '--------------------------------------
            Dim strCmd As String = ""
            Dim dtsDataSet As DataSet
            Dim enmResult As TrueFalseErrorType

            ' Both IDs are numbers joined straight into the clause, which selects at most the rows
            ' of one format and language.
            strCmd = GetSQL_PrintingFormat_ML(typConnection, " WHERE [PrintingFormatID] = " & lPrintingFormatID & " AND [LanguageID] = " & iLanguageID)

            dtsDataSet = typConnection.dbcConnector.GetDataSet(strCmd)

            enmResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
            Select Case enmResult
                Case TrueFalseErrorType.ErrorOccured
                    '---------------------------------------------------------------
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                ' False from DatasetIsEmpty means rows were found, which is why it maps to True.
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
            '--------------------------------------

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after a caught exception or a result matching none of the three cases, and
        ' it returns False.
        Return blnReturn
    End Function
End Class
