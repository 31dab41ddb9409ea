Namespace JavaScripts
Public Class PictureMarker
    'PictureMarker
    Public Const exportSVG As String = "exportSVG();"
    ''' <summary>
    ''' Single-placeholder templates; {0} is replaced by the value supplied when the string is
    ''' formatted.
    ''' </summary>
    Public Const setBrushColor As String = "setBrushColor({0});"
    Public Const setBrushWidth As String = "setBrushWidth({0});"
End Class
End Namespace
