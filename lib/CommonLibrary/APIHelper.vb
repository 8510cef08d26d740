Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Calls the server's web API: files and document storage. Requests are sent as JSON (POST) or
''' with their values in the query string (GET); each call waits for the answer and returns it.
''' </summary>
Public Class APIHelper
    Private Shared ReadOnly _hclClient As New HttpClient()

    Private Function PostJson(ByVal sUrl As String, ByVal objBody As Object) As HttpResponseMessage
        Using hcnContent As New StringContent(JsonConvert.SerializeObject(objBody), Encoding.UTF8, "application/json")
            Return _hclClient.PostAsync(sUrl, hcnContent).Result
        End Using
    End Function

    Private Function GetWithQuery(ByVal sUrl As String, ParamArray sNamesAndValues() As String) As HttpResponseMessage
        Dim sbQuery As New StringBuilder
        For iIndex As Integer = 0 To sNamesAndValues.Length - 2 Step 2
            sbQuery.Append(If(sbQuery.Length = 0, "?", "&"))
            sbQuery.Append(Uri.EscapeDataString(sNamesAndValues(iIndex))).Append("=").Append(Uri.EscapeDataString(If(sNamesAndValues(iIndex + 1), "")))
        Next
        Return _hclClient.GetAsync(sUrl & sbQuery.ToString).Result
    End Function

    ''' <summary>Uploads a file: objRequest (its name, path and content) is posted as JSON.</summary>
    Public Function SaveFile(ByVal sUrl As String, ByVal objRequest As Object) As HttpResponseMessage
        Return PostJson(sUrl, objRequest)
    End Function

    ''' <summary>Fetches the file sFilePath from the server; the answer holds it as JSON.</summary>
    Public Function GetFile(ByVal sUrl As String, ByVal sFilePath As String) As HttpResponseMessage
        Return GetWithQuery(sUrl, "filePath", sFilePath)
    End Function

    Public Function DeleteFile(ByVal sUrl As String, ByVal sFilePath As String) As HttpResponseMessage
        Return _hclClient.DeleteAsync(sUrl & "?filePath=" & Uri.EscapeDataString(If(sFilePath, ""))).Result
    End Function

    Public Function SaveDocumentStorage(ByVal sUrl As String, ByVal objDocument As Object) As HttpResponseMessage
        Return PostJson(sUrl, objDocument)
    End Function

    Public Function GetDocumentStorage(ByVal sUrl As String, ByVal sID As String, ByVal sDatabaseCode As String) As HttpResponseMessage
        Return GetWithQuery(sUrl, "id", sID, "databaseCode", sDatabaseCode)
    End Function

    Public Function RemoveDocumentStorage(ByVal sUrl As String, ByVal sID As String, ByVal sDatabaseCode As String) As HttpResponseMessage
        Return GetWithQuery(sUrl, "id", sID, "databaseCode", sDatabaseCode)
    End Function
End Class
