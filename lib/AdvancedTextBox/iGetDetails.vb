''' <summary>
''' A business class that a lookup text box can ask for one record. The box passes the ID, code
''' or description it holds and the field that eSearch names; on success the class fills the
''' other two and returns True. False means no record or more than one.
''' </summary>
Public Interface iGetDetails
    Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean
End Interface
