''' <summary>
''' Working state for one mapping run, held as public fields with no logic. Values stay until a
''' caller overwrites them.
''' </summary>
Public Class clsMapInfo

    Public Sep As String = "."
    Public SourceRowCount As Int32
    Public TableCount As Int32
    Public LineInTableCount As Int32
    Public LineInTableAdded As Int32

    Public SegmentDelimitors() As String = {"+", ":", "'"}
    ''' <summary>
    ''' Names carry the leading '@', matching the name Populate captures before '('. The Command
    ''' property drops the '@'.
    ''' </summary>
    Public KeyWords() As String = {"@AddData", "@ConcatData", "@Count", "@CountLines", "@Date", "@Get", "@GetData",
                                   "@GetDate", "@FormatDate", "@LINCount", "@Substring", "@Time", "@Today", "@Value"}

    ''' <summary>
    ''' Only lstSimpleCounter is created with the object. DestinationRow, ParentRow, SourceRow and
    ''' dsDestination start as Nothing.
    ''' </summary>
    Public lstSimpleCounter As New List(Of clsSimpleCounter)
    Public bInitialise As Boolean
    Public typDataMapDef As clsDataMapDefinition
 
    Public dsDestination As System.Data.DataSet
    Public i As Int32
    Public FieldName As String
    Public ShortFieldName As String
    Public ShortParentFieldName As String
    Public SourceFieldName As String
    Public SourceFieldValue As String
    Public DestFieldName As String
    Public DestShortFieldName As String
    Public DestTableName As String
    Public DestFieldValue As String
    Public SourceTableName As String
    Public FieldValue As String = ""
    Public DataMapParent As clsDataMapField
    Public RowKeyField As clsDataMapField
    Public ParentRelations As DataRelationCollection
    Public DestinationRelations As DataRelationCollection
    Public SourceParentRelations As DataRelationCollection
    Public ParentFieldName As String = ""
    Public ParentShortFieldName As String = ""
    Public ParentFieldValue As String = ""
    Public ParentTableName As String = ""
    Public ParentID As Long = 0
    Public ParentIDName As String
    Public MapInstruction As String
    Public InstructionResult As String
    Public SaveField As String
    Public RowSearchKeyFieldName As String = ""
    Public RowSearchKeyShortFieldName As String = ""
    Public RowSearchKeyFieldValue As String = ""

    Public Result As Boolean
    Public DestinationRow As List(Of System.Data.DataRow)
    Public SourceRow As System.Data.DataRow

    Public [Select] As String = "" ' parent field name is blank for root 
    Public ParentSelect As String = ""
    Public IDName As String = ""
    Public ID As String = ""

    Public DataMapField As clsDataMapField
    Public ParentRow() As System.Data.DataRow
    Public SourceParentRow As System.Data.DataRow
    Friend AlternateFieldName As String
    Friend AlternateShortFieldName As String
    Friend AlternateFieldValue As String
    Friend TableName As String

End Class
