Imports System.Dynamic
Imports System.Windows.Forms
Imports ISH.BLL.Common
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.XMLStructure.XMLDocument
Imports WebPlugInLib.JavaScripts

Public Class BridgeTests
    ''' <summary>
    ''' StartHost does the host setup only on the first call in the process, guarded by TestHost's
    ''' Started flag, so every test class can call it from its constructor even though xUnit builds
    ''' a new instance for each test.
    ''' </summary>
    Public Sub New()
        StartHost()
    End Sub

    <Fact>
    Public Sub DocumentChangesPushedOnceACallbackIsRegistered()
        ' This bridge has no callback registered when it gets a document change and a selection
        ' change. The assertion only looks for what is printed after setXmlDocChangedCallback and
        ' open EG, so these two calls are just expected not to throw.
        Dim unregistered As New RkvDesktopBridge(DataSource)
        unregistered.XmlDocChanged(New XMLDoc(DataSource, "EG"))
        unregistered.SelectedGraphElementsChanged({New ISHGBase})
        ' Output runs the command lines in order and returns the captured console text. The
        ' callback is registered before EG is opened, so the push carries the document's name and
        ' its two floor ids.
        Assert.Contains("setXmlDocChangedCallback [{""Name"":""EG"",""FloorIds"":[""F0"",""F0M""]}]", Output("setXmlDocChangedCallback", "open EG"))
    End Sub

    <Fact>
    Public Sub SelectionChangesPushedInOrder()
        ' The first selectElement starts from an empty selection. The second passes false, so
        ' R-001 is added to the selection instead of replacing it.
        Dim printed = Output("open EG", "setSelectedGraphElementsChangedCallback", "selectElement [""room"",""R-002"",""h"",""a"",null]", "selectElement [""room"",""R-001"",""h"",""a"",false]")
        Assert.Contains("setSelectedGraphElementsChangedCallback [[{""GewerkId"":2,""RkvId"":""R-002""},{""GewerkId"":5,""RkvId"":""R-002""}]]", printed)
        ' Room R-002 yields two elements, GewerkIds 2 and 5, and R-001 yields one. The second push
        ' therefore lists both R-002 entries first and R-001 last, which keeps the order of
        ' selection.
        Assert.Contains("setSelectedGraphElementsChangedCallback [[{""GewerkId"":2,""RkvId"":""R-002""},{""GewerkId"":5,""RkvId"":""R-002""},{""GewerkId"":1,""RkvId"":""R-001""}]]", printed)
    End Sub

    <Fact>
    Public Sub ShowReportsRaisesEventWithMinusOneForOmittedIds()
        ' When only the id list is given, the event reports -1 for both VersionID and SecondaryID.
        ' The next line passes 3 and 9 as the second and third arguments.
        Assert.Contains("OnShowReports {""SelectedIDs"":[""R-001""],""VersionID"":-1,""SecondaryID"":-1}", Output("showReports [[""R-001""]]"))
        Assert.Contains("OnShowReports {""SelectedIDs"":[""R-001"",""R-002""],""VersionID"":3,""SecondaryID"":9}", Output("showReports [[""R-001"",""R-002""],3,9]"))
    End Sub

    <Fact>
    Public Sub ShowModuleDialogPassesDataAndKeepsReloadOnceAsked()
        Dim bridge As New RkvDesktopBridge(DataSource)
        Dim received As RkvDesktopBridge.ModuleDialogEventArgs = Nothing
        AddHandler bridge.OnShowModuleDialog, Sub(sender, e) e.ShouldReload = e.DialogName = "reload"
        AddHandler bridge.OnShowModuleDialog, Sub(sender, e)
                                                  e.ShouldReload = False
                                                  received = e
                                              End Sub
        Dim data As Object = New ExpandoObject
        data.room = "R-001"
        data.area = 12.5
        Assert.True(bridge.showModuleDialog("reload", data))
        Assert.Equal({"room", "area"}, received.Data.Keys)
        Assert.Equal(12.5, received.Data("area"))
        ' Without data, Data arrives as Nothing. "view" is not asked to reload, so the call
        ' returns False.
        Assert.False(bridge.showModuleDialog("view"))
        Assert.Null(received.Data)
    End Sub

    <Fact>
    Public Sub ShowVersionsverwaltungWithRightsOfTheAreaPolicies()
        Dim bridge As New RkvDesktopBridge(DataSource)
        ' Before a lock form is assigned and before EG is opened in this test, the call is
        ' expected to return False.
        Assert.False(bridge.showVersionsverwaltung(3))
        Dim lock As New Form
        ' Reading Handle creates the form's native window, even though the lock form is never
        ' shown.
        Dim lockHandle = lock.Handle
        bridge.VersionsverwaltungWindowLock = lock
        Dim shown As New List(Of Form)
        ' Ticks are dispatched by this thread's message loop. Each tick records and closes every
        ' open FVersionAdmin or form titled "Versionen...", so the calls below get a dialog to
        ' inspect and can return.
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    ' ToArray copies the matches first, because closing a form
                                    ' changes Application.OpenForms while it is being enumerated.
                                    For Each dialog In Application.OpenForms.Cast(Of Form).Where(Function(f) TypeOf f Is FVersionAdmin OrElse f.Text = "Versionen...").ToArray
                                        shown.Add(dialog)
                                        dialog.Close()
                                    Next
                                End Sub
        closer.Start()
        Try
            Run("open EG")
            Dim rights As New List(Of String)
            ' The joined flags are AllowNew, AllowDelete, AllowCopy, AllowBestand, AllowEdit,
            ' BerIdSelectable and RKVIdSelectable. Area 3 allows everything except Bestand and
            ' RKVId, area 4 adds Bestand, and areas 5 and 6 leave only BerIdSelectable.
            For Each area In {3, 4, 5, 6}
                Assert.True(bridge.showVersionsverwaltung(area))
                Dim view = CType(shown.Last, FVersionAdmin).VersionAdmin
                rights.Add(String.Join(",", view.AllowNew, view.AllowDelete, view.AllowCopy, view.AllowBestand, view.AllowEdit, view.BerIdSelectable, view.RKVIdSelectable))
            Next
            Assert.Equal({"True,True,True,False,True,True,False", "True,True,True,True,True,True,False",
                          "False,False,False,False,False,True,False", "False,False,False,False,False,True,False"}, rights)
            ' With OG open the call returns False, but a form titled "Versionen..." is still shown
            ' and closed, so the last recorded form is not an FVersionAdmin.
            Run("open OG")
            Assert.False(bridge.showVersionsverwaltung(3))
            Assert.Equal("Versionen...", shown.Last.Text)
        Finally
            ' Disposing the timer stops it, so no tick closes forms in later tests.
            closer.Dispose()
            lock.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub SelectElementDeselectsTheRestUnlessTold()
        ' R-002 is selected with true, then R-001 with the flag omitted. The output ends with
        ' R-001 alone, so omitting the flag drops the rest of the selection.
        Dim printed = Output("open EG", "selectElement [""room"",""R-002"",""h"",""a"",true]", "selectElement [""room"",""R-001"",""h"",""a""]", "getSelectedElement")
        Assert.EndsWith("[{""GewerkId"":1,""RkvId"":""R-001""}]" & Environment.NewLine, printed)
        ' Passing false keeps R-001 and appends R-002's two elements, which gives three RkvIds.
        Run("selectElement [""room"",""R-002"",""h"",""a"",false]")
        Assert.Equal({"R-001", "R-002", "R-002"}, Bridge.getSelectedElement.Select(Function(e) e.RkvId))
    End Sub

    <Fact>
    Public Sub SelectedElementAndDocumentOrNothing()
        Run("open EG")
        ' With a document open but nothing selected, the getter returns Nothing rather than an
        ' empty list.
        Assert.Null(Bridge.getSelectedElement)
        Run("selectElement [""room"",""R-001"",""h"",""a""]")
        Assert.Equal(1, Bridge.getSelectedElement.Single.GewerkId)
        Assert.Equal({"F0", "F0M"}, Bridge.getSelectedXMLDoc.FloorIds)
        ' Once the current document is cleared, both getters return Nothing, even though an
        ' element was selected.
        XMLDoc.CurrentXMLDoc = Nothing
        Assert.Null(Bridge.getSelectedElement)
        Assert.Null(Bridge.getSelectedXMLDoc)
    End Sub

    <Fact>
    Public Sub ScriptTemplatesCallTheViewerFunctionOfTheirName()
        For Each viewer In {GetType(Pannellum360), GetType(PictureMarker), GetType(PointCloud)}
            Dim prefix = If(viewer Is GetType(PointCloud), "PoViewerInterface.", "")
            ' Each viewer type exposes its script templates as static fields, which is why
            ' GetValue is called with Nothing.
            For Each template In viewer.GetFields
                Dim format = CStr(template.GetValue(Nothing))
                ' Each single-digit placeholder gets one argument. For example, a template with
                ' {0} and {1} is given a0 and a1 and must format to Name(a0,a1); so the field name
                ' has to match the called function.
                Dim args = Enumerable.Range(0, Text.RegularExpressions.Regex.Matches(format, "\{\d\}").Count).Select(Function(i) "a" & i).ToArray
                Assert.Equal($"{prefix}{template.Name}({String.Join(",", args)});", String.Format(format, args))
            Next
        Next
    End Sub
End Class
