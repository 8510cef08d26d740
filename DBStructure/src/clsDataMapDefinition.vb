''' <summary>
''' One data map as cls_DataMap.GetDataMapDefinition loads it from Param (LANTAVIADataMap_Select
''' with its source and destination schema rows), held as public fields with no logic. The text
''' fields start empty, so an unknown map code still gives empty lists.
''' </summary>
Public Class clsDataMapDefinition

    Public DataMapCode As String = ""
    Public DataMapInstructionText As String = ""
    Public DataMapInstructionList As New List(Of clsDataMapField)
    Public DataMapParentFieldList As New List(Of clsDataMapField)
    Public bFirstRowHasColumnHeadings As Boolean

    Public SourceFileType As String = ""
    Public SourceFileSchemaCode As String = ""
    Public SourceFileSchema As String = ""
    Public SourceFileSchemaKeyFieldNames As String = ""
    Public SourceFilePreProcessing As String = ""
    Public SourceFileFieldNames As String = ""
    Public SourceFileFieldSeparator As String = ""
    Public SourceFileHasColumnHeadings As Boolean
    Public SourceFileSQL As String = ""
    Public SourceFileSQLUpdate As String = ""
    Public SourceFileFieldList As New List(Of clsDataMapField)

    Public DestFileType As String = ""
    Public DestFileSchemaCode As String = ""
    Public DestFileSchema As String = ""
    Public DestFileSchemaKeyFieldNames As String = ""
    Public DestFileFieldNames As String = ""
    Public DestFileSeparator As String = ""
    Public DestFileFieldList As New List(Of clsDataMapField)

End Class
