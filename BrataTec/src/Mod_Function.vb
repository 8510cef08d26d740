' Defines the record and search-option types for functions and builds the SELECT that reads each
' function with its description in the current language. The query left-joins the per-language
' table on the current language ID. A function with no translation still appears and shows its
' base description.
Imports System.Windows

Module Mod_Function

#Region " --------- Enumerators and User-Defined types ------------- "

#Region "Data Types - Function Data"
    ''' <summary>
    ''' Holds one function row. ML carries the keys of its matching per-language row.
    ''' </summary>
    Structure TB_Function
        Dim ID As Long
        Dim Code As Long
        Dim Description As String
        Dim ML As TB_Function_ML
    End Structure

    Structure TB_Function_ML
        Dim ID As Long
        Dim FunctionID As Long
        Dim LanguageID As Long
    End Structure

#End Region

#Region "Data Types Search Functions"
    Structure SearchFunction_OptionTypes
        Dim SearchKey As String '--> This can either be SearchText or SearchID 
        Dim SearchType As SearchFunction_Types
        Dim SortBy As SearchFunction_SortByTypes
    End Structure
    Enum SearchFunction_SortByTypes
        ID = 1
        Code = 2
        Description = 3
        SortingPosition = 4
    End Enum
    Enum SearchFunction_Types
        ID = 1
        Code_EqualTo = 2
        Code_SearchLIKE = 3
        Description = 4
    End Enum
#End Region

#End Region

#Region "Cls_Function Set Routine"
    ''' <summary>
    ''' Builds the query text only, and the caller runs it. The language ID is read from
    ''' glngLanguage when this is called, so the text fits only the language current at that moment.
    ''' </summary>
    Function GetSQL_GetFunctionDetail_ML() As String
        Try
            Dim strSQL As String = ""
            strSQL += "   SELECT "
            strSQL += "   F.ID, "
            strSQL += "   F.[Code], "
            ' Falls back to the base description when the left join finds no translation row. For
            ' example, language 2 with no Function_ML row returns F.Description.
            strSQL += "   CASE WHEN VALLATRO.[ID] IS NULL THEN F.[Description] ELSE VALLATRO.[Description] END AS [Description], "
            strSQL += "   F.[ParentID], "
            strSQL += "   F.[SortingPosition] "
            strSQL += "   FROM "
            strSQL += "       [Function] AS [F] "
            strSQL += "       LEFT JOIN "
            strSQL += "       [Function_ML] AS [VALLATRO]"
            strSQL += "       ON F.ID = VALLATRO.FunctionID AND VALLATRO.LanguageID = " & glngLanguage.CurrentLanguageID & " "

            Return strSQL

        Catch Ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)

            ' After the error is reported, callers get an empty string rather than a query.
            Return ""
        End Try
    End Function

#End Region


End Module
