Namespace JavaScripts
Public Class Pannellum360
    ''' <summary>
    ''' JavaScript call templates with composite-format placeholders; addHotspot needs seven
    ''' arguments, numbered {0} to {6}.
    ''' </summary>
    Public Const setViewAngles As String = "setViewAngles({0},{1});"
    Public Const openFoto As String = "openFoto({0},{1},{2});"
    Public Const addHotspot As String = "addHotspot({0},{1},{2},{3},{4},{5},{6});"
    Public Const removeHotspots As String = "removeHotspots();"
    Public Const addElementStyles As String = "addElementStyles({0},{1});"
End Class
End Namespace
