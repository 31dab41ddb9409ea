Imports System.IO.Compression
Imports System.Net
Imports TORTERIO
Imports TORTERIO.BLL.WebApiBase

' Tests share the host's static state (web file mode, current plan, console): run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The example host, started once per test process in zip mode, and the test's own helpers.</summary>
Friend Module TestHost
    Public ReadOnly ExampleDir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "example"))
    Public ReadOnly ZipPackage As String = MakeZip()
    Private Started As Boolean

    Private Function MakeZip() As String
        Dim file = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString & ".zip")
        ZipFile.CreateFromDirectory(Path.Combine(ExampleDir, "webmodule"), file)
        Return file
    End Function

    Public Sub StartHost()
        If Started Then Return
        PropertyService.Set("RKVView.WebModule.ZipFile", ZipPackage)
        Start(Path.Combine(ExampleDir, "hostdata.xml"))
        WebApiRegistry.RegisterAssembly(GetType(TestApi).Assembly)
        Started = True
    End Sub

    Public Sub SetConfig(key As String, value As String)
        For Each row As DataRow In DataSource.Tables("WebConfig").Rows
            If row("Key").ToString = key Then row("Value") = value
        Next
    End Sub

    ''' <summary>What the example host prints for these command lines.</summary>
    Public Function Output(ParamArray lines As String()) As String
        Dim original = Console.Out
        Dim writer As New StringWriter
        Console.SetOut(writer)
        Try
            For Each line In lines
                Run(line)
            Next
        Finally
            Console.SetOut(original)
        End Try
        Return writer.ToString
    End Function
End Module

''' <summary>A web API of the test's own, for the conversion of bytes, cookies, headers and text.</summary>
Public Class TestApi
    <WebFunction>
    Public Shared Function Download() As TORTERIOWebResponse
        Dim response As New TORTERIOWebResponse With {.RawData = New Byte() {1, 2, 255}}
        response.Cookies("session") = New TORTERIOWebCookie With {.Name = "session", .Value = "abc", .Domain = "rkvview", .Expires = New Date(2030, 1, 2, 3, 4, 5, DateTimeKind.Utc)}
        response.Cookies("plain") = New TORTERIOWebCookie With {.Name = "plain", .Value = "1", .Domain = "rkvview"}
        response.Headers("X-Version") = "9"
        response.ContentHeaders("Content-Disposition") = "attachment"
        Return response
    End Function

    <WebFunction>
    Public Shared Function Text() As TORTERIOWebResponse
        Return New TORTERIOWebResponse With {.RawData = "plain text", .MimeType = "text/plain", .Status = HttpStatusCode.Accepted}
    End Function
End Class
