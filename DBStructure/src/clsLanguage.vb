' Loads the system languages into an array of TB_Language, attaching each language's display
' formats. For each language, a query built by GetSQL_Formats returns one row per format type.
' These rows fill a hashtable keyed by the upper-cased format type name. GetLanguages and
' Search_Language supply the language rows ordered by description.
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Public Class clsLanguage

    ''' <summary>
    ''' Holds one language's details together with its Formats table, which maps an upper-cased
    ''' format type name to its format string.
    ''' </summary>
    Public Structure TB_Language
        Public Code As String
        Public CultureInfoName As String
        Public Description As String
        Public ID As Long
        Public Formats As Hashtable
        Public RTL As Boolean
    End Structure

#Region "Language - Retrieve Data"

    ''' <summary>
    ''' Returns one row per FormatType. Because both joins are LEFT joins, a type with no Format row
    ''' for either language still appears. The handler builds the FormatString field from the Format
    ''' and DefaultFormat aliases, so it can use the language's own format and the default
    ''' language's format.
    ''' </summary>
    Public Shared Function GetSQL_Formats(ByVal lLangageID As Long,
                                          ByVal typConnection As IConnectionVars) As String
        Return "SELECT " & typConnection.chlHandler.GenerateMLFieldStatement("FormatString", "Format", "DefaultFormat", "") & "[FormatType].[Name] " &
                "FROM FormatType " & vbCrLf &
                "LEFT JOIN [Format] ON [Format].[FormatTypeID] = [FormatType].[ID] " &
                "AND Format.LanguageID = " & lLangageID & vbCrLf &
                "LEFT JOIN [Format] AS [DefaultFormat] ON [DefaultFormat].[FormatTypeID] = [FormatType].[ID] " &
                "AND DefaultFormat.LanguageID = " & typConnection.chlHandler.Language.DefaultLanguageID
    End Function
    ''' <summary>
    ''' Element 0 of lLang is left as an empty placeholder, and languages occupy indices 1 to n in
    ''' description order. Three languages give an upper bound of 3. The function returns Yes even
    ''' when no languages load or a format query fails. Unknown is returned only after an exception.
    ''' </summary>
    Public Shared Function LoadSystemlanguages(ByRef lLang() As TB_Language, ByVal typConnection As IConnectionVars) As TrueFalseErrorType
        Try
            Dim sSQL As String = ""

            'Declare a dataset for Language
            Dim dtsDataSet As DataSet = GetLanguages(typConnection)

            'Declare a language translation list
            ReDim lLang(0)

            'This temp dataset will be populated for every language
            Dim dtsTempDataSet As DataSet

            'Load every language
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet) = TrueFalseErrorType.No Then
                Dim iRowCount As Integer = dtsDataSet.Tables(0).Rows.Count

                Dim iCount As Integer
                Dim iRowLoop As Integer

                'Loop for every language
                For iCount = 1 To iRowCount

                    'Increase the size of the Language tanslation list for every language
                    ReDim Preserve lLang(iCount)

                    'Place the info of the language in the select record
                    With dtsDataSet.Tables(0).Rows(iCount - 1)
                        'Store all the details in the language translation list
                        lLang(iCount).ID = .Item("ID")
                        lLang(iCount).Code = .Item("Code")
                        lLang(iCount).Description = .Item("Description")
                        lLang(iCount).CultureInfoName = .Item("CultureInfoName")
                        ' Val of the column text must equal 1, so "1" gives True and "0" or an
                        ' empty value gives False.
                        lLang(iCount).RTL = Val(.Item("RTL").ToString) = 1
                        lLang(iCount).Formats = New Hashtable

                        'Get the formats for this language
                        sSQL = GetSQL_Formats(.Item("ID"), typConnection)

                        'Get the dataset
                        dtsTempDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTempDataSet)
                            Case TrueFalseErrorType.No

                                'Loop through all the records
                                For iRowLoop = 0 To dtsTempDataSet.Tables(0).Rows.Count - 1
                                    'Place the info of the format in the select record
                                    With dtsTempDataSet.Tables(0).Rows(iRowLoop)
                                        ' Keys are upper-cased, so lookups must use upper-case
                                        ' names. A later row with the same name overwrites the
                                        ' earlier entry.
                                        lLang(iCount).Formats.Item(.Item("Name").ToString.ToUpper) = .Item("FormatString")
                                    End With
                                Next

                            Case TrueFalseErrorType.Unknown
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        End Select
                    End With
                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return TrueFalseErrorType.Unknown
        End Try

        Return TrueFalseErrorType.Yes
    End Function

#End Region

#Region "Language - Search Method"

    ''' <summary>
    ''' sCondition is appended after the table name, so it needs a leading space. Returns Nothing
    ''' after an exception.
    ''' </summary>
    Public Shared Function Search_Language(ByVal typConnection As IConnectionVars,
                                           Optional sCondition As String = "") As DataSet
        Try
            Dim sSQL As String = ""
            sSQL = " SELECT * FROM [Language] "
            sSQL &= sCondition

            Return typConnection.dbcConnector.GetDataSet(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetLanguages(ByVal typConnection As IConnectionVars) As DataSet
        Try
            ' A dataset is returned whatever the current language. The result is Nothing only
            ' after an exception.
            Return Search_Language(typConnection, " ORDER BY [Description] ")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
        Return Nothing
    End Function

#End Region

End Class
