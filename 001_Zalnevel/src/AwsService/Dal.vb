Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace AwsService.Api

    ''' <summary>
    ''' Posts request objects as JSON to the licensing web API: serviceBaseUrl + "/" + endpoint,
    ''' signed with the content signature and, when a Cognito is given, with its bearer token.
    ''' A non-2xx answer is returned, not thrown, with its body in RawErrorContent.
    ''' </summary>
    Public Class Dal

        ''' <summary>
        ''' Nothing, or a signature that is not initialized, leaves every request unsigned; see
        ''' IsContentSignatureInitialized.
        ''' </summary>
        Private ReadOnly _signature As ContentSignature
        ''' <summary>
        ''' Applied only when not Nothing; otherwise each request keeps HttpWebRequest's default
        ''' proxy.
        ''' </summary>
        Private ReadOnly _proxy As IWebProxy

        ''' <summary>
        ''' signature, oauth and proxy may each be Nothing; each then drops its header or setting
        ''' from every PostSyncT request.
        ''' </summary>
        Public Sub New(serviceBaseUrl As String, signature As ContentSignature, oauth As Cognito, proxy As IWebProxy)
            Me.ServiceBaseUrl = serviceBaseUrl
            _signature = signature
            Me.Cognito = oauth
            _proxy = proxy
        End Sub

        Public ReadOnly Property ServiceBaseUrl As String
        Public ReadOnly Property Cognito As Cognito
        ''' <summary>
        ''' Body of the last non-2xx answer. Each PostSyncT call clears it first, so after a
        ''' successful call it is Nothing. It is one field shared by every call on this instance.
        ''' </summary>
        Public ReadOnly Property RawErrorContent As String

        ''' <summary>
        ''' True only when a signature object exists, has a header name and has a key of at least
        ''' one byte.
        ''' </summary>
        Public ReadOnly Property IsContentSignatureInitialized As Boolean
            Get
                Return _signature IsNot Nothing AndAlso _signature.IsInitialized
            End Get
        End Property

        ''' <summary>
        ''' The client's current UTC time, which every request carries; the server reports time
        ''' drift from it.
        ''' </summary>
        Public Function GetTimeStamp() As Date
            Return Date.UtcNow
        End Function

        ''' <summary>
        ''' Serializes body once and uses those same bytes for both the signature and the request
        ''' stream, so the header covers exactly what is sent. A 2xx answer returns its status with
        ''' the deserialized body. An HTTP error answer returns its status with Response left at T's
        ''' default. Failures without an HTTP response, such as name lookup, connection or timeout
        ''' errors, and JSON errors are not caught here.
        ''' </summary>
        Public Function PostSyncT(Of T)(endPoint As String, body As Object) As ServiceResponse(Of T)
            Dim content = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(body))
            ' Only the base's trailing slashes are trimmed, so a base ending in "/" and one
            ' without it both give base + "/" + endPoint.
            Dim request = DirectCast(WebRequest.Create(ServiceBaseUrl.TrimEnd("/"c) & "/" & endPoint), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json"
            If _proxy IsNot Nothing Then request.Proxy = _proxy
            ' All headers are set before GetRequestStream, because HttpWebRequest refuses header
            ' changes once writing has started.
            If IsContentSignatureInitialized Then request.Headers(_signature.SignatureHeader) = _signature.Sign(content)
            ' GetAccessToken may itself make a network request when no cached token is valid; its
            ' exceptions surface here.
            If Cognito IsNot Nothing Then request.Headers(HttpRequestHeader.Authorization) = "Bearer " & Cognito.GetAccessToken()
            _RawErrorContent = Nothing

            ' Disposing the stream finishes the body before GetResponse is called.
            Using requestStream = request.GetRequestStream()
                requestStream.Write(content, 0, content.Length)
            End Using
            Try
                Using response = DirectCast(request.GetResponse(), HttpWebResponse)
                    Return New ServiceResponse(Of T)(CInt(response.StatusCode), JsonConvert.DeserializeObject(Of T)(ReadBody(response)))
                End Using
            Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
                Using response = DirectCast(ex.Response, HttpWebResponse)
                    _RawErrorContent = ReadBody(response)
                    Return New ServiceResponse(Of T)(CInt(response.StatusCode), Nothing)
                End Using
            End Try
        End Function

        ''' <summary>
        ''' Decodes the whole body as UTF-8, whatever charset the response declares.
        ''' </summary>
        Friend Shared Function ReadBody(response As WebResponse) As String
            Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Function

    End Class

    ''' <summary>
    ''' Pairs the numeric HTTP status, such as 200 or 404, with the body; Response is T's default
    ''' for an error status.
    ''' </summary>
    Public Class ServiceResponse(Of T)

        Public Sub New(httpStatus As Integer, response As T)
            Me.HTTPStatus = httpStatus
            Me.Response = response
        End Sub

        Public ReadOnly Property HTTPStatus As Integer
        Public ReadOnly Property Response As T

    End Class

    ''' <summary>
    ''' Gets an access token with the OAuth2 client-credentials grant and keeps it until shortly
    ''' before it expires.
    ''' </summary>
    Public Class Cognito

        Private ReadOnly _url As String
        Private ReadOnly _clientId As String
        Private ReadOnly _secret As String
        Private ReadOnly _scope As String
        ''' <summary>
        ''' Serializes GetAccessToken, so concurrent callers share one token request and see
        ''' _accessToken and _expires change together.
        ''' </summary>
        Private ReadOnly _lock As New Object
        Private _accessToken As String
        ''' <summary>
        ''' UTC time after which the cached token is no longer handed out.
        ''' </summary>
        Private _expires As Date

        Public Sub New(url As String, clientId As String, secret As String, scope As String)
            _url = url
            _clientId = clientId
            _secret = secret
            _scope = scope
        End Sub

        ''' <summary>
        ''' Returns the cached token while it is valid. Otherwise it posts the client-credentials
        ''' form with HTTP Basic credentials clientId:secret and caches the answer. Network or JSON
        ''' errors propagate before the fields are assigned, so the previous cache is left as it
        ''' was.
        ''' </summary>
        Public Function GetAccessToken() As String
            SyncLock _lock
                If _accessToken IsNot Nothing AndAlso Date.UtcNow < _expires Then Return _accessToken

                ' A Nothing scope is sent as an empty scope parameter.
                Dim form = "grant_type=client_credentials&scope=" & Uri.EscapeDataString(If(_scope, ""))
                Using client As New WebClient()
                    client.Headers(HttpRequestHeader.Authorization) = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(_clientId & ":" & _secret))
                    client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                    Dim token = JObject.Parse(client.UploadString(_url, "POST", form))
                    ' A missing or null expires_in falls back to 3600 seconds.
                    Dim lifetime = If(token.Value(Of Integer?)("expires_in"), 3600)
                    ' A missing access_token caches Nothing, so the check above fetches again on
                    ' the next call.
                    _accessToken = token.Value(Of String)("access_token")
                    ' Expiry is set 60 seconds early: with expires_in 3600 the token is reused for
                    ' 3540 seconds. A lifetime of 60 or less makes the next call fetch again.
                    _expires = Date.UtcNow.AddSeconds(lifetime - 60)
                End Using
                Return _accessToken
            End SyncLock
        End Function

    End Class

    ''' <summary>
    ''' Signs each request body with HMAC-SHA256 keyed with both key parts; the Base64 signature
    ''' goes into the signature header.
    ''' </summary>
    Public Class ContentSignature

        Private ReadOnly _key As Byte()

        Public Sub New(signatureHeader As String, b1 As Byte(), b2 As Byte())
            Me.SignatureHeader = signatureHeader
            ' Example: b1 {1,2,3} and b2 {4,5} give the 5-byte key {1,2,3,4,5}; a Nothing part
            ' counts as empty.
            _key = If(b1, New Byte() {}).Concat(If(b2, New Byte() {})).ToArray()
        End Sub

        Public ReadOnly Property SignatureHeader As String

        Public ReadOnly Property IsInitialized As Boolean
            Get
                Return Not String.IsNullOrEmpty(SignatureHeader) AndAlso _key.Length > 0
            End Get
        End Property

        ''' <summary>
        ''' HMAC-SHA256 of exactly the given bytes: the 32-byte hash becomes 44 Base64 characters.
        ''' </summary>
        Public Function Sign(content As Byte()) As String
            Using hmac As New HMACSHA256(_key)
                Return Convert.ToBase64String(hmac.ComputeHash(content))
            End Using
        End Function

    End Class

    ''' <summary>
    ''' The signature header name and key parts, read from the Zalnevel configuration file like the
    ''' other licensing settings (LicensingApiSignatureHeader, LicensingApiSignatureKey1,
    ''' LicensingApiSignatureKey2). Missing settings leave the signature uninitialized.
    ''' </summary>
    Public Class SignatureHelper

        ''' <summary>
        ''' Missing settings read as Nothing, so the header stays Nothing and the keys become empty
        ''' arrays. If reading the configuration throws, both keys are reset to empty, so a
        ''' ContentSignature built from them is never initialized, whatever header was already read.
        ''' </summary>
        Public Sub New()
            Try
                Dim settings = Licensing.GetZalnevelConfig().AppSettings.Settings
                SignatureHeader = settings("LicensingApiSignatureHeader")?.Value
                B1 = Encoding.UTF8.GetBytes(If(settings("LicensingApiSignatureKey1")?.Value, ""))
                B2 = Encoding.UTF8.GetBytes(If(settings("LicensingApiSignatureKey2")?.Value, ""))
            Catch
                B1 = New Byte() {}
                B2 = New Byte() {}
            End Try
        End Sub

        Public ReadOnly Property SignatureHeader As String
        Public ReadOnly Property B1 As Byte()
        Public ReadOnly Property B2 As Byte()

    End Class

End Namespace
