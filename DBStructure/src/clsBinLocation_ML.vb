' Stores each bin location's Code and Description per language in WMS_BinLocation_ML, one row for
' each WMS_BinLocationID and LanguageID pair. Every write and existence check uses
' chlHandler.Language.CurrentLanguageID, so only the current language's row is ever touched.
' Update_WMS_BinLocation_ML first calls IsExist_WMS_BinLocation_ML, which runs the select builder
' with a filter on both keys. It then takes the update or insert builder's text and runs it
' through ExecTransaction. The builders only produce SQL text, and on failure they return an EXEC
' LogCriticalError statement instead.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA

Public Class clsBinLocation_ML
    ''' <summary>
    ''' The row's key is the bin location's own ID plus the current language. Bin location 9 in
    ''' language 2 gets a row with WMS_BinLocationID 9 and LanguageID 2.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_BinLocation_ML(ByVal typWMS_BinLocation As cls_WMS_BinLocation, ByVal typConnection As IConnectionVars) As String
        Dim sQuery As String
        Dim typCurrentWMS_BinLocation As cls_WMS_BinLocation

        sQuery = ""
        Try

            typCurrentWMS_BinLocation = typWMS_BinLocation

            'Building of insert SQL query

            sQuery = " INSERT INTO [WMS_BinLocation_ML] "
            sQuery += " ( "
            sQuery += "  [Code]"
            sQuery += ", [Description]"
            sQuery += ", [LanguageID]"
            sQuery += ", [WMS_BinLocationID]"
            sQuery += " ) "
            sQuery += " VALUES "
            sQuery += " ( "
            ' Text fields go through dbcConnector.Str2SQL, while the two numbers are appended
            ' directly.
            sQuery += "  " & typConnection.dbcConnector.Str2SQL(typCurrentWMS_BinLocation.Code)
            sQuery += ", " & typConnection.dbcConnector.Str2SQL(typCurrentWMS_BinLocation.Description)
            sQuery += ", " & typConnection.chlHandler.Language.CurrentLanguageID
            sQuery += ", " & typCurrentWMS_BinLocation.ID
            sQuery += " ) "

            typCurrentWMS_BinLocation = Nothing

        Catch ex As Exception
            sQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sQuery
    End Function

    Public Shared Function GetSQL_Update_WMS_BinLocation_ML(ByVal typWMS_BinLocation As cls_WMS_BinLocation, ByVal typConnection As IConnectionVars) As String
        Dim sQuery As String
        Dim typCurrentWMS_BinLocation As cls_WMS_BinLocation
        sQuery = ""

        Try

            typCurrentWMS_BinLocation = typWMS_BinLocation
            'Building of update SQL query
            sQuery = " UPDATE [WMS_BinLocation_ML] "
            sQuery += " SET "
            sQuery += " [Code]" & " = " & typConnection.dbcConnector.Str2SQL(typCurrentWMS_BinLocation.Code) & ", "
            sQuery += " [Description]" & " = " & typConnection.dbcConnector.Str2SQL(typCurrentWMS_BinLocation.Description) & ", "
            sQuery += " [LanguageID]" & " = " & typConnection.chlHandler.Language.CurrentLanguageID & ", "
            ' WMS_BinLocationID and LanguageID are set to the same values the WHERE clause filters
            ' on, so only Code and Description actually change. For bin location 9 in language 2
            ' the statement ends WHERE [WMS_BinLocationID] = 9 AND [LanguageID] = 2.
            sQuery += " [WMS_BinLocationID]" & " = " & typCurrentWMS_BinLocation.ID & " "
            sQuery += " WHERE "
            sQuery += " [WMS_BinLocationID] "
            sQuery += " = "
            sQuery &= typCurrentWMS_BinLocation.ID
            sQuery += " AND "
            sQuery += " [LanguageID] = "
            sQuery &= typConnection.chlHandler.Language.CurrentLanguageID

            typCurrentWMS_BinLocation = Nothing
        Catch ex As Exception
            sQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sQuery
    End Function

    ''' <summary>
    ''' sCondition is appended unchanged, so it must supply its own leading space and WHERE. Empty
    ''' returns every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_BinLocation_ML(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sQuery As String = ""

        Try
            sQuery = " SELECT "
            sQuery += "  [ID]"
            sQuery += ", [Code]"
            sQuery += ", [Description]"
            sQuery += ", [LanguageID]"
            sQuery += ", [WMS_BinLocationID]"
            sQuery += " FROM [WMS_BinLocation_ML] "
            sQuery += sCondition

        Catch ex As Exception
            sQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sQuery

    End Function

    ''' <summary>
    ''' Returns True only when ExecTransaction succeeds. Any other path never assigns the function
    ''' name, so the result stays False.
    ''' </summary>
    Public Shared Function Update_WMS_BinLocation_ML(ByVal typWMS_BinLocation As cls_WMS_BinLocation, ByVal typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Dim sQuery As String

        Try
            sQuery = ""
            ' IsExist also returns False on a SQL error, so a failed check leads to an insert
            ' attempt rather than an update.
            If IsExist_WMS_BinLocation_ML(typWMS_BinLocation.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
                sQuery = GetSQL_Update_WMS_BinLocation_ML(typWMS_BinLocation, typConnection)
            Else
                sQuery = GetSQL_Insert_WMS_BinLocation_ML(typWMS_BinLocation, typConnection)
            End If
            bSuccess = typConnection.dbcConnector.ExecTransaction(sQuery)
            If bSuccess = True Then
                Update_WMS_BinLocation_ML = True
            Else
                ' The write reported failure without throwing, so the connector's stored exception
                ' is passed on.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' True only when DatasetIsEmpty reports NotEmpty. Empty, SQLError and a caught exception all
    ''' end in False.
    ''' </summary>
    Public Shared Function IsExist_WMS_BinLocation_ML(ByVal lWMS_BinLocationID As Long, ByVal iLanguageID As Integer, ByVal typConnection As IConnectionVars) As Boolean
        Dim sSQL As String = ""
        Dim dtsData As DataSet
        Dim enumStatus As TrueFalseErrorType

        Try

            sSQL = GetSQL_WMS_BinLocation_ML(typConnection, " WHERE [WMS_BinLocationID] = " & lWMS_BinLocationID & " AND [LanguageID] = " & iLanguageID)
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            enumStatus = typConnection.dbcConnector.DatasetIsEmpty(dtsData)
            Select Case enumStatus
                Case TrueFalseErrorType.SQLError
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                Case TrueFalseErrorType.NotEmpty
                    Return True
                Case TrueFalseErrorType.Empty
                    Return False
            End Select

        Catch ex As Exception
            'Log the error and notify the user
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return False

    End Function

End Class
