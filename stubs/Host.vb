' Stand-in for the desktop host's data source, settings, log and business layer (TORTERIO.* and
' ISH.* name the same host). The data source is a DataSet read from a host data file; the business
' layer functions read it. The FMWebLayer functions are the host's web API, marked as web functions.
Imports System.Web
Imports TORTERIO.BLL.WebApiBase
Imports TORTERIO.XMLStructure

Namespace TORTERIO.XMLStructure
    Public Class TORTERIODataSource
        Inherits DataSet

        Public Sub New(xmlFile As String)
            ReadXml(xmlFile)
        End Sub
    End Class
End Namespace

Namespace ISH.XMLStructure
    Public Class ISHDataSource
        Inherits TORTERIODataSource

        Public Sub New(xmlFile As String)
            MyBase.New(xmlFile)
        End Sub
    End Class
End Namespace

Namespace TORTERIO
    ''' <summary>The host's settings, by key; Nothing for a key never set.</summary>
    Public Class PropertyService
        Private Shared ReadOnly Values As New Dictionary(Of String, String)

        Public Shared Function [Get](key As String) As String
            Dim value As String = Nothing
            Values.TryGetValue(key, value)
            Return value
        End Function

        Public Shared Sub [Set](key As String, value As String)
            Values(key) = value
        End Sub
    End Class

    Public Class LogHandler
        Public Shared Sub LogError(source As Type, message As String, ex As Exception)
            Console.Error.WriteLine(source.Name & ": " & message & " " & ex?.ToString)
        End Sub
    End Class
End Namespace

Namespace TORTERIO.BLL
    Public Class FMWebLayer
        <WebFunction>
        Public Shared Function GetWebConfigProperty(ds As TORTERIODataSource, key As String, Optional defaultValue As String = "") As String
            For Each row As DataRow In ds.Tables("WebConfig").Rows
                If row("Key").ToString = key Then Return row("Value").ToString
            Next
            Return defaultValue
        End Function

        <WebFunction>
        Public Shared Function GetWebConfigBoolean(ds As TORTERIODataSource, key As String, Optional defaultValue As Boolean = False) As Boolean
            Return CBool(GetWebConfigProperty(ds, key, defaultValue.ToString))
        End Function

        ''' <summary>The ResourceKey/ResourceValue rows of one language and company.</summary>
        <WebFunction>
        Public Shared Function GetAllLocalizations(ds As TORTERIODataSource, language As String, company As String) As DataTable
            Dim result As New DataTable("Localization")
            result.Columns.Add("ResourceKey")
            result.Columns.Add("ResourceValue")
            For Each row As DataRow In ds.Tables("Localization").Rows
                If row("Language").ToString = language AndAlso row("Company").ToString = company Then
                    result.Rows.Add(row("ResourceKey"), row("ResourceValue"))
                End If
            Next
            Return result
        End Function
    End Class

    Public Class WebServerInteractions
        Public Shared Property Version As Version
        Public Shared Property WebServerPath As String
    End Class

    Public Class MimeTypeMappings
        Public Shared Function GetMimeForFile(fileName As String) As String
            Return MimeMapping.GetMimeMapping(fileName)
        End Function
    End Class
End Namespace

Namespace TORTERIO.Baudokumentation.Core
    Public Class Web
        ''' <summary>The signed-in user, as the runtime hands it in.</summary>
        <WebFunction>
        Public Shared Function GetCurrentUser(user As RKVViewWebUser) As RKVViewWebUser
            Return user
        End Function
    End Class
End Namespace
