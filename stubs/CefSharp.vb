' Stand-in for the CefSharp managed API (not served by the package registry; its browser core is
' Windows-only): the members this library calls, with CefSharp's signatures, plus the plain request
' classes a browser would build. No browser runs here: the caller plays the browser.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Threading.Tasks

Namespace CefSharp
    Public Interface IWebBrowser
    End Interface

    Public Interface IBrowser
    End Interface

    Public Interface IFrame
    End Interface

    Public Enum PostDataElementType
        Empty
        Bytes
        File
    End Enum

    Public Interface IPostDataElement
        ReadOnly Property Type As PostDataElementType
        ReadOnly Property Bytes As Byte()
        ReadOnly Property File As String
    End Interface

    Public Interface IPostData
        ReadOnly Property Elements As IList(Of IPostDataElement)
    End Interface

    Public Interface IRequest
        ReadOnly Property Url As String
        ReadOnly Property Method As String
        ReadOnly Property Headers As NameValueCollection
        ReadOnly Property PostData As IPostData
        Function GetHeaderByName(name As String) As String
    End Interface

    ''' <summary>
    ''' Empty here; in CefSharp the browser reads the response through the handler's Open,
    ''' GetResponseHeaders and Read.
    ''' </summary>
    Public Interface IResourceHandler
    End Interface

    Public Interface IResourceRequestHandler
        Function GetResourceHandler(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest) As IResourceHandler
    End Interface

    Public Interface IResourceRequestHandlerFactory
        ReadOnly Property HasHandlers As Boolean
        Function GetResourceRequestHandler(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest, isNavigation As Boolean, isDownload As Boolean, requestInitiator As String, ByRef disableDefaultHandling As Boolean) As IResourceRequestHandler
    End Interface

    Public Interface IJavascriptCallback
        ''' <summary>
        ''' Returns a plain Task here; CefSharp's ExecuteAsync returns Task(Of JavascriptResponse)
        ''' carrying the page's result.
        ''' </summary>
        Function ExecuteAsync(ParamArray parms As Object()) As Task
    End Interface

    ''' <summary>The response the browser reads: status, MIME type, headers and a stream read from position 0.</summary>
    Public Class ResourceHandler
        Implements IResourceHandler

        Public Property StatusCode As Integer = 200
        Public Property StatusText As String = "OK"
        Public Property MimeType As String
        Public Property Stream As Stream
        Public Property AutoDisposeStream As Boolean
        Public Property Headers As New NameValueCollection

        Public Sub New(mimeType As String, stream As Stream)
            Me.MimeType = mimeType
            Me.Stream = stream
        End Sub
    End Class

    Public Class PostDataElement
        Implements IPostDataElement

        Public Property Type As PostDataElementType Implements IPostDataElement.Type
        Public Property Bytes As Byte() Implements IPostDataElement.Bytes
        Public Property File As String Implements IPostDataElement.File
    End Class

    Public Class PostData
        Implements IPostData

        Public ReadOnly Property Elements As IList(Of IPostDataElement) = New List(Of IPostDataElement) Implements IPostData.Elements
    End Class

    Public Class Request
        Implements IRequest

        Public Property Url As String Implements IRequest.Url
        Public Property Method As String = "GET" Implements IRequest.Method
        ''' <summary>
        ''' Editing this collection changes the request here; in CefSharp such edits are lost unless
        ''' a new collection is assigned.
        ''' </summary>
        Public ReadOnly Property Headers As New NameValueCollection Implements IRequest.Headers
        Public Property PostData As IPostData Implements IRequest.PostData

        Public Function GetHeaderByName(name As String) As String Implements IRequest.GetHeaderByName
            Return Headers(name)
        End Function
    End Class
End Namespace

Namespace CefSharp.Handler
    Public Class ResourceRequestHandler
        Implements IResourceRequestHandler

        Protected Overridable Function GetResourceHandler(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, request As IRequest) As IResourceHandler Implements IResourceRequestHandler.GetResourceHandler
            Return Nothing
        End Function
    End Class
End Namespace
