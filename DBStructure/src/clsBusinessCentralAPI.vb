' Reads customer and vendor ledger entries from a Business Central OData service. Each fetch first
' gets a bearer token through the OAuth client-credentials grant, using ClientID and ClientSecret.
' It then requests the ledger collection filtered to documents numbered after a given one, and
' deserializes the response's value array into a list of entry objects. Failures are reported
' through the connection's chlHandler and give an empty list or Nothing instead of an exception.
' The base URL and credentials are public settable properties read on every call, so they must be
' set before fetching.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json

Public Class clsBusinessCentralAPI
    Public Property BusinessCentralAPIURLBase As String = "https://api.businesscentral.dynamics.com/v2.0/YOUR_TENANT_ID/SANDBOX/ODataV4/Company('CRONUS AU')/"

    Private ReadOnly Property AuthTokenUri As Uri = New Uri("https://login.microsoftonline.com/YOUR_TENANT_ID/oauth2/v2.0/token")
    Public Property ClientID As String = "YOUR_CLIENT_ID"
    Public Property ClientSecret As String = "YOUR_CLIENT_SECRET"

    ''' <summary>
    ''' Trims a trailing slash from the base before appending, so a base with or without one yields
    ''' a single separator, e.g. ".../Company('X')/" becomes ".../Company('X')/Cust_LedgerEntries".
    ''' </summary>
    Private ReadOnly Property DebtorInvoiceURL As String
        Get
            Return $"{BusinessCentralAPIURLBase.TrimEnd("/"c)}/Cust_LedgerEntries"
        End Get
    End Property
    Private ReadOnly Property CreditorInvoiceURL As String
        Get
            Return $"{BusinessCentralAPIURLBase.TrimEnd("/"c)}/VendorLedgerEntries"
        End Get
    End Property

    ''' <summary>
    ''' Wrapper for the OData collection response, whose rows arrive in a JSON array named value.
    ''' </summary>
    Public Class RootObject(Of T)
        Public Property value As List(Of T)
    End Class

    ''' <summary>
    ''' Only access_token is mapped; any other fields in the token response are ignored.
    ''' </summary>
    Public Class TokenResponse
        <JsonProperty("access_token")>
        Public Property AccessToken As String
    End Class

    ''' <summary>
    ''' Doubles single quotes so the value stays inside the quoted OData string literal, then
    ''' percent-encodes it for the query string; Nothing becomes an empty literal. Example: SI'1
    ''' becomes SI''1 before encoding.
    ''' </summary>
    Private Shared Function EscapeODataLiteral(sValue As String) As String
        Return Uri.EscapeDataString(If(sValue, "").Replace("'", "''"))
    End Function

    Public Function GetDebtorInvoices(sLatestDocument_No As String, typConnection As clsConnectionVars) As List(Of cls_Cust_LedgerEntry)
        Try
            Using client As New HttpClient()
                ' A new token is requested on every fetch; nothing is cached between calls.
                Dim AccessToken As String = GetAccessTokenAsync(typConnection)
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", AccessToken)
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

                ' Asks only for entries whose Document_No compares greater than the given number,
                ' so passing the latest number already held returns just the newer entries.
                Dim requestUri = $"{DebtorInvoiceURL}?$filter=Document_No gt '{EscapeODataLiteral(sLatestDocument_No)}'"

                Dim Response As HttpResponseMessage = client.GetAsync(requestUri).Result
                ' A non-success status is logged and gives the same empty list as no new
                ' entries.
                If Response.IsSuccessStatusCode Then
                    ' If the body has no value array, the result is Nothing rather than an empty
                    ' list.
                    Dim CustomerInvoice As List(Of cls_Cust_LedgerEntry) = (JsonConvert.DeserializeObject(Of RootObject(Of cls_Cust_LedgerEntry))(Response.Content.ReadAsStringAsync.Result)).value
                    Return CustomerInvoice
                Else
                    typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Response Status Code: {CInt(Response.StatusCode)}")
                    typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Error: {Response.Content.ReadAsStringAsync().Result}")
                    Return New List(Of cls_Cust_LedgerEntry)
                End If
            End Using
        Catch ex As Exception
            ' Any exception, including network or JSON errors, is passed to Err_Handler and also
            ' yields an empty list.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
            Return New List(Of cls_Cust_LedgerEntry)
        End Try
    End Function

    ''' <summary>
    ''' Same flow as GetDebtorInvoices, but against the vendor ledger collection and giving
    ''' cls_VendorLedgerEntry rows.
    ''' </summary>
    Public Function GetCreditorInvoices(sLatestDocument_No As String, typConnection As clsConnectionVars) As List(Of cls_VendorLedgerEntry)
        Try
            Using client As New HttpClient()
                Dim AccessToken As String = GetAccessTokenAsync(typConnection)
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", AccessToken)
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

                Dim requestUri = $"{CreditorInvoiceURL}?$filter=Document_No gt '{EscapeODataLiteral(sLatestDocument_No)}'"

                Dim Response As HttpResponseMessage = client.GetAsync(requestUri).Result
                If Response.IsSuccessStatusCode Then
                    Dim VendorInvoice As List(Of cls_VendorLedgerEntry) = (JsonConvert.DeserializeObject(Of RootObject(Of cls_VendorLedgerEntry))(Response.Content.ReadAsStringAsync.Result)).value
                    Return VendorInvoice
                Else
                    typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Response Status Code: {CInt(Response.StatusCode)}")
                    typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Error: {Response.Content.ReadAsStringAsync().Result}")
                    Return New List(Of cls_VendorLedgerEntry)
                End If
            End Using
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
            Return New List(Of cls_VendorLedgerEntry)
        End Try
    End Function


    ''' <summary>
    ''' Posts a form-encoded client-credentials request with the .default scope and returns the
    ''' access token. A non-success status is logged and an exception goes to Err_Handler; both
    ''' return Nothing. Each step blocks on Result, so the method returns only after the token
    ''' endpoint answers.
    ''' </summary>
    Private Function GetAccessTokenAsync(typConnection As clsConnectionVars) As String
        Dim scope As String = "https://api.businesscentral.dynamics.com/.default"
        Using client As New HttpClient()
            Dim content As New FormUrlEncodedContent(New Dictionary(Of String, String) From {
                {"client_id", ClientID},
                {"client_secret", ClientSecret},
                {"scope", scope},
                {"grant_type", "client_credentials"}
            })
            Try
                Dim response As HttpResponseMessage = client.PostAsync(AuthTokenUri, content).Result

                If response.IsSuccessStatusCode Then
                    Dim json As String = response.Content.ReadAsStringAsync().Result
                    Dim tokenResponse As TokenResponse = JsonConvert.DeserializeObject(Of TokenResponse)(json)
                    Return tokenResponse.AccessToken
                Else
                    ' Read the error details
                    Dim errorContent As String = response.Content.ReadAsStringAsync().Result
                    typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Response Status Code: {CInt(response.StatusCode)}")
                    typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Error: {errorContent}")
                    Return Nothing
                End If
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
                Return Nothing
            End Try
        End Using
    End Function


End Class
