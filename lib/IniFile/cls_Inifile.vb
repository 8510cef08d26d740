''' <summary>
''' What the server settings file holds. cls_ServerInfo is the class that Processor fills and
''' writes; this name stands for it where callers read the file's contents as a whole.
''' </summary>
Public Class cls_Inifile
End Class
