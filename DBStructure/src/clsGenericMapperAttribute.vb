''' <summary>
''' No AttributeUsage is declared, so the defaults apply: any target, one per member, inherited.
''' </summary>
Public Class clsGenericMapperAttribute
    Inherits Attribute

    'Purpose:
    'Sets Property to Field for Table or other info not included in the clsEntities

    Private _sTargetFieldName As String
    Private _sLookupFieldName As String
    Private _sLookupTableName As String
    Private _sLookupReturnFieldName As String
    Private _targetFieldType As Type
    Private _targetClass As Type
    Private _sParamName As String
    ''' <summary>
    ''' Defaults to False, so a member is only ignored when bIgnore is set explicitly.
    ''' </summary>
    Private _bIgnore As Boolean

    'Tells the generic save/update functions which fields in a subclass to look at for either primary key or the specific desired field for the tbl record that matches the ID.
    Property sTargetFieldName() As String
        Get
            Return _sTargetFieldName
        End Get
        Set(ByVal value As String)
            _sTargetFieldName = value
        End Set
    End Property

    'Return the foreign key in the linked (child or parent) entities to be set equal to the primary key of the parent entity.
    Property sLookupFieldName() As String
        Get
            Return _sLookupFieldName
        End Get
        Set(ByVal value As String)
            _sLookupFieldName = value
        End Set
    End Property

    'Passes the name of the table, so that once you set the specific foreign key, parent key or other desired field, you can use the table name
    'to pass in the records to update, do batch inserts etc. A property.
    Property sLookupTableName() As String
        Get
            Return _sLookupTableName
        End Get
        Set(ByVal value As String)
            _sLookupTableName = value
        End Set
    End Property

    'Field Name that we should return when we are runing a select for the ID of a table.  Will 100% of the time be ID in our app, but noting here so we can adjust this as yet another level of control (mapping vs. tightly coupling)
    Property sLookupReturnFieldName() As String
        Get
            Return _sLookupReturnFieldName
        End Get
        Set(ByVal value As String)
            _sLookupReturnFieldName = value
        End Set
    End Property
    'This is the type of the field listed just below.
    'Allows for autotypeconversion in the generic save routine
    Property targetFieldType() As Type
        Get
            Return _targetFieldType
        End Get
        Set(ByVal value As Type)
            _targetFieldType = value
        End Set
    End Property

    'Specifies the class that will be replacing the primary class with the fields specified below, so that you
    'can specify the right fields and the right values.
    Public Property targetClass() As Type
        Get
            Return _targetClass
        End Get
        Set(ByVal value As Type)
            _targetClass = value
        End Set
    End Property

    'Sets parameter name.
     Property sParamName() As String
        Get
            Return _sParamName
        End Get
        Set(ByVal value As String)
            _sParamName = value
        End Set
    End Property

    ''' <summary>
    '''  When True this property is ignored in the save routine. Cannot be False
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property bIgnore() As Boolean
        Get
            Return _bIgnore
        End Get
        Set(ByVal value As Boolean)
            _bIgnore = value
        End Set
    End Property

    'True/False value that assigns the value of an associated entity field in the primary table based on the current value of the primary table.
    Public ReadOnly Property bGetTableID() As Boolean
        Get
            ' True only when both the lookup table and the lookup field are non-empty; the
            ' three-argument constructor sets both.
            Return (sLookupTableName IsNot Nothing AndAlso sLookupTableName.Length > 0 AndAlso _
                    sLookupFieldName IsNot Nothing AndAlso sLookupFieldName.Length > 0)
        End Get
    End Property

    'True/False value that pulls a specific field from a specific class (unlike brute force, which rips the entire class and assigns values to associated tables.)
    Public ReadOnly Property bUseSpecificClass() As Boolean
        Get
            ' Needs targetClass plus a non-empty target field; the single-string constructor sets
            ' only the field, so targetClass must also be given as a named argument.
            Return (Not (IsNothing(targetClass)) AndAlso sTargetFieldName IsNot Nothing AndAlso sTargetFieldName.Length > 0)
        End Get
    End Property

    'Does conversion on the fly like like - if a string needs to be converted to an int, 
    'go here. It also needs to be defined by an entity field.
    Public ReadOnly Property bConvertType() As Boolean
        Get
            ' The Type constructor makes this True.
            Return (Not (IsNothing(targetFieldType)))
        End Get
    End Property

    'Not very useful, but help you to force the fact that you are pulling in a specific parameter.
    Public ReadOnly Property bIsParam() As Boolean
        Get
            ' Unlike the other checks, an empty string still counts as a parameter; only Nothing
            ' is excluded.
            Return (Not (IsNothing(sParamName)))

        End Get
    End Property

    ''' <summary>
    ''' Was used by clsToolCallLogInsert - had different field names for title, text, importance level etc.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Every constructor sets "ID", so it is only something else when a named argument
        ' overrides it.
        sLookupReturnFieldName = "ID"
    End Sub

    'Generic Mapper attribute. Can be used to specify specific lookup table and fields.
    'Also can be used to assign tables their own ID when inserting records.

    'Generic save route, that could be made rule based. 
    'Make an entry here that would maybe indicate that if it is a table, to the an insert basis on the ID of the table, 
    'or if it references these tables for the ID of the table, you would use that table ID. It could be rule based.

    Public Sub New(ByVal sTableFieldName As String,
                   ByVal sTargetFieldName As String,
                   ByVal sTableName As String)
        sLookupReturnFieldName = "ID"
        ' The first argument is the lookup field, the second the target field and the third the
        ' lookup table, which differs from the order of the properties.
        _sLookupFieldName = sTableFieldName
        _sTargetFieldName = sTargetFieldName
        _sLookupTableName = sTableName
    End Sub

    ''' <summary>
    ''' This attribute is used to match the name of a generic class without assignment to a parameter.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal sTargetFieldName As String)
        sLookupReturnFieldName = "ID"
        _sTargetFieldName = sTargetFieldName

    End Sub

    Public Sub New(ByVal typTargetFieldType As Type)
        sLookupReturnFieldName = "ID"
        _targetFieldType = typTargetFieldType
    End Sub

End Class
