' Wraps the portal's REST API. It logs in for a bearer token, can exchange that token for one
' scoped to a client, and reads or changes machines, clients, basemaps, terrain categories and
' sectors, and devices. Each call builds its URL from Address, which is read from settings again
' every time, and sends it through one shared HttpClient. The token goes on that call's own
' request message, not on the client's default headers. Callers first get a token from
' GetAccessToken, may exchange it with GetClientSpecificAccessToken, then pass it to each data
' method; the class never stores a token. Any status other than 200 becomes an
' ApplicationException with a localized resource message, and Json.NET turns response bodies into
' the nested types.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading.Tasks
Imports Newtonsoft.Json
Imports ArcGISPro_MeldeRio.Encryption
Imports System.Web

Namespace PortailVALVOBEX
Public Class PortailVALVOBEXManager

    ''' <summary>
    ''' Shape of the JSON returned by login and requestClient; the methods here read only
    ''' accessToken from it.
    ''' </summary>
    Private Class AuthResponse
        Public Property accessToken As String
        Public Property refreshToken As String
    End Class

    ''' <summary>
    ''' Json.NET fills these by matching JSON property names without regard to case, so an "id" or
    ''' "name" field lands in ID or Name.
    ''' </summary>
    Public Class Machine
        Public Property ID As String
        Public Property Name As String
    End Class


    ''' <summary>
    ''' Filled by GetClients from the portal's JSON; IsActive stays False and the strings stay
    ''' Nothing when their fields are absent.
    ''' </summary>
    Public Class Client
        Public Property ID As String
        Public Property Name As String
        Public Property LogoBase64 As String
        Public Property PwdContent As String
        Public Property IsActive As Boolean
    End Class

    ''' <summary>
    ''' Lowercase property names match the JSON from GetBasemaps; the nullable categoryID, sectorID
    ''' and size become Nothing when the value is null or missing.
    ''' </summary>
    Public Class Basemap
        Public Property name As String
        Public Property categoryID As Integer?
        Public Property sectorID As Integer?
        Public Property status As BasemapStatus
        Public Property timestamp As DateTime
        Public Property errorDetails As String
        Public Property size As Long?
    End Class

    ''' <summary>
    ''' Json.NET accepts either the member name (for example "Error") or its number. Numbers follow
    ''' declaration order: Ready 0, Processing 1, Pending 2, Error 3. Reordering the members
    ''' therefore changes what each numeric status means.
    ''' </summary>
    Public Enum BasemapStatus
        Ready
        Processing
        Pending
        [Error]
    End Enum

    ''' <summary>
    ''' Has no setters, so Json.NET builds it through this constructor, matching the JSON fields id
    ''' and name to the parameters by name. Renaming the parameters would leave ID at 0 and Name at
    ''' Nothing.
    ''' </summary>
    Public Class Category
        Public ReadOnly Property ID As Integer
        Public ReadOnly Property Name As String

        Public Sub New(id As Integer, name As String)
            Me.ID = id
            Me.Name = name
        End Sub
    End Class

    ''' <summary>
    ''' Built the same way as Category, through its constructor, both in GetSectors and inside
    ''' Device.sector.
    ''' </summary>
    Public Class Sector
        Public ReadOnly Property ID As Integer
        Public ReadOnly Property Name As String

        Public Sub New(id As Integer, name As String)
            Me.ID = id
            Me.Name = name
        End Sub
    End Class

    ''' <summary>
    ''' Uses public fields instead of properties, which Json.NET maps the same way. Each element of
    ''' categories and sector is built through the Category or Sector constructor.
    ''' </summary>
    Public Class Device
        Public email As String
        Public displayName As String
        Public name As String
        Public hidden As Boolean
        Public isVisible As Boolean
        Public categories As List(Of Category)
        Public sector As List(Of Sector)
        Public dataSource As String
        ''' <summary>
        ''' Declared without a type, so it is Object. It holds whatever Json.NET produces for that
        ''' field: a primitive for a scalar, or a token object for a nested value.
        ''' </summary>
        Public dataSourceVersion
    End Class

    ''' <summary>
    ''' One client shared by every method for the life of the process. Each call sets Authorization
    ''' on its own HttpRequestMessage, so concurrent calls with different tokens don't overwrite
    ''' each other's header.
    ''' </summary>
    Private Shared _httpClient As New HttpClient()

    ''' <summary>
    ''' Extra DPAPI entropy for DecryptStringToPlain. Data can be unprotected only with the same
    ''' bytes and by the same Windows user, so changing this string makes values protected earlier
    ''' unreadable.
    ''' </summary>
    Private Shared _entropy As Byte() = Text.Encoding.Unicode.GetBytes("MeldeRioPro")

    ''' <summary>
    ''' The portal's address (scheme, host and port: the portailVALVOBEXAddress setting, or
    ''' portailVALVOBEXDevAddress with isPortailDev). Read again on every call, so changing
    ''' isPortailDev sends later requests to the other portal. A token passed in is sent to
    ''' whichever portal is current.
    ''' </summary>
    Public Shared ReadOnly Property Address As String
        Get
            If My.Settings.isPortailDev = True Then
                Return My.Settings.portailVALVOBEXDevAddress.TrimEnd("/"c)
            Else
                Return My.Settings.portailVALVOBEXAddress.TrimEnd("/"c)
            End If
        End Get
    End Property

    ''' <summary>The portal's host (and port) of its address.</summary>
    Public Shared ReadOnly Property Host As String
        Get
            Return New Uri(Address).Authority
        End Get
    End Property


    ''' <summary>
    ''' Guard used by GetAccessToken(). It throws a localized ApplicationException when the stored
    ''' username or password setting is null or empty, before any request is sent.
    ''' </summary>
    Private Shared Sub ValidatePortailVALVOBEXSettings()
        If String.IsNullOrEmpty(My.Settings.portailVALVOBEXUsername) OrElse String.IsNullOrEmpty(My.Settings.portailVALVOBEXPassword) Then
            Throw New ApplicationException(My.Resources.VousDevezSpécifierLUsagerEtLeMotDePassePourLePortailDansLaConfiguration)
        End If
    End Sub

    ''' <summary>
    ''' Reverses a current-user DPAPI protection: the Base64 text is decoded, unprotected with
    ''' _entropy and read as UTF-16. Every failure is caught and returns Nothing, including Nothing
    ''' input, malformed Base64, another user's data or different entropy. Callers must therefore
    ''' test for Nothing rather than catch.
    ''' </summary>
    Public Shared Function DecryptStringToPlain(encryptedData As String) As String
        Try
            Dim binaryData() As Byte =
                System.Security.Cryptography.ProtectedData.Unprotect(Convert.FromBase64String(encryptedData), _entropy,
                                                             System.Security.Cryptography.DataProtectionScope.CurrentUser)
            Return Text.Encoding.Unicode.GetString(binaryData)
        Catch
            Return Nothing
        End Try
    End Function

#Region "Méthodes Auth"
    ''' <summary>
    ''' Appends a query string to url, URL-encoding each value but not the keys. For example,
    ''' ".../requestClient" with {"client": "a b&amp;c"} gives ".../requestClient?client=a+b%26c".
    ''' An empty dictionary leaves a bare trailing "?".
    ''' </summary>
    Private Shared Function GetUrl(url As String, parameters As Dictionary(Of String, String)) As String
        Dim parametersStr = New List(Of String)
        For Each parameter In parameters
            parametersStr.Add(parameter.Key & "=" & HttpUtility.UrlEncode(parameter.Value))
        Next

        Return url & "?" & String.Join("&", parametersStr)
    End Function

    ''' <summary>
    ''' Exchanges an account token for one scoped to the given client by calling requestClient with
    ''' the client name as an encoded query value. Any status other than 200, including 401, raises
    ''' the generic connection message.
    ''' </summary>
    Public Shared Async Function GetClientSpecificAccessToken(client As String, accessToken As String) As Task(Of String)
        Dim parameters = New Dictionary(Of String, String)
        parameters.Add("client", client)
        Dim requestClientUrl As Uri = New Uri(GetUrl($"{Address}/api/Auth/requestClient", parameters))
        Using requestClientRequestMessage As New HttpRequestMessage(HttpMethod.Get, requestClientUrl)
            requestClientRequestMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", accessToken)
            Dim requestClientResponseMessage As HttpResponseMessage = Await _httpClient.SendAsync(requestClientRequestMessage)

            If requestClientResponseMessage.StatusCode <> Net.HttpStatusCode.OK Then
                Dim response = Await requestClientResponseMessage.Content.ReadAsStringAsync()
                Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuPortail)
            End If
            Dim requestClientResponseString As String = Await requestClientResponseMessage.Content.ReadAsStringAsync()
            Dim clientAuth = JsonConvert.DeserializeObject(Of AuthResponse)(requestClientResponseString)
            Return clientAuth.accessToken
        End Using
    End Function

    ''' <summary>
    ''' Returns the body of getPWD exactly as received, without JSON parsing, so any quoting the
    ''' portal puts around the value stays in the string.
    ''' </summary>
    Public Shared Async Function GetPWD(accessToken As String) As Task(Of String)

        Dim getPWDUrl As Uri = New Uri($"{Address}/api/Auth/getPWD")

        Using getPWDMessage As New HttpRequestMessage(HttpMethod.Get, getPWDUrl)
            getPWDMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", accessToken)
            Dim getPWDResponseMessage As HttpResponseMessage = Await _httpClient.SendAsync(getPWDMessage)

            If getPWDResponseMessage.StatusCode <> Net.HttpStatusCode.OK Then
                Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuPortail)
            End If

            Dim getPWDResponseString As String = Await getPWDResponseMessage.Content.ReadAsStringAsync()

            Return getPWDResponseString

        End Using
    End Function


    ''' <summary>
    ''' Sends the token as given and turns the body into Client objects; any status other than 200
    ''' raises the generic message, and a JSON null body returns Nothing.
    ''' </summary>
    Public Shared Async Function GetClients(superAdminAccessToken As String) As Task(Of List(Of Client))

        Dim getClientsUrl As Uri = New Uri($"{Address}/api/Clients/getClients")

        Using getClientsMessage As New HttpRequestMessage(HttpMethod.Get, getClientsUrl)
            getClientsMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", superAdminAccessToken)
            Dim getClientsResponseMessage As HttpResponseMessage = Await _httpClient.SendAsync(getClientsMessage)

            If getClientsResponseMessage.StatusCode <> Net.HttpStatusCode.OK Then
                Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuPortail)
            End If

            Dim getClientsResponseString As String = Await getClientsResponseMessage.Content.ReadAsStringAsync()
            Dim clients = JsonConvert.DeserializeObject(Of List(Of Client))(getClientsResponseString)

            Return clients

        End Using
    End Function
#End Region

    ''' <summary>
    ''' Posts email and password as form fields to the same login endpoint as
    ''' GetAccessToken(username, password). A 401 gets the wrong-credentials message; every other
    ''' status except 200 gets the generic one.
    ''' </summary>
    Private Shared Async Function GetToken(username As String, password As String) As Task(Of String)
        Dim authUrl As Uri = New Uri($"{Address}/api/Auth/login")
        Dim formContent = New Dictionary(Of String, String)
        formContent.Add("email", username)
        formContent.Add("password", password)
        Dim formUrlEncodedContent As FormUrlEncodedContent = New FormUrlEncodedContent(formContent)
        Dim responseMessage As HttpResponseMessage = Await _httpClient.PostAsync(authUrl, formUrlEncodedContent)
        ' Case OK is empty so a 200 leaves the Select and goes on to read the body. Without it, a
        ' 200 would reach Case Else and throw.
        Select Case responseMessage.StatusCode
            Case Net.HttpStatusCode.Unauthorized
                Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuPortailAvecLUsagerEtLeMotDePasseSpécifiés)
            Case Net.HttpStatusCode.OK

            Case Else
                Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuPortail)
        End Select
        Dim responseString As String = Await responseMessage.Content.ReadAsStringAsync()
        Dim deserializedJson = JsonConvert.DeserializeObject(Of AuthResponse)(responseString)
        Return deserializedJson.accessToken
    End Function


#Region "Méthodes Localisations"
    ''' <summary>
    ''' Performs the same exchange as GetClientSpecificAccessToken, but gives a 401 the
    ''' wrong-credentials message; it first writes the requested client name to the debug output.
    ''' </summary>
    Private Shared Async Function GetClientSpecificToken(token As String, client As String) As Task(Of String)
        Debug.Print($"Token request for client: {client}")

        ' The client name is joined to the URL as it stands instead of passing through GetUrl, so
        ' HttpUtility never encodes it.
        Dim requestClientUrl As Uri = New Uri($"{Address}/api/Auth/requestClient?client=" & client)

        Using requestClientRequestMessage As New HttpRequestMessage(HttpMethod.Get, requestClientUrl)
            requestClientRequestMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token)
            Dim requestClientResponseMessage As HttpResponseMessage = Await _httpClient.SendAsync(requestClientRequestMessage)

            Select Case requestClientResponseMessage.StatusCode
                Case Net.HttpStatusCode.Unauthorized
                    Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuPortailAvecLUsagerEtLeMotDePasseSpécifiés)
                Case Net.HttpStatusCode.OK

                Case Else
                    Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuPortail)
            End Select
            Dim requestClientResponseString As String = Await requestClientResponseMessage.Content.ReadAsStringAsync()
            Dim clientAuth = JsonConvert.DeserializeObject(Of AuthResponse)(requestClientResponseString)
            Return clientAuth.accessToken
        End Using
    End Function

    ''' <summary>
    ''' Returns the active machines for the token; a 403 has its own message about missing cloud
    ''' rights.
    ''' </summary>
    Public Shared Async Function GetActiveMachines(token As String) As Task(Of List(Of Machine))
        Dim activeMachinesUrl As Uri = New Uri($"{Address}/api/Machines/getActiveMachines")

        Using requestClientRequestMessage As New HttpRequestMessage(HttpMethod.Get, activeMachinesUrl)
            requestClientRequestMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token)
            Dim machinesResponseMessage As HttpResponseMessage = Await _httpClient.SendAsync(requestClientRequestMessage)

            ' Must come before the general check below: a 403 is also not OK and would otherwise
            ' get the generic message.
            If machinesResponseMessage.StatusCode = Net.HttpStatusCode.Forbidden Then
                Throw New ApplicationException(My.Resources.VotreCompteNeDisposePasDesDroitsNécessairesPourAccéderAuCloud)
            End If

            If machinesResponseMessage.StatusCode <> Net.HttpStatusCode.OK Then
                Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuPortail)
            End If

            Dim machineResponseString As String = Await machinesResponseMessage.Content.ReadAsStringAsync()
            Dim listMachines = JsonConvert.DeserializeObject(Of List(Of Machine))(machineResponseString)

            Return listMachines
        End Using
    End Function
#End Region

#Region "Methods Basemaps"
    ''' <summary>
    ''' Fetches the basemap list, each entry with its status, size, timestamp and any error details;
    ''' any status other than 200 raises the generic message.
    ''' </summary>
    Public Shared Async Function GetBasemaps(accessToken As String) As Task(Of List(Of Basemap))
        Dim getBasemapsUrl As Uri = New Uri($"{Address}/api/Basemap/getBasemaps")

        Using getBasemapsMessage As New HttpRequestMessage(HttpMethod.Get, getBasemapsUrl)
            getBasemapsMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", accessToken)
            Dim getBasemapsResponseMessage As HttpResponseMessage = Await _httpClient.SendAsync(getBasemapsMessage)

            If getBasemapsResponseMessage.StatusCode <> Net.HttpStatusCode.OK Then
                Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuPortail)
            End If

            Dim getBasemapsResponseString As String = Await getBasemapsResponseMessage.Content.ReadAsStringAsync()
            Dim basemaps = JsonConvert.DeserializeObject(Of List(Of Basemap))(getBasemapsResponseString)

            Return basemaps

        End Using
    End Function

    ''' <summary>
    ''' Starts processing of the file named by basemapName, sent as ftpFileName. It POSTs with every
    ''' argument in the query string and no body. Category and sector are added only when they have
    ''' a value, so "plan" with categoryID 3 and sectorID Nothing gives
    ''' "?ftpFileName=plan&amp;categoryID=3".
    ''' </summary>
    Public Shared Async Function StartBasemapProcessing(accessToken As String, basemapName As String, Optional categoryID As Integer? = Nothing, Optional sectorID As Integer? = Nothing) As Task
        Dim parameters As New Dictionary(Of String, String)
        parameters.Add("ftpFileName", basemapName)
        If categoryID.HasValue Then
            parameters.Add("categoryID", CStr(categoryID.Value))
        End If
        If sectorID.HasValue Then
            parameters.Add("sectorID", CStr(sectorID.Value))
        End If
        Dim processBasemapsUrl As Uri = New Uri(GetUrl($"{Address}/api/Basemap/processBasemap", parameters))

        Using processBasemapMessage As New HttpRequestMessage(HttpMethod.Post, processBasemapsUrl)
            processBasemapMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", accessToken)
            Dim processBasemapResponseMessage As HttpResponseMessage = Await _httpClient.SendAsync(processBasemapMessage)

            ' Checked first so that missing export rights get their own message instead of the
            ' generic one.
            If processBasemapResponseMessage.StatusCode = Net.HttpStatusCode.Forbidden Then
                Throw New ApplicationException(My.Resources.VotreCompteNeDisposePasDesDroitsNécessairesPourExporterUnFondDeCarteVersLePortail)
            End If
            If processBasemapResponseMessage.StatusCode <> Net.HttpStatusCode.OK Then
                Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuPortail)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Deletes a basemap by name, POSTing with the name in the query. A 403 reuses the
    ''' export-rights message from StartBasemapProcessing; other statuses except 200 get the generic
    ''' message.
    ''' </summary>
    Public Shared Async Function DeleteBasemap(accessToken As String, basemapName As String) As Task
        Dim parameters As New Dictionary(Of String, String)
        parameters.Add("name", basemapName)
        Dim deleteBasemapUrl As Uri = New Uri(GetUrl($"{Address}/api/Basemap/deleteBasemap", parameters))

        Using deleteBasemapMessage As New HttpRequestMessage(HttpMethod.Post, deleteBasemapUrl)
            deleteBasemapMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", accessToken)
            Dim processBasemapResponseMessage As HttpResponseMessage = Await _httpClient.SendAsync(deleteBasemapMessage)

            If processBasemapResponseMessage.StatusCode = Net.HttpStatusCode.Forbidden Then
                Throw New ApplicationException(My.Resources.VotreCompteNeDisposePasDesDroitsNécessairesPourExporterUnFondDeCarteVersLePortail)
            End If
            If processBasemapResponseMessage.StatusCode <> Net.HttpStatusCode.OK Then
                Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuPortail)
            End If
        End Using
    End Function
#End Region

#Region "Methods Terrain"
    ''' <summary>
    ''' Asks whether terrain categories and sectors are enabled. The body must be a JSON boolean
    ''' such as true or false, which Json.NET converts straight to the result.
    ''' </summary>
    Public Shared Async Function IsCategoriesSectorsActive(accessToken As String) As Task(Of Boolean)
        Dim isActiveUrl As Uri = New Uri($"{Address}/api/Terrain/isActive")

        Using isActiveMessage As New HttpRequestMessage(HttpMethod.Get, isActiveUrl)
            isActiveMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", accessToken)
            Dim isActiveResponseMessage As HttpResponseMessage = Await _httpClient.SendAsync(isActiveMessage)

            If isActiveResponseMessage.StatusCode <> Net.HttpStatusCode.OK Then
                Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuPortail)
            End If

            Dim getCategoriesResponseString As String = Await isActiveResponseMessage.Content.ReadAsStringAsync()
            Dim isActive = JsonConvert.DeserializeObject(Of Boolean)(getCategoriesResponseString)

            Return isActive

        End Using
    End Function

    ''' <summary>
    ''' Returns categories built through Category's constructor; a JSON null body gives Nothing, not
    ''' an empty list.
    ''' </summary>
    Public Shared Async Function GetCategories(accessToken As String) As Task(Of List(Of Category))
        Dim getCategoriesUrl As Uri = New Uri($"{Address}/api/Terrain/getCategories")

        Using getCategoriesMessage As New HttpRequestMessage(HttpMethod.Get, getCategoriesUrl)
            getCategoriesMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", accessToken)
            Dim getCategoriesResponseMessage As HttpResponseMessage = Await _httpClient.SendAsync(getCategoriesMessage)

            If getCategoriesResponseMessage.StatusCode <> Net.HttpStatusCode.OK Then
                Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuPortail)
            End If

            Dim getCategoriesResponseString As String = Await getCategoriesResponseMessage.Content.ReadAsStringAsync()
            Dim categories = JsonConvert.DeserializeObject(Of List(Of Category))(getCategoriesResponseString)

            Return categories

        End Using
    End Function

    ''' <summary>
    ''' Works like GetCategories, but for sectors, each built through Sector's constructor.
    ''' </summary>
    Public Shared Async Function GetSectors(accessToken As String) As Task(Of List(Of Sector))
        Dim getSectorsUrl As Uri = New Uri($"{Address}/api/Terrain/getSectors")

        Using getSectorsMessage As New HttpRequestMessage(HttpMethod.Get, getSectorsUrl)
            getSectorsMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", accessToken)
            Dim getSectorsResponseMessage As HttpResponseMessage = Await _httpClient.SendAsync(getSectorsMessage)

            If getSectorsResponseMessage.StatusCode <> Net.HttpStatusCode.OK Then
                Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuPortail)
            End If

            Dim getsectorsResponseString As String = Await getSectorsResponseMessage.Content.ReadAsStringAsync()
            Dim sectors = JsonConvert.DeserializeObject(Of List(Of Sector))(getsectorsResponseString)

            Return sectors

        End Using
    End Function
#End Region

    ''' <summary>
    ''' Reads every device with its nested category and sector lists in one request; the lowercase
    ''' "devices" path segment is sent as written.
    ''' </summary>
    Public Shared Async Function GetDevices(accessToken As String) As Task(Of List(Of Device))
        Dim getDevicesUrl As Uri = New Uri($"{Address}/api/devices/getDevices")

        Using getDevicesMessage As New HttpRequestMessage(HttpMethod.Get, getDevicesUrl)
            getDevicesMessage.Headers.Authorization = New AuthenticationHeaderValue("Bearer", accessToken)
            Dim getDevicesResponseMessage As HttpResponseMessage = Await _httpClient.SendAsync(getDevicesMessage)

            If getDevicesResponseMessage.StatusCode <> Net.HttpStatusCode.OK Then
                Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuPortail)
            End If

            Dim getDevicesResponseString As String = Await getDevicesResponseMessage.Content.ReadAsStringAsync()
            Dim devices = JsonConvert.DeserializeObject(Of List(Of Device))(getDevicesResponseString)

            Return devices

        End Using
    End Function


    ''' <summary>
    ''' Logs in with the stored settings. It first checks that both are set, then passes the stored
    ''' password through AesEncryption.DecryptString, not DecryptStringToPlain, before delegating to
    ''' the overload below.
    ''' </summary>
    Public Shared Async Function GetAccessToken() As Task(Of String)
        ValidatePortailVALVOBEXSettings()
        Return Await GetAccessToken(My.Settings.portailVALVOBEXUsername, AesEncryption.DecryptString(My.Settings.portailVALVOBEXPassword))
    End Function

    ''' <summary>
    ''' Posts the credentials as the form fields email and password and returns accessToken from the
    ''' JSON reply. Unlike GetToken, every status other than 200, 401 included, gives the generic
    ''' connection message.
    ''' </summary>
    Public Shared Async Function GetAccessToken(username As String, password As String) As Task(Of String)

        Dim authUrl As Uri = New Uri($"{Address}/api/Auth/login")

        Dim formContent = New Dictionary(Of String, String)
        formContent.Add("email", username)
        formContent.Add("password", password)
        Dim formUrlEncodedContent As FormUrlEncodedContent = New FormUrlEncodedContent(formContent)
        Dim responseMessage As HttpResponseMessage = Await _httpClient.PostAsync(authUrl, formUrlEncodedContent)

        If responseMessage.StatusCode <> Net.HttpStatusCode.OK Then
            Dim errorResponseString As String = Await responseMessage.Content.ReadAsStringAsync()
            Throw New ApplicationException(My.Resources.ImpossibleDeSeConnecterAuPortail)
        End If

        Dim responseString As String = Await responseMessage.Content.ReadAsStringAsync()

        Dim deserializedJson = JsonConvert.DeserializeObject(Of AuthResponse)(responseString)
        Return deserializedJson.accessToken

    End Function

End Class
End Namespace
