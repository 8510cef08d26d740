''' <summary>
''' The central handler as the other libraries see it: error and message reporting, the
''' multilingual messages and field statements, the current user and language, and the objects of
''' the other libraries that a program hands to it. Those objects are typed Object and used
''' late-bound, so this library references none of their libraries. A class, not an interface,
''' because callers import it (Imports CentralHandlerLibrary.IHandler).
''' </summary>
Public MustInherit Class IHandler

    Public MustOverride Property Language As clsLanguage
    Public MustOverride Property DatabaseObject As Object
    Public MustOverride Property MultiLingualObject As Object
    Public MustOverride Property SecurityObject As Object
    Public MustOverride Property ApplicationObject As Object
    Public MustOverride Property ServerInterface As Object
    Public MustOverride Property UserID As Long
    Public MustOverride Property UserName As String
    Public MustOverride Property SuppressMessages As Boolean
    Public MustOverride ReadOnly Property _sApplicationVersion As String

    Public MustOverride Sub Err_Handler(ByVal sProcedure As String, ByVal exception As Object, Optional ByVal eMsgBoxStyle As MsgBoxStyle = MsgBoxStyle.Critical)
    Public MustOverride Sub LogError(ByVal sProcedure As String, ByVal sMessage As String)
    Public MustOverride Function Msg_Handler(ByVal sMessage As String, ByVal eMsgBoxStyle As MsgBoxStyle) As MsgBoxResult
    Public MustOverride Function Msg_Handler(ByVal sMessage As String, ByVal eMsgBoxStyle As MsgBoxStyle, ByVal eUnattendedResult As DialogResult) As MsgBoxResult
    Public MustOverride Function MLMsg_Handler(ByVal sMessageID As String) As MsgBoxResult
    Public MustOverride Function MLMsg_Handler(ByVal sMessageID As String, ByVal eMsgBoxStyle As MsgBoxStyle, ByVal ParamArray oValues() As Object) As MsgBoxResult
    Public MustOverride Function GetMLMessage(ByVal sMessageID As String, ByVal ParamArray oValues() As Object) As String
    Public MustOverride Function GenerateMLFieldStatement(ByVal sFieldName As String, ByVal sDefaultTable As String, ByVal sMLTable As String, ByVal sFieldAlias As String) As String
    Public MustOverride Function GetMessageHistory() As String
    Public MustOverride Sub ShowMsgOnStatusBar(ByVal sMessage As String)

End Class
