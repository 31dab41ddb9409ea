Imports WebPlugInLib.WebPlugIns
''' <summary>
''' Plain data holder: both properties only store and return their backing fields without checks, so
''' an unset GewerkId stays 0 and RkvId stays Nothing.
''' </summary>
Public Class ISHGBaseProxy
    'Darstellung von ISHG in Web
    Private _GewerkId As Integer
    Private _RkvId As String

    Public Property GewerkId() As Integer
        Get
            Return _GewerkId
        End Get
        Set(ByVal Value As Integer)
            _GewerkId = Value
        End Set
    End Property

    Public Property RkvId() As String
        Get
            Return _RkvId
        End Get
        Set(ByVal Value As String)
            _RkvId = Value
        End Set
    End Property


End Class
