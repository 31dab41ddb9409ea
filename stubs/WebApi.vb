' Stand-in for the desktop host's web API runtime: registered assemblies, the WebFunction marker,
' request and response types, and the runtime that finds a marked method, fills its parameters
' (default parameters by type, the rest by name from the JSON body and the query) and invokes it.
Imports System.Collections.Specialized
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Reflection
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.WebApiBase
    Public Interface IDefaultParameterProvider
        Function GetDataSource() As TORTERIODataSource
        Function GetUser() As RKVViewWebUser
        Function GetSecurity() As Secure.Interface.ISecurityProvider
        Function GetDoxInfrastructureContainer() As Secure.Interface.IDoxInfrastructureContainer
    End Interface

    Public Class RKVViewWebUser
        Public Property ID As Integer
        Public Property User As String
        Public Property Name As String
        Public Property PNR As String
        Public Property DSTNRZK As String
        Public Property EMail As String
        Public Property Organisation As String
        Public Property Benutzerhandbuch As String
        Public Property RZ As String
        Public Property ixFMS As String
        Public Property Tip As String
        Public Property LastLogin As Date
        Public Property Group As String
        Public Property Page As String
        Public Property Commands As String
        Public Property Password As String
        Public Property MandantId As Integer
    End Class

    Public Class WebApiRegistry
        Public Shared Property HasRegistered As Boolean
        Friend Shared ReadOnly Assemblies As New List(Of Assembly)

        Public Shared Sub RegisterAssembly(asm As Assembly)
            If Not Assemblies.Contains(asm) Then Assemblies.Add(asm)
        End Sub
    End Class

    ''' <summary>Marks a method that the page may call as api/&lt;class&gt;/&lt;method&gt;.</summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public Class WebFunction
        Inherits Attribute

        Public Enum RequestTypes
            [GET]
            POST
        End Enum
    End Class

    Public Class TORTERIOWebRequest
        Public ReadOnly Property Uri As Uri
        Public Property ApiMethod As MethodInfo

        Public Sub New(uri As Uri, headers As NameValueCollection, requestType As WebFunction.RequestTypes)
            Me.Uri = uri
        End Sub

        ''' <summary>Finds the marked method of that name in a registered class of that name; Nothing when there is none.</summary>
        Public Sub LoadApiMethod(className As String, methodName As String)
            ApiMethod = (From asm In WebApiRegistry.Assemblies From t In asm.GetTypes
                         Where String.Equals(t.Name, className, StringComparison.OrdinalIgnoreCase)
                         From m In t.GetMethods
                         Where String.Equals(m.Name, methodName, StringComparison.OrdinalIgnoreCase) AndAlso m.IsDefined(GetType(WebFunction), False)
                         Select m).FirstOrDefault
        End Sub
    End Class

    Public Class TORTERIOWebCookie
        Public Property Name As String
        Public Property Value As String
        Public Property Domain As String
        Public Property Expires As Date?
    End Class

    Public Class TORTERIOWebResponse
        Public Property Status As HttpStatusCode = HttpStatusCode.OK
        Public Property RawData As Object
        Public Property MimeType As String
        Public Property Cookies As New Dictionary(Of String, TORTERIOWebCookie)
        Public Property Headers As New Dictionary(Of String, String)
        Public Property ContentHeaders As New Dictionary(Of String, String)
    End Class

    Public Class WebApiConst
        Public Shared ReadOnly JsonContentType As New MediaTypeHeaderValue("application/json")
        Public Shared ReadOnly UTF8Encoding As Encoding = New UTF8Encoding(False)
    End Class
End Namespace

Namespace TORTERIO.WebApi
    Public Class WebApiRuntime
        ''' <summary>The JSON object of a request body; an empty body gives no values.</summary>
        Public Shared Function GetPostBody(req As TORTERIOWebRequest, content As HttpContent) As Dictionary(Of String, Object)
            Dim text = content.ReadAsStringAsync.Result
            If String.IsNullOrWhiteSpace(text) Then Return New Dictionary(Of String, Object)
            Return JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(text)
        End Function

        Public Shared Function ExecuteRequest(req As TORTERIOWebRequest, postbody As Dictionary(Of String, Object), provider As IDefaultParameterProvider) As TORTERIOWebResponse
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim query = HttpUtility.ParseQueryString(req.Uri.Query)
            For Each key As String In query
                If key IsNot Nothing Then values(key) = query(key)
            Next
            For Each kvp In postbody
                values(kvp.Key) = kvp.Value
            Next

            Dim method = req.ApiMethod
            Dim args = method.GetParameters.Select(Function(p) Argument(p, values, provider)).ToArray
            Dim result = method.Invoke(If(method.IsStatic, Nothing, Activator.CreateInstance(method.DeclaringType)), args)
            If TypeOf result Is TORTERIOWebResponse Then Return CType(result, TORTERIOWebResponse)
            Return New TORTERIOWebResponse With {.RawData = result}
        End Function

        Private Shared Function Argument(p As ParameterInfo, values As Dictionary(Of String, Object), provider As IDefaultParameterProvider) As Object
            Dim t = p.ParameterType
            If t Is GetType(TORTERIODataSource) Then Return provider.GetDataSource
            If t Is GetType(RKVViewWebUser) Then Return provider.GetUser
            If t Is GetType(Secure.Interface.ISecurityProvider) Then Return provider.GetSecurity
            If t Is GetType(Secure.Interface.IDoxInfrastructureContainer) Then Return provider.GetDoxInfrastructureContainer

            Dim value As Object = Nothing
            If Not values.TryGetValue(p.Name, value) Then Return If(p.IsOptional, p.DefaultValue, Nothing)
            If value Is Nothing Then Return Nothing
            Return JToken.FromObject(value).ToObject(t)
        End Function
    End Class

    Public Class ParameterParsing
        Public Shared Function Serialize(value As Object) As String
            Return JsonConvert.SerializeObject(value)
        End Function
    End Class
End Namespace
