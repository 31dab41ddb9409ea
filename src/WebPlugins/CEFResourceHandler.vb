Imports System.IO
Imports CefSharp
Imports TORTERIO
Imports System.Collections.Generic
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http

Namespace WebPlugins
''' <summary>
''' Serves the embedded web module to CefSharp. Every request whose URL starts with the base URL is
''' answered here instead of by the network: by calling a web API method, by building a localization
''' properties file from the database, or by returning a static file. The source of the static files
''' is chosen once per process and kept in shared fields, so all instances use the same archive,
''' cache or folder.
''' </summary>
Public Class CEFResourceHandler
    Implements IResourceRequestHandlerFactory

    ''' <summary>
    ''' Marker for localization requests; the text between its last occurrence and .properties is
    ''' the language suffix, e.g. ui/i18n/i18n_en.properties gives _en.
    ''' </summary>
    Private Const I18NFolderString As String = "/i18n/i18n"
    Private Const PropertiesEnding As String = ".properties"
    Private Const ClientVersFile As String = "clientvers.txt"
#Region "Konfigurationsmöglichkeiten"

    ''' <summary>
    ''' Die Einstellung bestimmt, wie die WebDateien aufgebaut/bereitgestellt werden
    ''' </summary>
    Public Enum WebFileModes
        Zip = 0
        Memory = 1
        TempFolder = 2
        Folder = 3
    End Enum

    ''' <summary>
    ''' Shared by all instances and decided by the first constructor call; the default Zip applies
    ''' when neither configuration property is set.
    ''' </summary>
    Private Shared WebFileMode As WebFileModes = WebFileModes.Zip

#End Region

    Public Const IndexFileName As String = "webmodule_index.html"

    ''' <summary>
    ''' Kept lowercased so the prefix test in GetResourceRequestHandler, which lowercases the
    ''' request URL, matches regardless of case.
    ''' </summary>
    Private m_WebModuleURL As String

    Private m_ds As TORTERIO.XMLStructure.TORTERIODataSource


    ''' <summary>
    ''' Memory-mode cache keyed by the zip entry FullName, the forward-slash path inside the
    ''' archive; keys compare case-sensitively, so a request must match the entry's casing exactly.
    ''' </summary>
    Private Shared WebFiles As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Byte())

    Shared WebFileDirectory As String = ""


    Shared WebFilesLoaded As Boolean = False


    ''' <summary>
    ''' Performs two one-time setups guarded by static flags: registering the web API assemblies and
    ''' preparing the web files. Later instances only store the data source and base URL.
    ''' </summary>
    Public Sub New(ByVal ds As TORTERIO.XMLStructure.TORTERIODataSource, ByVal webModuleBaseURL As String)
        m_ds = ds
        m_WebModuleURL = webModuleBaseURL.ToLower

        ' Registers the assemblies holding the web API methods so LoadApiMethod can find them
        ' later; the flag stops repeated registration when several handlers are created.
        If Not BLL.WebApiBase.WebApiRegistry.HasRegistered Then
            BLL.WebApiBase.WebApiRegistry.RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(BLL.FMWebLayer)))
            BLL.WebApiBase.WebApiRegistry.RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(Baudokumentation.Core.Web)))
            BLL.WebApiBase.WebApiRegistry.RegisterAssembly(System.Reflection.Assembly.GetAssembly(GetType(WebApi.WebApiRuntime)))
            BLL.WebServerInteractions.Version = New Version(0, 0, 0, 9999)
            BLL.WebServerInteractions.WebServerPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RKVViewWeb")

            BLL.WebApiBase.WebApiRegistry.HasRegistered = True
        End If

        If Not WebFilesLoaded Then
            ' Set before loading starts, so later instances skip loading even if this first
            ' attempt throws.
            WebFilesLoaded = True

            Dim zipFilePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RKVViewWeb.zip")

            Dim folder As String = TORTERIO.PropertyService.Get("RKVView.WebModule.Folder")
            Dim package As String = TORTERIO.PropertyService.Get("RKVView.WebModule.ZipFile")
            ' The zip property takes precedence, so Folder is ignored when both are set. Without
            ' either, RKVViewWeb.zip in the application directory is opened in Zip mode.
            If Not String.IsNullOrWhiteSpace(package) Then
                WebFileMode = WebFileModes.Zip
                zipFilePath = package

            ElseIf Not String.IsNullOrWhiteSpace(folder) Then
                WebFileMode = WebFileModes.Folder
                WebFileDirectory = folder
            End If

            If WebFileMode = WebFileModes.TempFolder Then
                WebFileDirectory = Path.Combine(IO.Path.GetTempPath, "RKVViewWeb/")
                ExtractZipFileToDirectory(zipFilePath)

            ElseIf WebFileMode = WebFileModes.Memory Then
                LoadZippedFilesIntoRam(zipFilePath)

            ElseIf WebFileMode = WebFileModes.Zip Then
                ' Zip mode keeps this archive open for the life of the process and reads entries
                ' on demand; nothing is extracted.
                WebFilesZipArchive = ZipFile.OpenRead(zipFilePath)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returning True makes CefSharp ask this factory on every request; URLs outside the base URL
    ''' then get Nothing back.
    ''' </summary>
    Public ReadOnly Property HasHandlers As Boolean Implements IResourceRequestHandlerFactory.HasHandlers
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Reads every entry fully into WebFiles. Directory entries become empty arrays and a repeated
    ''' FullName overwrites the earlier one. The archive is closed afterwards, so later lookups
    ''' never touch the zip file.
    ''' </summary>
    Public Shared Sub LoadZippedFilesIntoRam(ByVal zipFilePath As String)
        Dim zipArchive = ZipFile.OpenRead(zipFilePath)

        For Each entry In zipArchive.Entries
            Using content = entry.Open

                Using memoryStream As New MemoryStream
                    content.CopyTo(memoryStream)

                    WebFiles(entry.FullName) = memoryStream.ToArray

                    memoryStream.Close()
                    content.Close()
                End Using
            End Using
        Next
        zipArchive.Dispose()
    End Sub

    ''' <summary>
    ''' If the target folder does not exist, the whole archive is extracted in one call. Otherwise
    ''' entries are written one by one with overwrite, because ExtractToDirectory fails on files
    ''' that already exist; files in the folder that are not in the zip stay in place.
    ''' </summary>
    Public Shared Sub ExtractZipFileToDirectory(ByVal zipFilePath As String)
        If Not Directory.Exists(WebFileDirectory) Then
            ZipFile.ExtractToDirectory(zipFilePath, WebFileDirectory)
            Return
        End If

        Dim zipArchive = ZipFile.OpenRead(zipFilePath)

        For Each entry In zipArchive.Entries
            Dim destinationPath = Path.Combine(WebFileDirectory, entry.FullName)

            ' An empty Name marks a directory entry, whose FullName ends in a slash, so it is
            ' created rather than extracted.
            If entry.Name = "" Then
                Directory.CreateDirectory(destinationPath)
            Else
                entry.ExtractToFile(destinationPath, True)
            End If
        Next
        zipArchive.Dispose()
    End Sub

    ''' <summary>
    ''' Only URLs starting with the base URL are handled; all others get Nothing so CefSharp
    ''' proceeds normally. Example: with the base removed, /api/Items/List?x=1#top loses its
    ''' fragment, then its query, is unescaped and loses the leading slash, leaving api/Items/List.
    ''' </summary>
    Public Function GetResourceRequestHandler(ByVal browserControl As IWebBrowser, ByVal browser As IBrowser, ByVal frame As IFrame, ByVal request As IRequest, ByVal isNavigation As Boolean, ByVal isDownload As Boolean, ByVal requestInitiator As String, ByRef disableDefaultHandling As Boolean) As IResourceRequestHandler Implements IResourceRequestHandlerFactory.GetResourceRequestHandler
        Try
            If request.Url.ToLower.StartsWith(m_WebModuleURL) Then
                ' Set before any parsing, so default handling stays disabled even when an
                ' exception is caught below and Nothing is returned.
                disableDefaultHandling = True
                ' The substring comes from the original URL, so the path keeps its casing although
                ' the prefix test ignored case.
                Dim requestedPath As String = request.Url.Substring(m_WebModuleURL.Length)
                If requestedPath.Contains("#") Then
                    requestedPath = requestedPath.Substring(0, requestedPath.IndexOf("#"))
                End If
                Dim idx As Int32 = requestedPath.IndexOf("?")
                If idx > -1 Then
                    requestedPath = requestedPath.Substring(0, idx)
                End If
                ' Unescaping only after the fragment and query are cut keeps an encoded %3F or %23
                ' inside the file name instead of splitting the path.
                requestedPath = Uri.UnescapeDataString(requestedPath)

                If requestedPath.StartsWith("/") Then requestedPath = requestedPath.Substring(1)
                ' The bare base URL serves the index page.
                If requestedPath.Length = 0 Then
                    requestedPath = IndexFileName
                End If

                ' The API test runs first, so any api/ path goes to the web API even if it also
                ' looks like a localization file.
                If IsWebApi(requestedPath) Then
                    Return HandleWebApi(request, requestedPath)
                ElseIf IsLocalization(requestedPath) Then
                    Return HandleLocalization(requestedPath)
                End If

                Return HandleStaticContent(requestedPath)
            End If
        Catch ex As Exception
            LogHandler.LogError(GetType(CEFResourceHandler), "Fehler im CEFResourceHandler " & vbCrLf & ex.Message, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Memory reads the cache, both folder modes read from WebFileDirectory, and Zip as well as any
    ''' other value reads the open archive.
    ''' </summary>
    Private Function HandleStaticContent(ByVal url As String) As CEFRequestHandler
        Select Case WebFileMode
            Case WebFileModes.Memory
                Return LoadStaticFileFromMemory(url)
            Case WebFileModes.TempFolder, WebFileModes.Folder
                Return LoadStaticFileFromFolder(url, WebFileDirectory)
            Case Else
                Return LoadStaticFileFromZip(url)
        End Select
    End Function

    Private Shared WebFilesZipArchive As ZipArchive = Nothing

    Private Function LoadStaticFileFromZip(ByVal url As String) As CEFRequestHandler

        Dim content As IO.Stream = Nothing

        ' The shared archive is read by one request at a time, because ZipArchive does not support
        ' concurrent reads of its entries.
        SyncLock WebFilesZipArchive
            ' The index page is always rebuilt; a missing clientvers.txt entry yields an empty
            ' string and thus the default client folder.
            If url = IndexFileName Then
                Dim clientversstring As String = ReadZipEntry(WebFilesZipArchive.GetEntry(ClientVersFile))
                Dim indexhtml As String = ReadZipEntry(WebFilesZipArchive.GetEntry(IndexFileName))
                content = TransformIndexHtml(clientversstring, indexhtml)

            Else
                Dim entry = WebFilesZipArchive.GetEntry(url)

                If entry IsNot Nothing Then
                    content = New MemoryStream

                    Using zipStream = entry.Open
                        zipStream.CopyTo(content)
                    End Using
                End If
            End If
        End SyncLock

        If content IsNot Nothing Then
            Return ToCefResourceHandler(url, content)

        Else
            Return ToCefResourceHandler(HttpStatusCode.NotFound)
        End If
    End Function

    Private Function LoadStaticFileFromMemory(ByVal url As String) As CEFRequestHandler

        Dim content As IO.Stream = Nothing

        If url = IndexFileName Then
            ' Unlike the zip and folder paths, both keys are required here: the indexer throws if
            ' either is absent, and the exception ends in the catch of GetResourceRequestHandler.
            Dim clientversstring As String = System.Text.Encoding.UTF8.GetString(WebFiles(ClientVersFile))
            Dim indexhtml As String = System.Text.Encoding.UTF8.GetString(WebFiles(IndexFileName))
            content = TransformIndexHtml(clientversstring, indexhtml)
        Else
            Dim filecontent As Byte() = Nothing
            If WebFiles.TryGetValue(url, filecontent) Then
                ' The stream wraps the cached array, so each request reads the shared bytes
                ' without copying them.
                content = New MemoryStream(filecontent)
            End If
        End If

        If content IsNot Nothing Then
            Return ToCefResourceHandler(url, content)
        Else
            Return ToCefResourceHandler(HttpStatusCode.NotFound)
        End If
    End Function

    Private Function LoadStaticFileFromFolder(ByVal url As String, ByVal folder As String) As CEFRequestHandler
        Dim filePath = Path.Combine(folder, url.Replace("/", "\"))
        ' The root gets exactly one trailing separator so the prefix check below does not accept a
        ' sibling folder such as web2 for the root web.
        Dim root = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar

        Dim content As IO.Stream = Nothing

        If url = IndexFileName Then
            Dim clientversstring As String = ""
            ' Here clientvers.txt is optional, while a missing index file makes ReadAllText throw.
            If File.Exists(Path.Combine(folder, ClientVersFile)) Then
                clientversstring = File.ReadAllText(Path.Combine(folder, ClientVersFile))
            End If

            Dim indexhtml As String = File.ReadAllText(Path.Combine(folder, IndexFileName), System.Text.Encoding.UTF8)
            content = TransformIndexHtml(clientversstring, indexhtml)

        Else
            ' The file must exist and its resolved full path must lie under the root, so a path
            ' like ../x.txt that resolves outside the folder gets 404.
            If File.Exists(filePath) AndAlso Path.GetFullPath(filePath).StartsWith(root) Then
                content = New MemoryStream(File.ReadAllBytes(filePath))
            End If
        End If

        If content IsNot Nothing Then
            Return ToCefResourceHandler(url, content)

        Else
            Return ToCefResourceHandler(HttpStatusCode.NotFound)
        End If
    End Function

    ''' <summary>
    ''' Returns an empty string for a Nothing entry, which is how a missing clientvers.txt reaches
    ''' TransformIndexHtml.
    ''' </summary>
    Private Function ReadZipEntry(ByVal entry As ZipArchiveEntry) As String

        Dim texte As String = ""

        If entry IsNot Nothing Then
            Using contentStream = entry.Open
                Using sr As New StreamReader(contentStream)
                    texte = sr.ReadToEnd
                End Using
            End Using
        End If

        Return texte
    End Function

    Private Function TransformIndexHtml(ByVal clientvers As String, ByVal indexhtml As String) As IO.Stream

        Dim clientfolder As String = "ContentUI5"

        If clientvers.Length > 0 Then
            clientfolder = "Client_" & clientvers
        End If

        Dim content = indexhtml.Replace("@clientfolder", clientfolder)
        Dim stream = New MemoryStream
        ' The writer is flushed but not disposed, because disposing it would also close the stream
        ' that is returned.
        Dim writer As New StreamWriter(stream)
        writer.Write(content)
        writer.Flush()

        Return stream
    End Function

    Private Function IsLocalization(ByVal url As String) As Boolean

        ' The marker needs a parent folder: with the leading slash already cut,
        ' ui/i18n/i18n_en.properties matches but a root-level i18n/i18n_en.properties does not.
        Return url.Contains(I18NFolderString) AndAlso url.EndsWith(PropertiesEnding)

    End Function

    Private Function HandleLocalization(ByVal url As String) As CEFRequestHandler
        Dim start = url.LastIndexOf(I18NFolderString) + I18NFolderString.Length
        ' Takes the suffix between the last marker and the last .properties, turns underscores
        ' into hyphens and drops leading hyphens: _de_AT becomes de-AT, and the base file
        ' i18n.properties gives an empty string.
        Dim fullLanguage = url.Substring(start, url.LastIndexOf(PropertiesEnding) - start).Replace("_", "-").TrimStart("-"c)


        ' Only the exact suffix en selects English; every other value, including en-US and the
        ' empty base suffix, falls back to de-AT.
        Dim language = "de-AT"
        If fullLanguage = "en" Then
            language = "en"
        End If

        Dim company = BLL.FMWebLayer.GetWebConfigProperty(m_ds, "RKVView_CompanyShortName", "")

        Dim tbl = BLL.FMWebLayer.GetAllLocalizations(m_ds, language, company)

        ' With a Nothing table the null-propagating count is Nothing, which If treats as False, so
        ' both a missing and an empty table give 404.
        If tbl?.Rows?.Count > 0 Then
            Dim content = New MemoryStream
            Dim writer As New StreamWriter(content)

            For Each row As DataRow In tbl.Rows
                ' One key=value line per row; a CRLF inside a value is written as the two
                ' characters \n so each entry stays on one line, while a lone LF is left
                ' unchanged.
                writer.WriteLine((row("ResourceKey") & "=" & row("ResourceValue")).replace(vbCrLf, "\n"))
            Next
            writer.Flush()
            ' The name only serves to pick the MIME type from its .txt extension.
            Return ToCefResourceHandler("file.txt", content)
        End If

        Return ToCefResourceHandler(HttpStatusCode.NotFound)
    End Function

    Private Function IsWebApi(ByVal url As String) As Boolean
        Return url.ToLower.StartsWith("api/")
    End Function

    ''' <summary>
    ''' Expects at least three segments, api/first/second; the second and third go to LoadApiMethod
    ''' and further segments are not read here. An unknown method, a Nothing post body or too few
    ''' segments give 404, while exceptions give 500 through GetErrorResponse.
    ''' </summary>
    Private Function HandleWebApi(ByVal request As IRequest, ByVal url As String) As CEFRequestHandler
        Dim ret As CEFRequestHandler = Nothing

        Dim parts = url.Split("/"c)
        If parts IsNot Nothing AndAlso parts.Length >= 3 Then
            Try
                ' Every method other than GET, such as PUT or DELETE, is handled as POST.
                Dim reqType = If(request.Method = "GET", BLL.WebApiBase.WebFunction.RequestTypes.GET, BLL.WebApiBase.WebFunction.RequestTypes.POST)
                Dim req As New BLL.WebApiBase.TORTERIOWebRequest(New Uri(request.Url), request.Headers, reqType)

                req.LoadApiMethod(parts(1), parts(2))

                If req.ApiMethod IsNot Nothing Then
                    Dim postbody As Dictionary(Of String, Object)
                    If reqType = BLL.WebApiBase.WebFunction.RequestTypes.POST Then
                        Dim ms As New MemoryStream
                        ' Byte elements and referenced files are joined in order into one body; a
                        ' request without post data yields an empty body, and other element kinds
                        ' are skipped.
                        For Each element As IPostDataElement In If(request.PostData?.Elements, New List(Of IPostDataElement))
                            If element.Type = PostDataElementType.Bytes Then
                                ms.Write(element.Bytes, 0, element.Bytes.Length)
                            ElseIf element.Type = PostDataElementType.File Then
                                Dim bytes = IO.File.ReadAllBytes(element.File)
                                ms.Write(bytes, 0, bytes.Length)
                            End If
                        Next
                        Dim content = New ByteArrayContent(ms.ToArray)

                        Dim contentType = request.GetHeaderByName("Content-Type")
                        ' The browser's Content-Type is attached to the body content passed to
                        ' GetPostBody; when the request has none, no header is added.
                        If Not String.IsNullOrEmpty(contentType) Then content.Headers.Add("Content-Type", contentType)
                        postbody = WebApi.WebApiRuntime.GetPostBody(req, content)

                    Else
                        postbody = New Dictionary(Of String, Object)
                    End If

                    If postbody IsNot Nothing Then
                        ' A fresh DefaultParamProvider per request hands the data source and
                        ' current user to the executed method.
                        Dim resp = WebApi.WebApiRuntime.ExecuteRequest(req, postbody, New DefaultParamProvider(m_ds))
                        ret = ToCefResourceHandler(resp)
                    End If
                End If
            Catch ex As Exception
                ret = GetErrorResponse(ex)
            End Try
        End If

        If ret Is Nothing Then
            Return ToCefResourceHandler(HttpStatusCode.NotFound)
        End If
        Return ret
    End Function


    ''' <summary>
    ''' Byte arrays are sent unchanged with application/octet-stream as the default type; any other
    ''' RawData defaults to JSON, is serialized only when the type is JSON, and otherwise must
    ''' convert to String through CStr. The status text is the enum member name.
    ''' </summary>
    Private Function ToCefResourceHandler(ByVal response As BLL.WebApiBase.TORTERIOWebResponse) As CEFRequestHandler
        Dim ret As New CefSharp.ResourceHandler("text/html", Nothing)
        ret.StatusCode = CType(response.Status, Integer)
        ret.StatusText = response.Status.ToString
        ret.AutoDisposeStream = True

        If TypeOf response.RawData Is Byte() Then
            ret.MimeType = response.MimeType
            If ret.MimeType Is Nothing Then ret.MimeType = "application/octet-stream"
            ret.Stream = New MemoryStream(CType(response.RawData, Byte()))
        Else
            ret.MimeType = response.MimeType
            If ret.MimeType Is Nothing Then ret.MimeType = BLL.WebApiBase.WebApiConst.JsonContentType.MediaType
            Dim encoding = BLL.WebApiBase.WebApiConst.UTF8Encoding
            Dim content As Object = response.RawData
            If ret.MimeType = BLL.WebApiBase.WebApiConst.JsonContentType.MediaType Then
                content = WebApi.ParameterParsing.Serialize(response.RawData)
            End If

            ret.Stream = New MemoryStream(encoding.GetBytes(CStr(content)))
        End If

        If response.Cookies.Count > 0 Then
            For Each c In response.Cookies.Values
                ' The cookie path is always written as /, whatever the response cookie holds.
                Dim cookie = c.Name & "=" & c.Value & "; Domain=" & c.Domain & "; Path=/"

                If c.Expires.HasValue Then
                    ' Nothing here means the default Date, so an Expires of DateTime.MinValue is
                    ' skipped; other values are written in UTC in RFC 1123 format.
                    If c.Expires.Value <> Nothing Then
                        cookie &= "; Expires=" & c.Expires.Value.ToUniversalTime.ToString("R")
                    End If
                End If
                ret.Headers.Add("Set-Cookie", cookie)
            Next
        End If

        If response.Headers.Count > 0 Then
            For Each head In response.Headers
                ret.Headers.Add(head.Key, head.Value)
            Next
        End If

        If response.ContentHeaders.Count > 0 Then
            For Each head In response.ContentHeaders
                ret.Headers.Add(head.Key, head.Value)
            Next
        End If

        Return New CEFRequestHandler(ret)
    End Function

    ''' <summary>
    ''' Used for static files and localization: the MIME type comes from the file name's extension,
    ''' the status is 200, and the stream is disposed once sent.
    ''' </summary>
    Private Function ToCefResourceHandler(ByVal filename As String, ByVal content As Stream) As CEFRequestHandler
        Dim ret As New CefSharp.ResourceHandler("text/html", Nothing)
        ret.MimeType = BLL.MimeTypeMappings.GetMimeForFile(filename)
        ret.StatusCode = CInt(HttpStatusCode.OK)
        ret.StatusText = "OK"
        ret.AutoDisposeStream = True
        ret.Stream = content
        Return New CEFRequestHandler(ret)
    End Function

    ''' <summary>
    ''' Status-only response without a body, used for every 404 in this class.
    ''' </summary>
    Private Function ToCefResourceHandler(ByVal status As HttpStatusCode) As CEFRequestHandler
        Dim ret As New CefSharp.ResourceHandler("text/html", Nothing)
        ret.StatusCode = CInt(status)
        ret.StatusText = status.ToString
        Return New CEFRequestHandler(ret)
    End Function


    ''' <summary>
    ''' Always answers 500 and unwraps only one level of InnerException for logging and output. The
    ''' body stays empty unless RKVView_DebugMode is set, in which case the exception is serialized
    ''' as JSON.
    ''' </summary>
    Private Function GetErrorResponse(ByVal ex As Exception) As CEFRequestHandler
        Dim ret As New ResourceHandler("text/html", Nothing)
        ret.StatusCode = CInt(HttpStatusCode.InternalServerError)
        ret.StatusText = HttpStatusCode.InternalServerError.ToString
        ret.AutoDisposeStream = True
        Dim cause = ex
        If ex.InnerException IsNot Nothing Then cause = ex.InnerException

        LogHandler.LogError(GetType(CEFResourceHandler), "Fehler in der WebApi", cause)

        If BLL.FMWebLayer.GetWebConfigBoolean(m_ds, "RKVView_DebugMode", False) Then
            ret.MimeType = BLL.WebApiBase.WebApiConst.JsonContentType.MediaType
            ret.Stream = New MemoryStream(BLL.WebApiBase.WebApiConst.UTF8Encoding.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(cause)))
        End If
        Return New CEFRequestHandler(ret)
    End Function
End Class
End Namespace
