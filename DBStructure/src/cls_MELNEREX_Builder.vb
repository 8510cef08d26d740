' Holds a saved query definition, made of joined views plus output fields, and turns it into SQL
' text; when UseManualSQLString is Yes it uses the hand-written ManualSQLString instead. The
' SQLString property drives generation. GenerateSQLSelect builds the SELECT/FROM/JOIN body, and
' WrapSQLInSelectDatatable or WrapSQLInSummariseStatements nests that body as a derived table
' named dt. GenerateSQLWhere and GenerateSQLSortBy then add the filter and ORDER BY outside the
' wrapper, where the field aliases can be seen. The control methods change Views and Fields from a
' tree view (root nodes are views, child nodes are fields) or from grid columns, and keep order
' numbers contiguous and aliases distinct. Most methods report exceptions through the connection's
' handler and return an empty or default result instead of throwing.
Imports Newtonsoft.Json
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports CommonLibrary
Imports System.Windows.Forms
Imports LANTAVIAGrid
Imports DevExpress.XtraGrid.Columns
Imports LANTAVIA.Entities
Imports DevExpress.XtraGrid.Views.Base


''' <summary>
''' Marks the class as a row of the MELNEREX_Builder sync table. Members whose Field attribute says
''' Sync:=False, such as ID and the Views and Fields lists, stay out of the synced column set.
''' </summary>
<cls_Sync.Table("MELNEREX_Builder", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_MELNEREX_Builder
    Inherits cls_Sync
    Implements ICloneable

    ''' <summary>
    ''' The tree node Tag is read back by GetFieldUsingNode and AddField(TreeNode), which cast it
    ''' straight to this type. A field node therefore needs one of these in its Tag before either
    ''' method is called.
    ''' </summary>
    Public Class nodeExtraInfo
        'This class is used to attach additional properties when fields are loaded from the DB or another client to the tree view.
        'The info is attached within the Tag property of the TreeNode
        Public SQLDataType As enumSQLDataType
    End Class

#Region " Propteries "

    <cls_Sync.Field(Sync:=False)> Public ID As Long
    <cls_Sync.Field(Sync:=True)> Public Name As String = ""
    <cls_Sync.Field(Sync:=True)> Public Description As String = ""
    <cls_Sync.Field(Sync:=True)> Public UseManualSQLString As YesNoType = YesNoType.No
    <cls_Sync.Field(Sync:=True)> Public ManualSQLString As String = ""
    ''' <summary>
    ''' The views that make up the FROM clause. ViewOrder sorts them, and the view with JoinType
    ''' ViewBase is expected at order 0.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public Views As New List(Of cls_MELNEREX_Builder_View)
    ''' <summary>
    ''' The output columns. FieldOrder sets their SELECT order, and FieldAlias is what the outer
    ''' WHERE, ORDER BY, summary and grid code refer to.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public Fields As New List(Of cls_MELNEREX_Builder_Field)
    <cls_Sync.Field(Sync:=True)> Public dxFilterString As String
    ''' <summary>
    ''' Raw SQL filter text that GenerateSQLWhere places after the dt wrapper. A leading WHERE
    ''' keyword is optional.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)> Public sqlFilterString As String
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.LANTAVIA_FORMS_TYPE")> Public TypeID As Long
    <cls_Sync.Field(Sync:=True)> Public IsModified As YesNoType = YesNoType.No
    <cls_Sync.Field(Sync:=True)> Public LastUpdated As DateTime
    <cls_Sync.Field(Sync:=True, DependantClass:="cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public LastUserID As Long
    <cls_Sync.Field(Sync:=True)> Public CreatedDate As DateTime
    <cls_Sync.Field(Sync:=True, DependantClass:="cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public CreatedByID As Long
    <cls_Sync.Field(Sync:=True)> Public Active As YesNoType = YesNoType.Yes
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.DATA_WIZARD_MODULE")> Public ModuleID As Long
    ''' <summary>
    ''' Every Catch block reports through this object's chlHandler. The parameterless constructor
    ''' leaves it unset.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Private _typConnection As IConnectionVars

#End Region

#Region " Cloning, Equality, & Serialize/Deserialize "

    <cls_Sync.Field(Sync:=False)> Public _Orig_TypeID As Long
    <cls_Sync.Field(Sync:=False)> Public _Orig_ID As Long
    <cls_Sync.Field(Sync:=False)> Public _AffirmedSaveAsNew As Boolean = False

#End Region

#Region " Constructors "

    Public Sub New(ByVal typConnection As IConnectionVars)
        MyBase.New()
        _typConnection = typConnection
    End Sub

    Public Sub New()
        'Only use this for a Unit Test.  Do not use in production.
        MyBase.New()
    End Sub

#End Region

#Region " SQL Text Generation "

    ''' <summary>
    ''' Default parameterised property, so it can also be used as builder(True, True). With no top
    ''' count, iTopRows 0 becomes TOP 100 PERCENT.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Default Public ReadOnly Property SQLString(ByVal bIncludeWhere As Boolean, ByVal bIncludeOrder As Boolean, Optional ByVal iTopRows As Integer = 0, Optional ByVal IncludeNaturalDisplayOrder As Boolean = False, Optional bDontWrapInSelectTop As Boolean = False, Optional ByVal bSelectTotals As Boolean = False) As String
        Get
            ' This step produces the whole statement except, in most cases, the ORDER BY. In the
            ' builder path the WHERE is added only when the result is wrapped in dt or in the
            ' summary.
            Dim ICSSQL As String = GenerateSQLSelect(iTopRows, IncludeNaturalDisplayOrder, bDontWrapInSelectTop, bIncludeWhere, bSelectTotals)
            ' The ORDER BY goes after whatever the select step returned, outside any wrapper,
            ' unless the manual SQL path has already appended it with the filter.
            If bIncludeOrder AndAlso Not (UseManualSQLString = YesNoType.Yes AndAlso bIncludeWhere AndAlso Not bSelectTotals) Then ICSSQL &= ControlChars.NewLine & GenerateSQLSortBy()

            ' Example: two fields, one sorted ascending by alias Name, with bIncludeWhere and
            ' bIncludeOrder set and filter "Active = 1". The result is "SELECT TOP 100 PERCENT *
            ' FROM ( ... ) AS dt", then " WHERE Active = 1 ", then " ORDER BY  [Name]  ASC ".
            Return ICSSQL
        End Get
    End Property

    ''' <summary>
    ''' Parameters are positional in a different order from SQLString: the top-row count and the
    ''' natural-order flag come first, and the where flag comes after the wrap flag.
    ''' </summary>
    Private Function GenerateSQLSelect(ByVal iTopRows As Integer, ByVal bIncludeNaturalDisplayOrder As Boolean, Optional bDontWrapInSelectTop As Boolean = False, Optional ByVal bIncludeWhere As Boolean = False, Optional bSelectTotals As Boolean = False) As String
        'Top is the string used for SELECT TOP ___ This is added at the same time as the select statement is generated.
        Dim bFoundDefaultField As Boolean

        Try
            'SELECT [FieldAlias1] = ViewAlias.Fieldname1, [FieldAlias2] = ViewAlias.Fieldname2 
            'FROM ViewName [ViewAlias]
            'LEFT JOIN Client (nolock) AS Clients ON Clients.ID = PolicyViews.ClientID

            Dim ICSSQL As String = String.Empty

            'If we are using a manual SQL string, then skip the complicated stuff
            If UseManualSQLString = YesNoType.Yes Then
                ' The manual path never looks at Views or Fields; the stored text is used as it
                ' is.
                ICSSQL = ManualSQLString

                If bSelectTotals Then
                    ' For totals, only the WHERE goes inside the summary wrapper. SQLString still
                    ' adds ORDER BY after the wrapper when it is asked to.
                    ICSSQL = WrapSQLInSummariseStatements(ICSSQL, "dt", iTopRows, bIncludeWhere)
                    Return ICSSQL
                End If

                If bDontWrapInSelectTop = False Then
                    ' Passing bIncludeWhere as bIncludeWhereAndOrder makes the wrapper add both
                    ' the WHERE and the ORDER BY. SQLString relies on this when it skips its own
                    ' sort clause.
                    ICSSQL = WrapSQLInSelectDatatable(ICSSQL, "dt", iTopRows, bIncludeWhere)
                Else
                    ' Without the wrapper, the filter and sort are appended straight after the
                    ' manual SQL. This only works if that text ends in a form that can take a
                    ' WHERE.
                    If bIncludeWhere Then
                        ICSSQL &= vbNewLine & GenerateSQLWhere()
                        ICSSQL &= vbNewLine & GenerateSQLSortBy()
                    End If
                End If
                Return ICSSQL

            End If

            'generate the select string
            'Start to populate the Field details
            For Each dbObj As cls_MELNEREX_Builder_View In Views
                ' A non-base view with no JoinToViewID is meant to mark the text as "Error". The
                ' assignment at the next step replaces ICSSQL, so only the later code decides the
                ' result.
                If dbObj.JoinType <> eJoinType.ViewBase And dbObj.JoinToViewID = 0 Then
                    ICSSQL = "Error"
                End If
            Next

            ICSSQL = "SELECT "
            ' Columns come out in FieldOrder, not in list order. The first column gets four spaces
            ' and each later one a leading comma, so no trailing comma has to be trimmed.
            Dim lstOrderedFields As List(Of cls_MELNEREX_Builder_Field) = Fields.OrderBy(Function(x) x.FieldOrder).ToList
            For Each fld As cls_MELNEREX_Builder_Field In lstOrderedFields
                ICSSQL &= ControlChars.NewLine
                ' Equals picks out the first element. If a field is compared equal to the first,
                ' it would also get the no-comma form.
                If fld.Equals(lstOrderedFields.First) Then
                    ICSSQL &= "    " & fld.GetSQLColumnContent
                Else
                    ICSSQL &= "  , " & fld.GetSQLColumnContent
                End If
                If fld.DefaultSearch = YesNoType.Yes Then bFoundDefaultField = True

            Next

            ' With no fields the bare "SELECT" is returned with no FROM and no dt wrapper, so
            ' callers can detect an empty definition.
            If ICSSQL.Trim = "SELECT" Then Return ICSSQL 'This means there are no fields selected

            'Set a default default search if not found
            If bFoundDefaultField = False Then
                ' This fallback marks the first field in list order, which may not have the lowest
                ' FieldOrder. It changes the field itself as a side effect of building SQL.
                Fields(0).DefaultSearch = YesNoType.Yes
            End If
            ICSSQL &= ControlChars.NewLine & "FROM "

            ' The base view must sort first, because every later view turns into a JOIN whose ON
            ' clause points at a view that is already named.
            For Each View As cls_MELNEREX_Builder_View In Views.OrderBy(Function(x) x.ViewOrder).ToList
                If View.JoinType = eJoinType.ViewBase Then
                    'This is the main (bottom) table
                    If View.ViewAlias.ToUpper = View.Name.ToUpper Then
                        ICSSQL &= " [" & View.Name & "] "
                    Else
                        ICSSQL &= " [" & View.Name & "] AS [" & View.ViewAlias & "] "
                    End If
                Else
                    ' Only OuterJoin (written as LEFT JOIN) and InnerJoin have a keyword here.
                    Select Case View.JoinType
                        Case eJoinType.OuterJoin
                            ICSSQL &= " LEFT JOIN "
                        Case eJoinType.InnerJoin
                            ICSSQL &= " INNER JOIN "
                    End Select

                    If View.ViewAlias.ToUpper = View.Name.ToUpper Then
                        ICSSQL &= " [" & View.Name & "] ON "
                    Else
                        ICSSQL &= " [" & View.Name & "] AS [" & View.ViewAlias & "] ON "
                    End If
                    ' Builds "ON [ThisAlias].[JoinFromField] = [OtherAlias].[JoinToField]".
                    ' JoinToDBObject must be set for every non-base view; if it is Nothing, an
                    ' exception is raised here and the whole method returns "".
                    ICSSQL &= " [" & View.ViewAlias & "].[" & View.JoinFromField & "] = "
                    ICSSQL &= " [" & View.JoinToDBObject.ViewAlias & "].[" & View.JoinToField & "] "
                End If
                ICSSQL &= ControlChars.NewLine
            Next

            Dim NaturalDisplayOrderCoumn As String

            ' The extra column reads ID from the dt derived table, so it only works when one of
            ' the selected aliases is ID.
            If bIncludeNaturalDisplayOrder Then
                NaturalDisplayOrderCoumn = " *" & ControlChars.NewLine
                NaturalDisplayOrderCoumn &= ", ID AS NaturalDisplayOrder" & ControlChars.NewLine

                NaturalDisplayOrderCoumn &= " "
            Else
                NaturalDisplayOrderCoumn = " * "
            End If

            'Wrap it in the top statement
            If bSelectTotals Then
                ICSSQL = WrapSQLInSummariseStatements(ICSSQL, "dt", iTopRows, bIncludeWhere)
            Else
                If bDontWrapInSelectTop = False Then
                    ' Example: iTopRows 0 gives "SELECT TOP 100 PERCENT  *  FROM (" and iTopRows
                    ' 50 gives "SELECT TOP 50 * FROM (". The space before the asterisk comes from
                    ' NaturalDisplayOrderCoumn.
                    If iTopRows = 0 Then
                        ICSSQL = "SELECT TOP 100 PERCENT " & NaturalDisplayOrderCoumn & " FROM (" & ControlChars.NewLine & ICSSQL
                        ICSSQL &= ") AS dt"
                    Else
                        ICSSQL = "SELECT TOP " & iTopRows & NaturalDisplayOrderCoumn & " FROM (" & ControlChars.NewLine & ICSSQL
                        ICSSQL &= ") AS dt"
                    End If
                    ' With bDontWrapInSelectTop set, the builder path returns the bare select with
                    ' no WHERE, even when bIncludeWhere is True.
                    If bIncludeWhere Then
                        ICSSQL &= ControlChars.NewLine & GenerateSQLWhere()
                    End If
                End If
            End If

            clsCommonFunctions.DebugWriteline(ICSSQL)

            Return ICSSQL

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Finds the first top-level SELECT in sSQL and inserts the wrapper there, so any text before
    ''' it stays outside the derived table. Example: "WITH x AS (SELECT 1) SELECT * FROM x" becomes
    ''' "WITH x AS (SELECT 1) SELECT TOP 100 PERCENT * FROM (SELECT * FROM x) AS dt".
    ''' </summary>
    Private Function WrapSQLInSelectDatatable(sSQL As String, ByVal sDataTableName As String, Optional ByVal iTopRows As Integer = -1, Optional bIncludeWhereAndOrder As Boolean = False, Optional sWhereClause As String = "") As String
        Try
            Dim lIndex As Integer = 0
            Dim sFirstFew As String
            Dim bFoundValidSelectStatement As Boolean = False

            sSQL = sSQL.Trim
            ' The search runs on an upper-cased copy so the keyword match ignores case, while the
            ' substrings and the insert use the original text at the same index.
            Dim sSQLUpper As String = sSQL.ToUpper

            ' A caller-supplied WHERE clause wins. Otherwise the builder's own filter is used.
            If sWhereClause.Trim = "" Then
                sWhereClause = GenerateSQLWhere()
            End If

            Dim OrderByClause As String = GenerateSQLSortBy()

            'There could be whitespace in between select and the first field name, so we need to loop to find the select start position 
            While lIndex >= 0
                '1.  find the first index of "SELECT"
                lIndex = sSQLUpper.IndexOf("SELECT", lIndex)
                If lIndex < 0 Then Exit While

                '2.  Make sure this is not part of a subquery with opening brackets or an equalse sign before the select statement
                If lIndex >= 2 Then
                    ' Reads up to three characters before the match. At index 11 it takes
                    ' characters 8 to 10. At index 2 the start clamps to 0 and the length to 2.
                    sFirstFew = sSQL.Substring(Math.Max(lIndex - 3, 0), Math.Min(lIndex, 3))
                    ' A "(" or "=" just before the keyword marks a subquery or assigned select, so
                    ' the search moves one character on and tries again.
                    If sFirstFew.Contains("(") Or sFirstFew.Contains("=") Then
                        'This is not a select statement, look for another select
                        lIndex += 1
                        Continue While
                    End If
                End If

                'Otherwise, we've found our select which will be the main one
                bFoundValidSelectStatement = True
                Exit While
            End While

            'If this has already been wrapped, da is the select
            If sSQL.EndsWith(") AS " & sDataTableName) = False Then

                ' If no SELECT qualifies, lIndex is -1 after the loop, so it is reset to 0 and the
                ' wrapper goes at the very start.
                If Not bFoundValidSelectStatement Then 'just check incase there was no select, somehow
                    lIndex = 0
                End If

                ' Zero or the default -1 both mean no row limit, written as TOP 100 PERCENT.
                If iTopRows <= 0 Then
                    sSQL = sSQL.Insert(lIndex, "SELECT TOP 100 PERCENT * FROM (")
                Else
                    sSQL = sSQL.Insert(lIndex, "SELECT TOP " & iTopRows.ToString & " * FROM (")
                End If

                ' A later call with the same sDataTableName sees this ending and does not nest a
                ' second wrapper. It still appends the WHERE and ORDER BY again if asked.
                sSQL &= ") AS " & sDataTableName
            End If

            'Now add the sort
            If bIncludeWhereAndOrder Then
                sSQL &= vbNewLine & sWhereClause
            End If
            If bIncludeWhereAndOrder Then
                sSQL &= vbNewLine & OrderByClause
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Turns the detail query into a single summary row. Example: a SUM field aliased Amt gives
    ''' "SELECT 1 AS SummaryRow, SUM([Amt]) AS [Amt] FROM (&lt;sql&gt; WHERE ...) AS dt". Fields
    ''' with TotalFunction 0 are left out.
    ''' </summary>
    Public Function WrapSQLInSummariseStatements(sSQL As String, ByVal sDataTableName As String, Optional ByVal iTopRows As Integer = -1, Optional bIncludeWhereAndOrder As Boolean = False) As String
        Try
            ' The filter is appended to the inner SQL before wrapping, so it limits the detail
            ' rows before they are aggregated. No ORDER BY is added here.
            If bIncludeWhereAndOrder Then
                sSQL &= vbNewLine & GenerateSQLWhere()
            End If

            Dim sSummaryFields As String = "SELECT 1 AS SummaryRow"
            Dim sFieldName As String

            For Each fld As cls_MELNEREX_Builder_Field In Fields
                If fld.TotalFunction > 0 Then
                    'Add to the summaryString
                    If fld.FieldAlias <> "" Then
                        sFieldName = fld.FieldAlias
                    Else
                        sFieldName = fld.Name
                    End If
                    sSummaryFields &= ", "
                    Select Case fld.TotalFunction
                        Case enumTotalFunction.SUM
                            sSummaryFields &= "SUM("
                        Case enumTotalFunction.AVG
                            sSummaryFields &= "AVG("
                        Case enumTotalFunction.MIN
                            sSummaryFields &= "MIN("
                        Case enumTotalFunction.MAX
                            sSummaryFields &= "MAX("
                        Case enumTotalFunction.COUNT
                            sSummaryFields &= "COUNT("
                    End Select
                    sSummaryFields &= String.Format("[{0}]) AS [{1}]", sFieldName, sFieldName)
                End If
            Next

            sSummaryFields &= " FROM ("
            ' SummaryRow is a constant 1, so the result has a column even when no field has a
            ' total.
            sSQL = sSummaryFields & sSQL & ") AS " & sDataTableName
            Return sSQL


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' Example: "Status = 1" gives " WHERE" plus a newline and "Status = 1 "; "WHERE Status = 1" is
    ''' only padded with spaces. In VB, Nothing compares equal to "", so an unset filter gives an
    ''' empty string.
    ''' </summary>
    Public Function GenerateSQLWhere() As String

        Dim str As String = String.Empty

        Try

            If sqlFilterString <> "" Then
                If sqlFilterString.ToUpper.Trim.StartsWith("WHERE") Then
                    str = " " & sqlFilterString & " "
                Else
                    str = " WHERE" & ControlChars.NewLine & sqlFilterString & " "
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return str

    End Function

    ''' <summary>
    ''' Builds the sort from fields marked SortBy, ordered by SortOrder. Example: Name ascending
    ''' (order 1) and Amount descending (order 2) give " ORDER BY  [Name]  ASC, [Amount]  DESC ".
    ''' Aliases are used because the clause is placed outside the dt wrapper.
    ''' </summary>
    Public Function GenerateSQLSortBy() As String
        'Get the list of bound fields for the sort
        Dim SortString As String = ""
        Try
            Dim tmpSortOrders As New List(Of Integer)
            'cycle through the sort orders ad sort them
            For Each oFld As cls_MELNEREX_Builder_Field In Fields
                If oFld.SortBy = YesNoType.Yes Then
                    tmpSortOrders.Add(oFld.SortOrder)
                End If
            Next
            tmpSortOrders.Sort()

            'Iterate through the sort orders and locate the field
            For Each oFld As cls_MELNEREX_Builder_Field In Fields.Where(Function(x) x.SortBy = YesNoType.Yes).OrderBy(Function(x) x.SortOrder).ToList
                ' Text columns are cast to NVARCHAR(MAX) so they can be used in the sort
                ' expression.
                Select Case oFld.SqlDataType
                    Case enumSQLDataType.Text
                        'Text or Varchar(MAX) fields cannot be used as GROUP BY fields, so wrap them in a CAST function so they are treated asan nvarchar() field
                        SortString &= " CAST([" & oFld.FieldAlias & "] AS NVARCHAR(MAX)) " & IIf(oFld.SortAscending = YesNoType.Yes, " ASC,", " DESC,")
                    Case Else
                        SortString &= " [" & oFld.FieldAlias & "] " & IIf(oFld.SortAscending = YesNoType.Yes, " ASC,", " DESC,")

                End Select

            Next

            ' Each entry ends in a comma, so the last one is trimmed. With no sorted fields the
            ' result stays "", and callers can append it without a check.
            If SortString <> "" Then SortString = " ORDER BY " & SortString.TrimEnd(","c) & " "

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            SortString = ""
        End Try
        Return SortString

    End Function

    ''' <summary>
    ''' The match ignores case. Both varbinary and filestream map to Image, numeric maps to Decimal,
    ''' and any other name gives Unknown. A Nothing argument throws inside the Try and falls through
    ''' to Unknown at the end.
    ''' </summary>
    Public Function GetSQLDataType(ByVal sDataType As String) As enumSQLDataType
        'Return the SQL Generic datatype from a columns SQL specific Datatype
        Try
            Select Case sDataType.ToLower
                Case "nvarchar", "varchar"
                    Return enumSQLDataType.VarChar
                Case "ntext", "text"
                    Return enumSQLDataType.Text
                Case "bigint"
                    Return enumSQLDataType.BigInt
                Case "decimal"
                    Return enumSQLDataType.Decimal
                Case "int"
                    Return enumSQLDataType.Int
                Case "datetime"
                    Return enumSQLDataType.DateTime
                Case "bit"
                    Return enumSQLDataType.Bit
                Case "numeric"
                    Return enumSQLDataType.Decimal
                Case "smallint"
                    Return enumSQLDataType.SmallInt
                Case "image"
                    Return enumSQLDataType.Image
                Case "varbinary"
                    Return enumSQLDataType.Image
                Case "filestream"
                    Return enumSQLDataType.Image
                Case Else
                    Return enumSQLDataType.Unknown
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return enumSQLDataType.Unknown
    End Function

    ''' <summary>
    ''' True as soon as one field is marked IsVirtual. An unset Fields list counts as no virtual
    ''' fields.
    ''' </summary>
    Public ReadOnly Property AnyVirtualFields As Boolean
        Get
            If Fields Is Nothing Then
                AnyVirtualFields = False
            Else
                For Each Fld As cls_MELNEREX_Builder_Field In Fields
                    If Fld.IsVirtual = YesNoType.Yes Then
                        Return True
                    End If
                Next
                Return False
            End If
        End Get
    End Property


#End Region

#Region " Control Methods "

    ''' <summary>
    ''' Appends an increasing number while another field has the same alias, ignoring case, and
    ''' rechecks by recursion. Example: "Amount" against an existing "Amount" becomes "Amount1". If
    ''' "Amount1" is also taken, the next pass appends 2 and gives "Amount12".
    ''' </summary>
    Public Sub CheckFieldAliasIsValid(ByRef typFieldToCheck As cls_MELNEREX_Builder_Field, Optional ByVal iIncrement As Integer = 0)
        'This is used to check whether a Field Alias is used within another field
        Try
            For Each obj As cls_MELNEREX_Builder_Field In Fields
                ' Skipping the field itself lets this run whether or not the field is already in
                ' Fields.
                If Not obj.Equals(typFieldToCheck) Then
                    If obj.FieldAlias.ToLower = typFieldToCheck.FieldAlias.ToLower Then
                        iIncrement = iIncrement + 1
                        typFieldToCheck.FieldAlias = typFieldToCheck.FieldAlias & iIncrement.ToString
                        CheckFieldAliasIsValid(typFieldToCheck, iIncrement)
                    End If
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first of VirtualField1, VirtualField2, and so on that no field uses as its Name,
    ''' compared with case. Aliases are not checked.
    ''' </summary>
    Public Function GetUniqueVirtualFieldName() As String
        Dim sInc As String = ""

        Try
            Dim i As Integer = 1
            sInc = "VirtualField" & i.ToString
            While Fields.Where(Function(x) x.Name = sInc).ToList.Count > 0
                i = i + 1
                sInc = "VirtualField" & i.ToString
            End While

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sInc
    End Function

    ''' <summary>
    ''' Finds the first field whose alias matches, ignoring case, or returns Nothing when none
    ''' matches.
    ''' </summary>
    Public Function GetFieldUsingAlias(ByVal sAlias As String) As cls_MELNEREX_Builder_Field
        Try
            For Each fld As cls_MELNEREX_Builder_Field In Fields
                If fld.FieldAlias.ToUpper = sAlias.ToUpper Then Return fld
            Next
            Return Nothing
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Root nodes are views and return Nothing. For a field node, the node text is matched to field
    ''' Names, ignoring case, and the parent node decides between fields with the same name from
    ''' different views.
    ''' </summary>
    Public Function GetFieldUsingNode(ByVal node As TreeNode) As cls_MELNEREX_Builder_Field
        Dim typFieldToReturn As cls_MELNEREX_Builder_Field = Nothing

        Try
            If node.Parent Is Nothing Then
                'This is a View node
                Return Nothing
            Else

                Dim typNodeExtraInfo As nodeExtraInfo = node.Tag

                For Each typFld As cls_MELNEREX_Builder_Field In Fields

                    If typFld.Name.ToUpper = node.Text.ToUpper Then
                        Dim dbObj As cls_MELNEREX_Builder_View = GetViewUsingNode(node.Parent)
                        ' Every name match copies the data type from the node's Tag into the
                        ' field, even one that is later rejected for belonging to another view.
                        typFld.SqlDataType = typNodeExtraInfo.SQLDataType
                        typFieldToReturn = typFld

                        ' When the parent view cannot be resolved, or the field has no parent
                        ' view, the name match is kept as a candidate but the loop goes on. The
                        ' last such candidate is returned.
                        If Not dbObj Is Nothing AndAlso Not typFld._ParentObject Is Nothing Then

                            If typFld._ParentObject.Name.ToUpper = dbObj.Name.ToUpper Then
                                Return typFieldToReturn
                            Else
                                typFieldToReturn = Nothing
                            End If

                        End If
                    End If
                Next
            End If

            Return typFieldToReturn

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return typFieldToReturn
        End Try
    End Function

    ''' <summary>
    ''' Adds the field that a tree node stands for, or returns False if GetFieldUsingNode already
    ''' resolves it to a field in the list.
    ''' </summary>
    Public Function AddField(ByVal node As TreeNode) As Boolean

        Try
            If Fields.Contains(GetFieldUsingNode(node)) Then Return False
            Dim oDBOField As New cls_MELNEREX_Builder_Field
            Dim nodeExtraInfo As nodeExtraInfo = node.Tag

            oDBOField.Name = node.Text
            oDBOField.FieldAlias = node.Text
            oDBOField._ParentObject = GetViewUsingNode(node.Parent)
            oDBOField.SqlDataType = nodeExtraInfo.SQLDataType
            oDBOField.IncludeInSearch = YesNoType.No
            ' Placing the field at Fields.Count keeps FieldOrder running from 0 to n-1, provided
            ' the list was contiguous already. RemoveField keeps it that way.
            oDBOField.FieldOrder = Fields.Count
            ' The first field added becomes both the default search field and included in search,
            ' so GetDefaultSearchField always has a result once any field exists.
            If Fields.Count = 0 Then
                'This is the first field to set it as the default search
                oDBOField.DefaultSearch = YesNoType.Yes
                oDBOField.IncludeInSearch = YesNoType.Yes
            End If
            ' Renames the alias before the field is added if a clash exists, so the generated
            ' SELECT never repeats an output column name.
            CheckFieldAliasIsValid(oDBOField)
            Fields.Add(oDBOField)
            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try



    End Function

    ''' <summary>
    ''' Adds a column taken from a grid. It is rejected when any existing alias equals the column's
    ''' FieldName, ignoring case, so no alias renaming is needed here.
    ''' </summary>
    Public Function AddField(ByVal colGrid As DevExpress.XtraGrid.Columns.GridColumn, Optional ByVal lstSortFields As List(Of cls_MELNEREX_Builder_Field) = Nothing) As Boolean

        Try
            'Ignore duplicate fields
            If Fields.Where(Function(X) X.FieldAlias.ToUpper = colGrid.FieldName.ToUpper).ToList.Count > 0 Then
                Return False
            End If

            Dim oDBOField As New cls_MELNEREX_Builder_Field

            oDBOField.Name = colGrid.FieldName
            oDBOField.FieldAlias = colGrid.FieldName
            ' A grid column carries no view, so the field is tied to the first view in list order,
            ' or to Nothing when there are no views.
            oDBOField._ParentObject = Views.FirstOrDefault
            oDBOField.SetSqlDataType(colGrid.ColumnType)
            oDBOField.IncludeInSearch = YesNoType.No
            oDBOField.FieldOrder = Fields.Count
            If Fields.Count = 0 Then
                'This is the first field to set it as the default search
                oDBOField.DefaultSearch = YesNoType.Yes
                oDBOField.IncludeInSearch = YesNoType.Yes
            End If

            oDBOField.SortBy = YesNoType.No
            oDBOField.SortOrder = 0
            oDBOField.SortAscending = YesNoType.No
            ' Sort settings come from the entry in lstSortFields whose Name matches, compared with
            ' case. If several match, the last one wins.
            If Not lstSortFields Is Nothing AndAlso lstSortFields.Count > 0 Then

                For Each typSortField As cls_MELNEREX_Builder_Field In lstSortFields
                    If oDBOField.Name = typSortField.Name Then
                        oDBOField.SortBy = YesNoType.Yes
                        oDBOField.SortOrder = typSortField.SortOrder
                        oDBOField.SortAscending = typSortField.SortAscending
                    End If
                Next

            End If

            Fields.Add(oDBOField)
            Return True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes the field a tree node resolves to, then closes the gap in FieldOrder. Example:
    ''' orders 0, 1, 2, 3 with order 1 removed become 0, 1, 2.
    ''' </summary>
    Public Function RemoveField(ByVal node As TreeNode) As Boolean
        Try
            Dim typFieldToRemove As cls_MELNEREX_Builder_Field = GetFieldUsingNode(node)
            If typFieldToRemove Is Nothing Then Return False

            Dim iOriginalOrder As Integer = typFieldToRemove.FieldOrder
            Fields.Remove(typFieldToRemove)

            'Reduce the order for all fields above this one
            For Each fld As cls_MELNEREX_Builder_Field In Fields
                If fld.FieldOrder > iOriginalOrder Then
                    fld.FieldOrder -= 1
                End If
            Next

            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the first field flagged DefaultSearch, or Nothing. GenerateSQLSelect and AddField
    ''' both try to make sure one is flagged.
    ''' </summary>
    Public Function GetDefaultSearchField() As cls_MELNEREX_Builder_Field
        Try
            For Each typFld As cls_MELNEREX_Builder_Field In Fields
                If typFld.DefaultSearch = YesNoType.Yes Then
                    Return typFld
                End If
            Next
            Return Nothing

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' After this, GenerateSQLSortBy returns an empty string and UpdateGridSortFields clears the
    ''' grid's sort.
    ''' </summary>
    Public Sub ClearSorting()
        'Reset all sorting settings to default
        Try
            For Each typFld As cls_MELNEREX_Builder_Field In Fields
                typFld.SortOrder = 0
                typFld.SortAscending = YesNoType.No
                typFld.SortBy = YesNoType.No
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Only root nodes can be views. The node text is compared with ViewAlias exactly, with case,
    ''' so root node captions must be the alias.
    ''' </summary>
    Public Function GetViewUsingNode(ByVal node As TreeNode) As cls_MELNEREX_Builder_View
        Try
            If node.Parent IsNot Nothing Then Return Nothing

            For Each dbObj As cls_MELNEREX_Builder_View In Views
                If dbObj.ViewAlias = node.Text Then
                    Return dbObj
                End If
            Next

            Return Nothing
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each clash appends "1" to the alias, so "Clients" becomes "Clients1". The recursive check
    ''' then runs on the other, clashing view.
    ''' </summary>
    Public Sub CheckViewAliasIsValid(ByRef typViewToCheck As cls_MELNEREX_Builder_View)
        'This is used to check whether a View Alias is used within another view
        Try
            For Each obj As cls_MELNEREX_Builder_View In Views
                If Not obj.Equals(typViewToCheck) Then
                    If obj.ViewAlias.ToLower = typViewToCheck.ViewAlias.ToLower Then
                        typViewToCheck.ViewAlias = typViewToCheck.ViewAlias & "1"
                        CheckViewAliasIsValid(obj)
                    End If
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' An iViewOrder of 0 means append at the end, so passing 0 cannot force position 0 unless the
    ''' list is empty. The alias starts equal to the name, so FROM writes no AS clause until a clash
    ''' renames it.
    ''' </summary>
    Public Function AddView(ByVal sName As String, Optional ByVal iViewOrder As Integer = 0) As cls_MELNEREX_Builder_View
        Try
            Dim oDBOView As New cls_MELNEREX_Builder_View
            oDBOView.Name = sName
            oDBOView.ViewAlias = oDBOView.Name
            oDBOView.ViewOrder = IIf(iViewOrder = 0, Views.Count, iViewOrder)
            Views.Add(oDBOView)
            ' Adding the view first is harmless, because the alias check skips the view being
            ' checked.
            CheckViewAliasIsValid(oDBOView)
            Return oDBOView
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes a view and everything tied to it: its fields, joins that point at it, and the gap it
    ''' leaves in ViewOrder. Returns False, with nothing changed, when the view is not in the list.
    ''' </summary>
    Public Function RemoveView(ByRef typViewToRemove As cls_MELNEREX_Builder_View) As Boolean
        Try
            Dim iOriginalOrder As Integer = typViewToRemove.ViewOrder
            If Views.Remove(typViewToRemove) = False Then Return False

            'Remove any fields that use this view
            For i As Integer = Fields.Count - 1 To 0 Step -1
                If Fields(i)._ParentObject IsNot Nothing AndAlso Fields(i)._ParentObject.Equals(typViewToRemove) Then
                    Fields.Remove(Fields(i))
                End If
            Next

            'Remove any joins
            For Each dbObj As cls_MELNEREX_Builder_View In Views
                If dbObj.JoinType <> eJoinType.ViewBase Then
                    If dbObj.JoinToDBObject IsNot Nothing AndAlso dbObj.JoinToDBObject.Equals(typViewToRemove) Then
                        dbObj.JoinToDBObject = Nothing
                    End If
                End If
                ' Example: orders 0 (base), 1, 2 with the base removed become 0 and 1. The view
                ' now at 0 is turned into the new ViewBase with no join.
                If dbObj.ViewOrder > iOriginalOrder Then
                    dbObj.ViewOrder -= 1
                    If dbObj.ViewOrder = 0 Then
                        dbObj.JoinToDBObject = Nothing
                        dbObj.JoinType = eJoinType.ViewBase
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' MemberwiseClone copies every field shallowly, connection included. The two lists are then
    ''' rebuilt from each item's own Clone, so edits to the copy's views and fields do not reach the
    ''' original's lists.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim objReturn As cls_MELNEREX_Builder = CType(MyBase.MemberwiseClone, cls_MELNEREX_Builder)
        Try
            objReturn.Views = Views.Select(Function(item) item.Clone()).Cast(Of cls_MELNEREX_Builder_View).ToList
            objReturn.Fields = Fields.Select(Function(item) item.Clone()).Cast(Of cls_MELNEREX_Builder_Field).ToList
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return objReturn
    End Function

    ''' <summary>
    ''' Mirrors GenerateSQLSortBy on the preview grid, in the same SortOrder sequence and direction,
    ''' and looks up columns by FieldAlias.
    ''' </summary>
    Public Sub UpdateGridSortFields(ByVal gdvPreview As LANTAVIAGrid.XtraDBGridView)
        'Update the sort information for the preview grid view
        'Clear the sorting on the underlying LANTAVIA Grid
        Try
            Dim lstSortColumns As New List(Of DevExpress.XtraGrid.Columns.GridColumnSortInfo)
            Dim lstFlds As New List(Of cls_MELNEREX_Builder_Field)

            lstFlds = Fields.Where(Function(x) x.SortBy = YesNoType.Yes).OrderBy(Function(x) x.SortOrder).ToList

            ' BeginSort holds grid updates until EndSort in the Finally block. That block runs on
            ' the early Exit Sub too, so an empty sort still leaves the grid cleared and usable.
            gdvPreview.BeginSort()
            gdvPreview.SortInfo.Clear()

            If lstFlds Is Nothing OrElse lstFlds.Count = 0 Then Exit Sub

            For Each oFld As cls_MELNEREX_Builder_Field In lstFlds
                Dim gdColumn As DevExpress.XtraGrid.Columns.GridColumn = gdvPreview.Columns.Item(oFld.FieldAlias)

                Dim typSortInfo As GridColumnSortInfo = Nothing

                If oFld.SortAscending = YesNoType.Yes Then
                    typSortInfo = New GridColumnSortInfo(gdColumn, DevExpress.Data.ColumnSortOrder.Ascending)
                Else
                    typSortInfo = New GridColumnSortInfo(gdColumn, DevExpress.Data.ColumnSortOrder.Descending)
                End If

                lstSortColumns.Add(typSortInfo)

            Next

            ' Replaces the whole sort list in one call, so the grid applies the new order once
            ' instead of after each column.
            gdvPreview.SortInfo.ClearAndAddRange(lstSortColumns.ToArray)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            gdvPreview.EndSort()
        End Try

    End Sub

#End Region


End Class
