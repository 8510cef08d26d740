' Describes one output column of a query builder view and turns it into SQL text and grid
' formatting. Each field belongs to a view through _ParentObject, whose ViewAlias qualifies the
' column in GetSQLColumnContent, so that reference must be set before a non-virtual column is
' rendered. SetSqlDataType stores a SQL type taken from a .NET column type. That stored type feeds
' both the CAST around virtual columns and OverrallDataType, which ApplyDisplayFormat uses to
' choose a DevExpress grid format.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports DevExpress.XtraGrid.Columns

<cls_Sync.Table("MELNEREX_Builder_Field", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_MELNEREX_Builder_Field
    Inherits cls_Sync
    Implements ICloneable

    ''' <summary>
    ''' The local key is kept out of sync, while the builder and view references below are synced
    ''' through GUID lookups on their own tables.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public ID As Long

    <cls_Sync.Field(Sync:=True, DependantClass:="cls_MELNEREX_Builder", GUIDLookup:=True, GUIDLookupTable:="MELNEREX_Builder")> Public MELNEREXBuilderID As Long
    <cls_Sync.Field(Sync:=True, DependantClass:="cls_MELNEREX_Builder_View", GUIDLookup:=True, GUIDLookupTable:="MELNEREX_Builder_View")> Public MELNEREXBuilderViewID As Long

    <cls_Sync.Field(Sync:=True)> Public Name As String = ""
    <cls_Sync.Field(Sync:=True)> Public FieldAlias As String = ""
    <cls_Sync.Field(Sync:=True)> Public IncludeInSearch As YesNoType = 0
    <cls_Sync.Field(Sync:=True)> Public AdvancedSearchType As enumAdvancedSearchType = 0
    <cls_Sync.Field(Sync:=True)> Public TotalPerPage As YesNoType = 0
    <cls_Sync.Field(Sync:=True)> Public DefaultSearch As YesNoType = 0
    <cls_Sync.Field(Sync:=True)> Public FieldOrder As Integer
    <cls_Sync.Field(Sync:=True)> Public SortBy As YesNoType = 0
    ''' <summary>
    ''' Defaults to Yes, so a field chosen for sorting ascends unless this is changed.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)> Public SortAscending As YesNoType = 1
    <cls_Sync.Field(Sync:=True)> Public SupressInReport As YesNoType = 0
    <cls_Sync.Field(Sync:=True)> Public TotalFunction As Integer = 0
    <cls_Sync.Field(Sync:=True)> Public SortOrder As Integer
    <cls_Sync.Field(Sync:=True)> Public Width As Integer
    <cls_Sync.Field(Sync:=True)> Public SqlDataType As enumSQLDataType = 0
    <cls_Sync.Field(Sync:=True)> Public IsVirtual As YesNoType = 0
    <cls_Sync.Field(Sync:=True)> Public VirtualString As String = ""
    <cls_Sync.Field(Sync:=True)> Public DisplayFormat As String = ""

    'data cols
    <cls_Sync.Field(Sync:=False)> Public _ParentObject As cls_MELNEREX_Builder_View


    ''' <summary>
    ''' Matches on Type.Name alone, so any type not listed, such as Boolean, Int16 or Double, is
    ''' stored as NVARCHAR.
    ''' </summary>
    Public Sub SetSqlDataType(ByVal columnType As Type)
        Select Case columnType.Name
            Case "Int64"
                SqlDataType = enumSQLDataType.BIGINT
            Case "Int32"
                SqlDataType = enumSQLDataType.INT
            Case "DateTime"
                SqlDataType = enumSQLDataType.DATE_TIME
            Case "Decimal"
                SqlDataType = enumSQLDataType.DECIMAL
            Case Else
                SqlDataType = enumSQLDataType.NVARCHAR
        End Select
    End Sub

    ''' <summary>
    ''' MemberwiseClone copies every field, then the parent view is replaced by its own clone so the
    ''' copy and the original do not share a view object.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim newObj As cls_MELNEREX_Builder_Field

        newObj = DirectCast(Me.MemberwiseClone(), cls_MELNEREX_Builder_Field)
        If Me._ParentObject IsNot Nothing Then newObj._ParentObject = DirectCast(Me._ParentObject.Clone, cls_MELNEREX_Builder_View)
        Return newObj
    End Function

    ''' <summary>
    ''' Every identifier is bracketed with "]" doubled to "]]", so an alias such as a]b is emitted
    ''' as [a]]b].
    ''' </summary>
    Public ReadOnly Property GetSQLColumnContent As String
        Get
            If Me.IsVirtual = YesNoType.Yes Then
                If Me.VirtualString.Trim = "" Then
                    ' A virtual field with a blank expression still yields a named column, as an
                    ' empty string literal, so the select list keeps its shape.
                    Return "'' AS [" & Replace(Me.FieldAlias, "]", "]]") & "] "
                Else
                    ' The virtual expression is cast to the stored SqlDataType, which makes
                    ' SetSqlDataType or a saved value decide the column's result type.
                    Return "CAST(" & Me.VirtualString & " AS " & clsMELNEREX_Builder_Field.GetSQLTypeString(Me.SqlDataType) & ")" & " AS [" & Replace(Me.FieldAlias, "]", "]]") & "] "
                End If
            Else
                ' The comparison ignores case, so with ViewAlias v, Name Qty and FieldAlias qty
                ' the result is [v].[Qty] with no AS clause.
                If Me.Name.ToUpper = Me.FieldAlias.ToUpper Then
                    Return "[" & Replace(Me._ParentObject.ViewAlias, "]", "]]") & "].[" & Replace(Me.Name, "]", "]]") & "]"
                Else
                    Return "[" & Replace(Me._ParentObject.ViewAlias, "]", "]]") & "].[" & Replace(Me.Name, "]", "]]") & "] AS [" & Replace(Me.FieldAlias, "]", "]]") & "] "
                End If

            End If
        End Get
    End Property

    Public ReadOnly Property OverrallDataType(typConnection As IConnectionVars) As enumOverallDataType
        Get
            Return clsMELNEREX_Builder_Field.GetOverallTypeFromSQLType(Me.SqlDataType, typConnection)
        End Get
    End Property

    ''' <summary>
    ''' The format type follows the overall data type. Currency also right-aligns the column header.
    ''' The stored DisplayFormat string is applied afterwards in every case.
    ''' </summary>
    Public Sub ApplyDisplayFormat(ByVal colApplyTo As DevExpress.XtraGrid.Columns.GridColumn, typConnection As IConnectionVars)
        Try
            Select Case OverrallDataType(typConnection)
                Case enumOverallDataType.Number
                    colApplyTo.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
                Case enumOverallDataType.CURRENCY
                    colApplyTo.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
                    colApplyTo.AppearanceHeader.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
                Case enumOverallDataType.DateTime
                    colApplyTo.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
                Case Else
                    colApplyTo.DisplayFormat.FormatType = DevExpress.Utils.FormatType.None

            End Select
            colApplyTo.DisplayFormat.FormatString = Me.DisplayFormat

        Catch ex As Exception
            ' Errors go to the connection's handler and are not rethrown, so the column may be
            ' left partly formatted.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
