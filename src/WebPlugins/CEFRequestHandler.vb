Imports CefSharp

Namespace WebPlugins
''' <summary>
''' Hands the browser the resource handler that CEFResourceHandler built for one request.
''' </summary>
Public Class CEFRequestHandler
    Inherits CefSharp.Handler.ResourceRequestHandler

    Private m_ResourceHandler As IResourceHandler

    Public Sub New(ByVal resourceHandler As IResourceHandler)
        m_ResourceHandler = resourceHandler
    End Sub

    Protected Overrides Function GetResourceHandler(ByVal chromiumWebBrowser As IWebBrowser, ByVal browser As IBrowser, ByVal frame As IFrame, ByVal request As IRequest) As IResourceHandler
        Return m_ResourceHandler
    End Function
End Class
End Namespace
