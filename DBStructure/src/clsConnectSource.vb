' Fetches trolley asset data from the ConnectSource web API and records every failure as a
' clsResult in Errors instead of raising it, so callers should check Errors after each call. The
' constructor resolves two URLs from parameter tables: one for authentication and one asset-data
' template. AuthenticateConnection performs a GET on the authentication URL to obtain an access
' token. GetTrolleyDataFromConnectSource sends that token as a bearer header and requests one
' asset record per trolley serial number. The synchronous RefreshTrolleyData overloads block on
' the async authentication call.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Threading.Tasks

Imports LANTAVIA.Enums

Public Class clsConnectSource
	Public Property AuthenticationURL As String = ""
	Public Property AssetDataURL As String = ""
	Public Property CallingTask As String = ""
	Public Property Connection As IConnectionVars
	''' <summary>
	''' Shared by all methods and only ever appended to; nothing here clears it, so entries from
	''' earlier calls remain.
	''' </summary>
	Public Property Errors As New List(Of clsResult)

	Sub New(ByVal sCallingTask As String, ByVal typConnection As IConnectionVars)
		Try
			CallingTask = sCallingTask
			Connection = typConnection
			' Two-step lookup: the value found in API_TYPE for the enum member becomes the key
			' used to read the URL from API_KEYS; the same pattern repeats for the asset-data URL.
			Dim APITypeValue As Long = CLng(clsParamVar.GetValue(Connection, "API_TYPE", ReturnTypes.NumField1, enumAPIType.ConnectSource, ReturnTypes.NumField1, False, False))
			AuthenticationURL = clsParamVar.GetValue(Connection, "API_KEYS", ReturnTypes.NumField1, APITypeValue, ReturnTypes.NumField1, False, False)
			APITypeValue = CLng(clsParamVar.GetValue(Connection, "API_TYPE", ReturnTypes.NumField1, enumAPIType.ConnectSourceAssetData, ReturnTypes.NumField1, False, False))
			AssetDataURL = clsParamVar.GetValue(Connection, "API_KEYS", ReturnTypes.NumField1, APITypeValue, ReturnTypes.NumField1, False, False)

			' A missing URL only adds an error entry; the object is still built, and later calls
			' will request the empty URL.
			If AuthenticationURL = "" Or AssetDataURL = "" Then
				Errors.Add(New clsResult(CallingTask, False, "ConnectSource API Keys not correctly configured."))
			End If

		Catch ex As Exception
			Errors.Add(New clsResult(CallingTask, False, "Error in clsConnectSource constructor: " & ex.Message))
		End Try
	End Sub

	''' <summary>
	''' Wraps the single trolley in a one-element list and delegates to the list overload, so both
	''' overloads share the same result and error handling.
	''' </summary>
	Function RefreshTrolleyData(ByVal typTrolley As cls_WMS_Trolley) As List(Of cls_ConnectSourceTrolleyInfo)
		Dim lsttypConnectSourceTrolleyInfo As New List(Of cls_ConnectSourceTrolleyInfo)
		Try
			Dim lstTrolleys As New List(Of cls_WMS_Trolley)
			lstTrolleys.Add(typTrolley)
			lsttypConnectSourceTrolleyInfo = RefreshTrolleyData(lstTrolleys)

		Catch ex As Exception
			Errors.Add(New clsResult(CallingTask, False, "Error in clsConnectSource.RefreshTrolleyData: " & ex.Message))
		End Try
		Return lsttypConnectSourceTrolleyInfo
	End Function

	Function RefreshTrolleyData(ByVal lstTrolleys As List(Of cls_WMS_Trolley)) As List(Of cls_ConnectSourceTrolleyInfo)
		Dim lsttypConnectSourceTrolleyInfo As New List(Of cls_ConnectSourceTrolleyInfo)
		Try
			' Task.Run moves the async call onto the thread pool and .Result blocks until it
			' finishes; any exception arrives wrapped in an AggregateException and is caught
			' below.
			Dim typConnectSourceAuthenticationInfo As cls_ConnectSourceAuthenticationInfo = Task.Run(Function() AuthenticateConnection()).Result()
			Dim AccessToken As String = typConnectSourceAuthenticationInfo.access_token

		Catch ex As Exception
			Errors.Add(New clsResult(CallingTask, False, "Error in clsConnectSource.RefreshTrolleyData: " & ex.Message))
		End Try
		Return lsttypConnectSourceTrolleyInfo
	End Function


	''' <summary>
	''' On a failed status or an exception, this returns the default-constructed info object rather
	''' than Nothing, so the caller's token read does not fail on a null reference.
	''' </summary>
	Async Function AuthenticateConnection() As Task(Of cls_ConnectSourceAuthenticationInfo)
		Dim typConnectSourceAuthenticationInfo As New cls_ConnectSourceAuthenticationInfo

		Try
			Using client As New HttpClient()
				Dim response As HttpResponseMessage = Await client.GetAsync(AuthenticationURL)

				If response.IsSuccessStatusCode Then
					Dim jsonString As String = Await response.Content.ReadAsStringAsync()
					typConnectSourceAuthenticationInfo = JsonConvert.DeserializeObject(Of cls_ConnectSourceAuthenticationInfo)(jsonString)
				Else
					Errors.Add(New clsResult(CallingTask, False, "Unable to connect to ConnectSource authentication."))
				End If
			End Using

		Catch ex As Exception
			Errors.Add(New clsResult(CallingTask, False, "Error in clsConnectSource.AuthenticateConnection: " & ex.Message))
		End Try
		Return typConnectSourceAuthenticationInfo
	End Function

	Async Function GetTrolleyDataFromConnectSource(ByVal typConnectSourceAuthenticationInfo As cls_ConnectSourceAuthenticationInfo, ByVal lstTrolleys As List(Of cls_WMS_Trolley)) As Task(Of List(Of cls_ConnectSourceTrolleyInfo))
		Dim lsttypConnectSourceTrolleyInfo As New List(Of cls_ConnectSourceTrolleyInfo)
		Dim settings As JsonSerializerSettings

		Try
			Using client As New HttpClient()
				' The header is set once on this client and reused by every request in the loop.
				client.DefaultRequestHeaders.Add("Authorization", "Bearer " & typConnectSourceAuthenticationInfo.access_token)

				For Each typtrolley As cls_WMS_Trolley In lstTrolleys

					' This local shadows the property, so Me. is needed to read the template. For
					' example, a template ending in /assets/{SerialNumber} with SerialNo 123
					' produces a URL ending in /assets/123.
					Dim AssetDataURL As String = Me.AssetDataURL.Replace("{SerialNumber}", typtrolley.SerialNo)
					Dim response As HttpResponseMessage = Await client.GetAsync(AssetDataURL)

					' Non-success responses are skipped without adding an error entry.
					If response.IsSuccessStatusCode Then
						' Ignore null values in JSON
						settings = New JsonSerializerSettings()
						settings.NullValueHandling = NullValueHandling.Ignore

						' Ignore extra properties in JSON
						settings.MissingMemberHandling = MissingMemberHandling.Ignore

						Dim jsonString As String = Await response.Content.ReadAsStringAsync()
						Dim typConnectSourceTrolleyInfo As cls_ConnectSourceTrolleyInfo = JsonConvert.DeserializeObject(Of cls_ConnectSourceTrolleyInfo)(jsonString, settings)
						' A response without a serialNumber is treated as no asset data for that
						' trolley.
						If typConnectSourceTrolleyInfo.serialNumber Is Nothing Then
							Errors.Add(New clsResult(CallingTask, False, "Unable to get asset data from ConnectSource for SerialNumber " & typtrolley.SerialNo))
						Else
							lsttypConnectSourceTrolleyInfo.Add(typConnectSourceTrolleyInfo)
						End If
					End If
				Next
			End Using
			Return lsttypConnectSourceTrolleyInfo

		Catch ex As Exception
			' An exception on any trolley ends the loop, and the trolleys collected so far are
			' returned below.
			Errors.Add(New clsResult(CallingTask, False, "Error in clsConnectSource.GetTrolleyDataFromConnectSource: " & ex.Message))
		End Try
		Return lsttypConnectSourceTrolleyInfo
	End Function

End Class
