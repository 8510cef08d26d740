''' <summary>
''' Marks a form that edits one stored document (record) of the data layer.
''' </summary>
Public Interface IDocumentID
End Interface
