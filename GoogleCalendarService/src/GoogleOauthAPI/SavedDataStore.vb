' Keeps one OAuth token in memory and serves it to the Google authorization library through
' IDataStore in place of a file. SavedDataStore owns a single StoredResponse and ignores every
' key, so all keys share one token. StoreAsync copies known fields into it, GetAsync converts it
' to the requested type, and DeleteAsync and ClearAsync replace it with an empty record.
Imports System.Threading.Tasks
Imports Google.Apis.Util.Store
Imports Newtonsoft.Json

Namespace GoogleOauthAPI
#Region "Json RESPONSE"
''' <summary>
''' Property names match the OAuth JSON fields, so Newtonsoft maps them without attributes when
''' GetAsync round-trips this object.
''' </summary>
Public Class StoredResponse
	Public Sub New(ByVal pRefreshToken As String)
		refresh_token = pRefreshToken
		' Issued starts as the minimum date formatted with the current culture.
		Issued = DateTime.MinValue.ToString()
	End Sub

	Public Sub New()
		Issued = DateTime.MinValue.ToString()
	End Sub
	Private m_access_token As String

	Public Property access_token() As String
		Get
			Return m_access_token
		End Get
		Set(ByVal value As String)
			m_access_token = value
		End Set
	End Property
	Private m_token_type As String


	Public Property token_type() As String
		Get
			Return m_token_type
		End Get
		Set(ByVal value As String)
			m_token_type = value
		End Set
	End Property
	Private m_expires_in As Long?

	Public Property expires_in() As Long?
		Get
			Return m_expires_in
		End Get
		Set(ByVal value As Long?)
			m_expires_in = value
		End Set
	End Property
	Private m_refresh_token As String


	Public Property refresh_token() As String
		Get
			Return m_refresh_token
		End Get
		Set(ByVal value As String)
			m_refresh_token = value
		End Set
	End Property
	Private m_Issued As String

	Public Property Issued() As String
		Get
			Return m_Issued
		End Get
		Set(ByVal value As String)
			m_Issued = value
		End Set
	End Property
End Class
#End Region

Friend Class SavedDataStore
	Implements IDataStore

    Public Property _storedResponse() As StoredResponse

    Public Sub New(ByVal pResponse As StoredResponse)
		_storedResponse = pResponse
	End Sub

	Public Sub New()
		_storedResponse = New StoredResponse()
	End Sub

	Public Function StoreAsync(Of T)(ByVal key As String, ByVal value As T) As Task Implements IDataStore.StoreAsync
		' Round-tripping through JSON lets any value type be read by field name; only the five
		' fields below are copied, and a missing field keeps its earlier value.
		Dim serialized As String = Google.Apis.Json.NewtonsoftJsonSerializer.Instance.Serialize(value)
		Dim jObject As Linq.JObject = Linq.JObject.Parse(serialized)

		Dim a_t As Linq.JToken = jObject.SelectToken("access_token")
		If Not a_t Is Nothing Then
			_storedResponse.access_token = a_t.ToString()
		End If
		a_t = jObject.SelectToken("token_type")
		If Not a_t Is Nothing Then
			_storedResponse.token_type = a_t.ToString()
		End If
		a_t = jObject.SelectToken("expires_in")
		If Not a_t Is Nothing Then
            ' JToken's explicit conversion turns a JSON null into Nothing.
            _storedResponse.expires_in = CType(a_t, Long?)
        End If
		a_t = jObject.SelectToken("refresh_token")
		If Not a_t Is Nothing Then
			_storedResponse.refresh_token = a_t.ToString()
		End If
		a_t = jObject.SelectToken("Issued")
		If Not a_t Is Nothing Then
			_storedResponse.Issued = a_t.ToString()
		End If

		' Delay(0) returns an already completed task.
		Return Task.Delay(0)

	End Function

	Public Function DeleteAsync(Of T)(ByVal key As String) As Task Implements IDataStore.DeleteAsync
		' Replacing the record also drops the refresh token.
		_storedResponse = New StoredResponse()
		Return Task.Delay(0)
	End Function

	Public Function GetAsync(Of T)(ByVal key As String) As Task(Of T) Implements IDataStore.GetAsync
		Dim tcs As New TaskCompletionSource(Of T)()
		Try

			' A failure in either conversion goes into the returned task instead of being thrown.
			Dim tokenString As String = JsonConvert.SerializeObject(_storedResponse)
			tcs.SetResult(Google.Apis.Json.NewtonsoftJsonSerializer.Instance.Deserialize(Of T)(tokenString))
		Catch ex As Exception
			tcs.SetException(ex)
		End Try

		Return tcs.Task
	End Function

	Public Function ClearAsync() As Task Implements IDataStore.ClearAsync
		_storedResponse = New StoredResponse()
		Return Task.Delay(0)
	End Function

End Class
End Namespace
