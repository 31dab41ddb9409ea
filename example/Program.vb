' The host's part, for trying the library: loads a host data file into the stand-in host, creates
' the web module's resource handler and the desktop bridge, and reads commands from standard input
' (see README): GET/POST as the browser, open as the host, a bridge method as the page.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports CefSharp
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Linq
Imports TORTERIO
Imports TORTERIO.PlugInLib
Imports WebPlugInLib
Imports WebPlugInLib.WebPlugins

Public Module Program
    Public Const BaseUrl As String = "http://rkvview/"
    Public DataSource As ISHDataSource
    Public Handler As CEFResourceHandler
    Public Bridge As RkvDesktopBridge
    Private ReadOnly Json As JsonSerializer = JsonSerializer.Create(New JsonSerializerSettings With {.Converters = {New ExpandoObjectConverter}})

    ''' <summary>RkvViewHost DATAFILE [--zip FILE] [--folder DIR]</summary>
    Public Sub Main(args As String())
        ' The host keeps full paths (under Mono a relative one does not take the backslashes the library adds).
        For i = 1 To args.Length - 2 Step 2
            If args(i) = "--zip" Then PropertyService.Set("RKVView.WebModule.ZipFile", Path.GetFullPath(args(i + 1)))
            If args(i) = "--folder" Then PropertyService.Set("RKVView.WebModule.Folder", Path.GetFullPath(args(i + 1)))
        Next
        Start(args(0))
        Dim line = Console.ReadLine
        Do While line IsNot Nothing
            Try
                Run(line)
            Catch ex As Exception
                Console.WriteLine("error: " & If(ex.InnerException, ex).Message)
            End Try
            line = Console.ReadLine
        Loop
    End Sub

    ''' <summary>What the host does at start: data source, sign-in, resource handler, bridge and its connections.</summary>
    Public Sub Start(dataFile As String)
        DataSource = New ISHDataSource(dataFile)
        PlugInManager.Instance.SecurityProvider = New Secure.SecurityProvider(DataSource)
        Handler = New CEFResourceHandler(DataSource, BaseUrl)
        Bridge = New RkvDesktopBridge(DataSource)
        AddHandler Bridge.OnShowReports, Sub(sender, e) Console.WriteLine("OnShowReports " & JsonConvert.SerializeObject(e))
        AddHandler Bridge.OnShowModuleDialog, Sub(sender, e) Console.WriteLine("OnShowModuleDialog " & JsonConvert.SerializeObject(e))
        Dim lock As New Form With {.Text = "RkvViewHost"}
        Dim lockHandle = lock.Handle ' created now, so that Invoke reaches this thread
        Bridge.VersionsverwaltungWindowLock = lock
        AddHandler PlugInManager.Instance.SelectedGraphElementsChanged, AddressOf Bridge.SelectedGraphElementsChanged
    End Sub

    Public Sub Run(line As String)
        Dim parts = line.Trim.Split({" "c}, 2)
        Dim rest = If(parts.Length > 1, parts(1).Trim, "")
        Select Case parts(0)
            Case ""
            Case "GET", "POST"
                Dim urlAndBody = rest.Split({" "c}, 2)
                PrintResponse(Browse(parts(0), urlAndBody(0), If(urlAndBody.Length > 1, urlAndBody(1), "")))
            Case "open"
                Dim doc As New XMLDoc(DataSource, rest)
                XMLDoc.CurrentXMLDoc = doc
                Console.WriteLine($"opened {doc.Name}: {doc.GraphDoc.Objects.Count} rooms")
                Bridge.XmlDocChanged(doc)
            Case "extract"
                CEFResourceHandler.ExtractZipFileToDirectory(rest)
                Console.WriteLine("extracted " & rest)
            Case "loadram"
                CEFResourceHandler.LoadZippedFilesIntoRam(rest)
                Console.WriteLine("loaded " & rest)
            Case Else
                Console.WriteLine(JsonConvert.SerializeObject(CallBridge(parts(0), rest)))
        End Select
    End Sub

    ''' <summary>As the browser: asks the factory for the request's handler and returns its resource handler; Nothing means default handling.</summary>
    Public Function Browse(method As String, url As String, Optional body As String = "") As ResourceHandler
        Dim request As New Request With {.Url = url, .Method = method}
        If method = "POST" AndAlso body <> "" Then ' a POST without a body has no post data, as in the browser
            request.Headers("Content-Type") = "application/json"
            request.PostData = New PostData
            request.PostData.Elements.Add(New PostDataElement With {.Type = PostDataElementType.Bytes, .Bytes = Encoding.UTF8.GetBytes(body)})
        End If
        Dim disableDefaultHandling As Boolean
        Dim requestHandler = Handler.GetResourceRequestHandler(Nothing, Nothing, Nothing, request, True, False, Nothing, disableDefaultHandling)
        Return CType(requestHandler?.GetResourceHandler(Nothing, Nothing, Nothing, request), ResourceHandler)
    End Function

    Public Function Body(response As ResourceHandler) As String
        If response.Stream Is Nothing Then Return ""
        response.Stream.Position = 0
        Return New StreamReader(response.Stream).ReadToEnd
    End Function

    Private Sub PrintResponse(response As ResourceHandler)
        If response Is Nothing Then
            Console.WriteLine("default handling")
            Return
        End If
        Console.WriteLine($"{response.StatusCode} {response.StatusText} {response.MimeType}")
        For Each key As String In response.Headers
            For Each value In response.Headers.GetValues(key)
                Console.WriteLine($"{key}: {value}")
            Next
        Next
        Console.WriteLine(Body(response))
    End Sub

    ''' <summary>As the page: calls a bridge method with a JSON array of arguments; a callback parameter prints what it receives.</summary>
    Public Function CallBridge(name As String, jsonArgs As String) As Object
        Dim method = GetType(RkvDesktopBridge).GetMethod(name)
        If method Is Nothing Then Throw New MissingMethodException("RkvDesktopBridge", name)
        Dim values = If(jsonArgs = "", New JArray, JArray.Parse(jsonArgs))
        Dim args = method.GetParameters.Select(Function(p) ToArgument(p, If(p.Position < values.Count, values(p.Position), Nothing))).ToArray
        Return method.Invoke(Bridge, args)
    End Function

    Private Function ToArgument(p As ParameterInfo, value As JToken) As Object
        If p.ParameterType Is GetType(IJavascriptCallback) Then Return New PrintingCallback(p.Member.Name)
        If value Is Nothing Then Return If(p.IsOptional, p.DefaultValue, Nothing)
        Return value.ToObject(p.ParameterType, Json)
    End Function

    Private Class PrintingCallback
        Implements IJavascriptCallback

        Private ReadOnly m_Name As String

        Public Sub New(name As String)
            m_Name = name
        End Sub

        Public Function ExecuteAsync(ParamArray parms As Object()) As Task Implements IJavascriptCallback.ExecuteAsync
            Console.WriteLine($"{m_Name} {JsonConvert.SerializeObject(parms)}")
            Return Task.CompletedTask
        End Function
    End Class
End Module
