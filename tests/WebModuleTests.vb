Imports Newtonsoft.Json
Imports Secure.Interface
Imports TORTERIO
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.PlugInLib
Imports WebPlugInLib.WebPlugins

Public Class WebModuleTests
    ''' <summary>
    ''' Shares the one host started by StartHost; tests run one at a time because of the assembly
    ''' attribute in Host.vb.
    ''' </summary>
    Public Sub New()
        StartHost()
    End Sub

    <Fact>
    Public Sub IndexFromZipGetsClientFolder()
        Dim response = Browse("GET", BaseUrl)
        Assert.Equal("text/html", response.MimeType)
        Assert.Contains("<script src=""Client_1/app.js"">", Body(response))
        Assert.DoesNotContain("@clientfolder", Body(response))
    End Sub

    <Fact>
    Public Sub StaticFileFromZipWithMimeTypeOr404()
        ' The query string and fragment are dropped before the lookup, and the body must equal the
        ' file in the example webmodule folder.
        Dim response = Browse("GET", BaseUrl & "Client_1/css/style.css?v=2#top")
        Assert.Equal(200, response.StatusCode)
        Assert.Equal("text/css", response.MimeType)
        Assert.Equal(File.ReadAllText(Path.Combine(ExampleDir, "webmodule", "Client_1", "css", "style.css")), Body(response))
        Assert.Equal(404, Browse("GET", BaseUrl & "Client_1/missing.js").StatusCode)
    End Sub

    <Fact>
    Public Sub LocalisationByLanguageAndCompanyOr404()
        ' The English file has two lines. A de_AT request and a request with no language suffix
        ' both get the German title for the configured company.
        Assert.Equal("appTitle=Room book" & Environment.NewLine & "floor=Floor" & Environment.NewLine, Body(Browse("GET", BaseUrl & "Client_1/i18n/i18n_en.properties")))
        Assert.StartsWith("appTitle=Raumbuch", Body(Browse("GET", BaseUrl & "Client_1/i18n/i18n_de_AT.properties")))
        Assert.StartsWith("appTitle=Raumbuch", Body(Browse("GET", BaseUrl & "Client_1/i18n/i18n.properties")))
        ' SetConfig changes the shared WebConfig rows in place, so the Finally restores the value
        ' the other tests expect. For this other company there is an English file but no German
        ' one, which gives the 404.
        SetConfig("RKVView_CompanyShortName", "OTHER")
        Try
            Assert.StartsWith("appTitle=Space register", Body(Browse("GET", BaseUrl & "Client_1/i18n/i18n_en.properties")))
            Assert.Equal(404, Browse("GET", BaseUrl & "Client_1/i18n/i18n_de_AT.properties").StatusCode)
        Finally
            SetConfig("RKVView_CompanyShortName", "ACME")
        End Try
    End Sub

    <Fact>
    Public Sub WebApiGetWithQueryAndPostWithJsonBody()
        ' A GET takes its parameters from the query string, and a string result comes back as a
        ' quoted JSON string.
        Dim response = Browse("GET", BaseUrl & "api/FMWebLayer/GetWebConfigProperty?key=RKVView_CompanyShortName")
        Assert.Equal("application/json", response.MimeType)
        Assert.Equal("""ACME""", Body(response))
        Assert.Equal("[{""ResourceKey"":""appTitle"",""ResourceValue"":""Space register""}]",
                     Body(Browse("POST", BaseUrl & "api/FMWebLayer/GetAllLocalizations", "{""language"":""en"",""company"":""OTHER""}")))
        Assert.Equal("""ACME""", Body(Browse("POST", BaseUrl & "api/FMWebLayer/GetWebConfigProperty?key=RKVView_CompanyShortName")))
    End Sub

    <Fact>
    Public Sub WebApiGetsTheCurrentUserFromDefaultParameters()
        ' The URL passes no user. Each IUser property of the result must equal the same-named
        ' property of the security provider's current user.
        Dim user = JsonConvert.DeserializeObject(Of RKVViewWebUser)(Body(Browse("GET", BaseUrl & "api/Web/GetCurrentUser")))
        Dim current = PlugInManager.Instance.SecurityProvider.CurrentUser
        For Each p In GetType(IUser).GetProperties
            Assert.Equal(p.GetValue(current), GetType(RKVViewWebUser).GetProperty(p.Name).GetValue(user))
        Next
        Assert.Equal("mhuber", user.User)
    End Sub

    <Fact>
    Public Sub WebApi404ForUnknownMethodOrShortPathAnd500OnError()
        ' Both an unknown method and a path that names only the class give 404.
        Assert.Equal(404, Browse("GET", BaseUrl & "api/FMWebLayer/NoSuchMethod").StatusCode)
        Assert.Equal(404, Browse("GET", BaseUrl & "api/FMWebLayer").StatusCode)
        ' Reading a text setting as a boolean throws. In debug mode the 500 body carries the
        ' serialized exception, including its ClassName.
        Dim failing = BaseUrl & "api/FMWebLayer/GetWebConfigBoolean?key=RKVView_CompanyShortName"
        Dim response = Browse("GET", failing)
        Assert.Equal(500, response.StatusCode)
        Assert.Contains("""ClassName"":""System.InvalidCastException""", Body(response))
        ' With debug mode off, the 500 comes back without a body stream; the Finally turns debug
        ' mode back on.
        SetConfig("RKVView_DebugMode", "false")
        Try
            response = Browse("GET", failing)
            Assert.Equal(500, response.StatusCode)
            Assert.Null(response.Stream)
        Finally
            SetConfig("RKVView_DebugMode", "true")
        End Try
    End Sub

    <Fact>
    Public Sub WebApiResponseBytesCookiesHeadersAndText()
        ' Raw bytes are served as octet-stream. Each cookie becomes its own Set-Cookie header in
        ' insertion order, with Path=/ added and Expires written in GMT only when one is set, and
        ' content headers appear among the response headers.
        Dim response = Browse("GET", BaseUrl & "api/TestApi/Download")
        Assert.Equal("application/octet-stream", response.MimeType)
        Assert.Equal(New Byte() {1, 2, 255}, CType(response.Stream, MemoryStream).ToArray)
        Assert.Equal({"session=abc; Domain=rkvview; Path=/; Expires=Wed, 02 Jan 2030 03:04:05 GMT", "plain=1; Domain=rkvview; Path=/"}, response.Headers.GetValues("Set-Cookie"))
        Assert.Equal("9", response.Headers("X-Version"))
        Assert.Equal("attachment", response.Headers("Content-Disposition"))
        response = Browse("GET", BaseUrl & "api/TestApi/Text")
        ' A string RawData is sent as text with the given MIME type and status, and 202 comes with
        ' its reason phrase.
        Assert.Equal({"202", "Accepted", "text/plain", "plain text"}, {response.StatusCode.ToString, response.StatusText, response.MimeType, Body(response)})
    End Sub

    <Fact>
    Public Sub UrlOutsideBaseUrlGetsDefaultHandling()
        ' For a URL outside BaseUrl, Browse returns Nothing, leaving the request to default
        ' handling.
        Assert.Null(Browse("GET", "http://elsewhere/" & CEFResourceHandler.IndexFileName))
    End Sub

    <Fact>
    Public Sub LoadZippedFilesIntoRamHoldsEveryEntry()
        CEFResourceHandler.LoadZippedFilesIntoRam(ZipPackage)
        ' The private shared WebFiles dictionary is read by reflection. Its keys are entry paths
        ' relative to the zip root with forward slashes, and its values are the raw bytes.
        Dim webFiles = CType(GetType(CEFResourceHandler).GetField("WebFiles", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), IDictionary(Of String, Byte()))
        Assert.Equal("1", Text.Encoding.UTF8.GetString(webFiles("clientvers.txt")))
        Assert.True(webFiles.ContainsKey("Client_1/css/style.css"))
    End Sub

    ''' <summary>Folder mode is decided once per process, so it runs in an AppDomain of its own.</summary>
    <Fact>
    Public Sub FolderModeServesThePackageExtractedIntoIt()
        ' The new domain copies this one's setup, so it sees the same base directory but starts
        ' with fresh static state. Results come back as strings through SetData and GetData.
        Dim domain = AppDomain.CreateDomain("folder", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.DoCallBack(AddressOf ServeFromFolder)
            Assert.Contains("<script src=""Client_1/app.js"">", CStr(domain.GetData("index")))
            Assert.Equal("body { font-family: sans-serif; }" & vbLf, CStr(domain.GetData("css")))
            Assert.Contains("<script src=""ContentUI5/app.js"">", CStr(domain.GetData("index without clientvers")))
            Assert.Equal("document.title = ""RKV View"";" & vbLf, CStr(domain.GetData("js after second extract")))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    ''' <summary>
    ''' Shared, so DoCallBack can run it in the other domain without a test instance.
    ''' </summary>
    Public Shared Sub ServeFromFolder()
        Dim domain = AppDomain.CurrentDomain
        ' A new temporary folder is used on each run. The folder property is set before Start so
        ' the host serves from that folder.
        Dim folder = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString)
        PropertyService.Set("RKVView.WebModule.Folder", folder)
        Start(Path.Combine(ExampleDir, "hostdata.xml"))
        CEFResourceHandler.ExtractZipFileToDirectory(ZipPackage)
        domain.SetData("index", Body(Browse("GET", BaseUrl)))
        domain.SetData("css", Body(Browse("GET", BaseUrl & "Client_1/css/style.css")))
        ' Deleting clientvers.txt switches the index's client folder to ContentUI5.
        File.Delete(Path.Combine(folder, "clientvers.txt"))
        domain.SetData("index without clientvers", Body(Browse("GET", BaseUrl)))
        File.WriteAllText(Path.Combine(folder, "Client_1", "app.js"), "changed")
        CEFResourceHandler.ExtractZipFileToDirectory(ZipPackage)
        domain.SetData("js after second extract", Body(Browse("GET", BaseUrl & "Client_1/app.js")))
    End Sub
End Class
