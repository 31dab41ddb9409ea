' Stand-in for the desktop host's plan, selection, plug-in manager and version manager dialog
' (ISH.* and TORTERIO.* name the same host). A plan is the data file's ROOM rows with that Plan
' name; each room is one graph object.
Imports System.Windows.Forms
Imports ISH.BLL.Common
Imports ISH.ISH2DEngine
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISHCollections
Imports ISH.XMLStructure.XMLDocument
Imports Secure.Interface
Imports TORTERIO.XMLStructure

Namespace ISH.ISHCollections
    Public Class ISHHashArrayList
        Inherits ArrayList
    End Class
End Namespace

Namespace ISH.ISH2DEngine.ISHGraphObjects
    Public Class ISHGBase
        Public Property GewerkID As Integer
        Public Property RKVId As String
    End Class
End Namespace

Namespace ISH.ISH2DEngine
    Public Class ISHGraphDoc
        Public ReadOnly Objects As New List(Of ISHGBase)
        Friend ReadOnly Selection As New ISHHashArrayList

        ''' <summary>The selected objects in selection order; Nothing when nothing is selected.</summary>
        Public ReadOnly Property SelectedObjects As ISHHashArrayList
            Get
                Return If(Selection.Count = 0, Nothing, Selection)
            End Get
        End Property
    End Class
End Namespace

Namespace ISH.XMLStructure.XMLDocument
    Public Class XMLDoc
        Public Shared Property CurrentXMLDoc As XMLDoc
        Public ReadOnly Property Name As String
        Public ReadOnly Property GraphDoc As New ISHGraphDoc
        Friend ReadOnly Rooms As New List(Of DataRow)

        Public Sub New(ds As DataSet, name As String)
            Me.Name = name
            For Each row As DataRow In ds.Tables("ROOM").Rows
                If row("Plan").ToString = name Then
                    Rooms.Add(row)
                    GraphDoc.Objects.Add(New ISHGBase With {.GewerkID = CInt(row("GewerkID")), .RKVId = row("RKVId").ToString})
                End If
            Next
        End Sub
    End Class
End Namespace

Namespace ISH.BLL
    Public Class ObjectKeyProvider
        ''' <summary>The distinct floor ids of the plan's rooms.</summary>
        Public Shared Function GetFloorIds_FromROOMs_Arr(doc As XMLDoc) As String()
            Return doc.Rooms.Select(Function(r) r("FloorID").ToString).Distinct.ToArray
        End Function

        ''' <summary>The distinct property ids of the current plan's rooms; Nothing without a plan.</summary>
        Public Shared Function GetLiegIds_FromROOMs_Arr() As String()
            Return XMLDoc.CurrentXMLDoc?.Rooms.Select(Function(r) r("LiegID").ToString).Distinct.ToArray
        End Function
    End Class
End Namespace

Namespace TORTERIO.PlugInLib
    Public Class PlugInManager
        Public Shared ReadOnly Property Instance As New PlugInManager
        Public Property SecurityProvider As ISecurityProvider

        Public Event SelectedGraphElementsChanged(elements As ISHGBase())

        ''' <summary>Selects the current plan's objects with that RKV id, after deselecting the rest when told to.</summary>
        Public Sub SelectElement(elementName As String, rkvId As String, hid As String, acadhandle As String, deselect As Boolean)
            Dim doc = XMLDoc.CurrentXMLDoc
            If doc Is Nothing Then Return
            Dim selection = doc.GraphDoc.Selection
            If deselect Then selection.Clear()
            For Each element In doc.GraphDoc.Objects
                If element.RKVId = rkvId AndAlso Not selection.Contains(element) Then selection.Add(element)
            Next
            RaiseEvent SelectedGraphElementsChanged(selection.Cast(Of ISHGBase).ToArray)
        End Sub
    End Class
End Namespace

Namespace ISH.PlugInLib
    Public Class PlugInManager
        Inherits TORTERIO.PlugInLib.PlugInManager
    End Class
End Namespace

Namespace ISH.BLL.Common
    Public Interface IFMVersionView
        Property AllowNew As Boolean
        Property AllowDelete As Boolean
        Property AllowCopy As Boolean
        Property AllowBestand As Boolean
        Property AllowEdit As Boolean
        Property BerIdSelectable As Boolean
        Property RKVIdSelectable As Boolean
    End Interface

    Public Class FMVersionView
        Implements IFMVersionView

        Public Property AllowNew As Boolean Implements IFMVersionView.AllowNew
        Public Property AllowDelete As Boolean Implements IFMVersionView.AllowDelete
        Public Property AllowCopy As Boolean Implements IFMVersionView.AllowCopy
        Public Property AllowBestand As Boolean Implements IFMVersionView.AllowBestand
        Public Property AllowEdit As Boolean Implements IFMVersionView.AllowEdit
        Public Property BerIdSelectable As Boolean Implements IFMVersionView.BerIdSelectable
        Public Property RKVIdSelectable As Boolean Implements IFMVersionView.RKVIdSelectable
    End Class

    ''' <summary>The version manager dialog: shows the rights of its view; Escape or OK closes it.</summary>
    Public Class FVersionAdmin
        Inherits Form

        Public ReadOnly Property VersionAdmin As IFMVersionView = New FMVersionView

        Public Sub New(ds As TORTERIODataSource, bereichID As Integer, liegId As String, userId As Integer, bereichIds As Integer())
            Text = $"Versionen: Bereich {bereichID}, Liegenschaft {liegId}, Benutzer {userId}"
            Dim grid As New PropertyGrid With {.Dock = DockStyle.Fill}
            Dim ok As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
            Controls.AddRange({grid, ok})
            CancelButton = ok
            AddHandler Load, Sub() grid.SelectedObject = VersionAdmin
        End Sub
    End Class
End Namespace
