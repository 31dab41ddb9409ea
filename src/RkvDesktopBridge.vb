' Connects a JavaScript page hosted in CefSharp to the desktop plan view, passing data both ways.
' The page first registers callbacks through the two setter methods. The host then calls
' XmlDocChanged and SelectedGraphElementsChanged to push small proxy objects to the page: a
' document's name and floor IDs, or each element's GewerkId and RkvId. Calls from the page raise
' OnShowReports or OnShowModuleDialog for the host to handle, forward a selection to
' PlugInManager, or open the version dialog on the thread of VersionsverwaltungWindowLock. Until a
' callback is set, the matching push method does nothing.
Imports System.Dynamic
Imports System.Windows.Forms
Imports CefSharp
Imports ISH.BLL
Imports ISH.BLL.Common
Imports ISH.ISH2DEngine
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISHCollections
Imports ISH.PlugInLib
Imports ISH.XMLStructure.XMLDocument
Imports ISH.XMLStructure
Imports Secure.Interface

Public Class RkvDesktopBridge
    Public Event OnShowReports As EventHandler(Of ShowReportEventArgs)
    Public Event OnShowModuleDialog As EventHandler(Of ModuleDialogEventArgs)

    Private m_ds As ISHDataSource

    ''' <summary>
    ''' Both callbacks stay Nothing until the page registers them, and calling a setter again
    ''' replaces the earlier callback.
    ''' </summary>
    Private m_SelectionCallback As IJavascriptCallback
    Private m_XmlDocChangedCallback As IJavascriptCallback

    ''' <summary>
    ''' Serves as the Invoke target and as the owner window of the version dialog and its warning
    ''' box. While it is Nothing, showVersionsverwaltung returns False without opening anything.
    ''' </summary>
    Public Property VersionsverwaltungWindowLock As Control = Nothing

    Sub New(ds As ISHDataSource)
        m_ds = ds
    End Sub

    Public Sub XmlDocChanged(ByVal xmldoc As XMLDoc)
        If m_XmlDocChangedCallback Is Nothing Then
            Return
        End If

        ' Builds the same proxy shape that getSelectedXMLDoc returns, so the page sees one format
        ' whether it pulls the document or has it pushed.
        Dim proxy As New XmlDocProxy
        proxy.Name = xmldoc.Name
        proxy.FloorIds = ObjectKeyProvider.GetFloorIds_FromROOMs_Arr(xmldoc)
        ' ExecuteAsync does not wait for the page, and any value the script returns is ignored.
        m_XmlDocChangedCallback.ExecuteAsync(New Object() {proxy})
    End Sub

    Public Sub SelectedGraphElementsChanged(ByVal elements As ISHGBase())
        If m_SelectionCallback Is Nothing Then
            Return
        End If

        Dim ishgbaseProxies As New List(Of ISHGBaseProxy)

        ' Only GewerkID and RKVId are copied, so the page receives plain values instead of live
        ' graph objects.
        For Each graphObject As ISHGBase In elements
            Dim element As New ISHGBaseProxy
            element.GewerkId = graphObject.GewerkID
            element.RkvId = graphObject.RKVId

            ishgbaseProxies.Add(element)
        Next

        m_SelectionCallback.ExecuteAsync(New Object() {ishgbaseProxies.ToArray})
    End Sub

    Public Sub setSelectedGraphElementsChangedCallback(ByVal callback As CefSharp.IJavascriptCallback)
        Me.m_SelectionCallback = callback
    End Sub

    Public Sub setXmlDocChangedCallback(ByVal callback As CefSharp.IJavascriptCallback)
        Me.m_XmlDocChangedCallback = callback
    End Sub

    ''' <summary>
    ''' The -1 defaults match the field defaults of ShowReportEventArgs, so an omitted argument and
    ''' an unset field look the same to handlers.
    ''' </summary>
    Public Sub showReports(ByVal selectedIds As String(), Optional ByVal versionID As Integer = -1, Optional ByVal secondaryID As Integer = -1)
        Dim args As New ShowReportEventArgs
        args.VersionID = versionID
        args.SecondaryID = secondaryID
        args.SelectedIDs = selectedIds
        ' Handlers run synchronously before this call returns.
        RaiseEvent OnShowReports(Me, args)
    End Sub

    Public Function showModuleDialog(ByVal dialogName As String, Optional data As ExpandoObject = Nothing) As Boolean
        Dim args As New ModuleDialogEventArgs(dialogName)

        If data IsNot Nothing Then

            args.Data = New Dictionary(Of String, Object)

            For Each kvp As KeyValuePair(Of String, Object) In data
                ' If a key already exists it is skipped, so the first value for that key is kept.
                If args.Data.ContainsKey(kvp.Key) Then
                    Continue For
                End If

                args.Data.Add(kvp.Key, kvp.Value)
            Next
        End If

        RaiseEvent OnShowModuleDialog(Me, args)

        ' Handlers can only switch ShouldReload on, because its setter ignores False. One handler
        ' asking for a reload therefore makes the result True, and with no handlers the result is
        ' False.
        Return args.ShouldReload
    End Function

    Public Function showVersionsverwaltung(ByVal bereichID As Integer) As Boolean
        If VersionsverwaltungWindowLock IsNot Nothing Then
            ' Invoke runs the dialog on the control's UI thread and blocks until it returns. The
            ' result comes back as Object, which is why CBool is needed.
            Return CBool(VersionsverwaltungWindowLock.Invoke(Function() showVersionsverwaltung_Internal(bereichID)))
        End If

        Return False
    End Function

    Public Function showVersionsverwaltung_Internal(ByVal bereichID As Integer) As Boolean
        Dim liegIDs() As String = ObjectKeyProvider.GetLiegIds_FromROOMs_Arr

        ' Only the first Liegenschaft ID is used, and an empty first entry counts as having no
        ' data.
        If liegIDs IsNot Nothing AndAlso liegIDs.Length > 0 AndAlso liegIDs(0) <> String.Empty Then
            Dim securityProvider As ISecurityProvider = PlugInManager.Instance.SecurityProvider

            Dim versionadmin As New FVersionAdmin(m_ds, bereichID, liegIDs(0), securityProvider.CurrentUser.ID, New Integer() {bereichID})
            Dim versionView As IFMVersionView = versionadmin.VersionAdmin

            Dim planungPolicyName As String = ""
            Dim versionPolicyName As String = ""
            Dim planungPolicy As ISecurityPolicy
            Dim versionPolicy As ISecurityPolicy
            ' Only area IDs 3, 4 and 5 map to policy names.
            Select Case bereichID
                Case 3
                    planungPolicyName = "Flaechenmanagement_Planung"
                    versionPolicyName = "Flaechenmanagement_Versionsverwaltung"
                Case 4
                    planungPolicyName = "Kostenstellen_Planung"
                    versionPolicyName = "Kostenstellen_Versionsverwaltung"
                Case 5
                    planungPolicyName = "Reinigungsmanagement_Planung"
                    versionPolicyName = "Reinigungsmanagement_Versionsverwaltung"
            End Select
            planungPolicy = securityProvider.GetInheritedSecPolicyProjectDependend(planungPolicyName, liegIDs)
            versionPolicy = securityProvider.GetInheritedSecPolicyProjectDependend(versionPolicyName, liegIDs)
            ' New, Delete, Copy and Edit are allowed when either policy grants write, but Bestand
            ' needs write on the version policy. For example, write on Planung alone enables the
            ' first four and leaves AllowBestand False.
            versionView.AllowNew = planungPolicy.AllowWrite Or versionPolicy.AllowWrite
            versionView.AllowDelete = planungPolicy.AllowWrite Or versionPolicy.AllowWrite
            versionView.AllowCopy = planungPolicy.AllowWrite Or versionPolicy.AllowWrite
            versionView.AllowBestand = versionPolicy.AllowWrite
            versionView.AllowEdit = planungPolicy.AllowWrite Or versionPolicy.AllowWrite
            versionView.BerIdSelectable = True
            versionView.RKVIdSelectable = False

            ' The dialog is modal and is disposed once it closes. The method returns True no
            ' matter what the user did inside it.
            versionadmin.ShowDialog(VersionsverwaltungWindowLock)
            versionadmin.Dispose()

            Return True
        Else
            MessageBox.Show(VersionsverwaltungWindowLock, "Keine Liegenschaftsdaten im aktuellen Plan gefunden! Versionsverwaltung kann nicht angezeigt werden!", "Versionen...", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
    End Function

    Public Sub selectElement(ByVal elementName As String, ByVal rkvId As String, ByVal hid As String, ByVal acadhandle As String, deselect As Nullable(Of Boolean))
        ' A missing deselect value is passed on as True.
        PlugInManager.Instance.SelectElement(elementName, rkvId, hid, acadhandle, If(deselect, True))
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no current document or no selection list, and returns an empty
    ''' array when the selection list is empty.
    ''' </summary>
    Public Function getSelectedElement() As ISHGBaseProxy()
        Dim ishgbaseProxies As New List(Of ISHGBaseProxy)

        Dim document = XMLDoc.CurrentXMLDoc

        If document Is Nothing Then
            Return Nothing
        End If

        Dim selectedObjects As ISHHashArrayList = XMLDoc.CurrentXMLDoc.GraphDoc.SelectedObjects
        If selectedObjects Is Nothing Then
            Return Nothing
        End If

        For Each graphObject As ISHGBase In selectedObjects
            Dim element As New ISHGBaseProxy
            element.GewerkId = graphObject.GewerkID
            element.RkvId = graphObject.RKVId

            ishgbaseProxies.Add(element)
        Next

        Return ishgbaseProxies.ToArray
    End Function

    Public Function getSelectedXMLDoc() As XmlDocProxy
        Dim currentDoc As XMLDoc = XMLDoc.CurrentXMLDoc

        If currentDoc Is Nothing Then
            Return Nothing
        End If

        Dim proxy As New XmlDocProxy
        proxy.Name = currentDoc.Name
        proxy.FloorIds = ObjectKeyProvider.GetFloorIds_FromROOMs_Arr(currentDoc)

        Return proxy
    End Function

    Public Class ShowReportEventArgs
        Inherits EventArgs

        Public SelectedIDs() As String = New String() {}
        Public VersionID As Integer = -1
        Public SecondaryID As Integer = -1
    End Class

    Public Class ModuleDialogEventArgs
        Inherits EventArgs

        Private m_ShouldReload As Boolean = False
        ''' <summary>
        ''' The value works as a one-way latch: once set to True, it cannot be reset to False.
        ''' </summary>
        Public Property ShouldReload As Boolean
            Get
                Return m_ShouldReload
            End Get
            Set(value As Boolean)
                If value Then
                    Me.m_ShouldReload = value
                End If
            End Set
        End Property

        Public Property DialogName As String

        ''' <summary>
        ''' Stays Nothing unless showModuleDialog was given data.
        ''' </summary>
        Public Property Data As Dictionary(Of String, Object) = Nothing

        Public Sub New(ByVal dialogName As String)
            Me.DialogName = dialogName
        End Sub
    End Class
End Class

''' <summary>
''' Carries the document name and floor IDs that are pushed to the XmlDocChanged callback and
''' returned by getSelectedXMLDoc.
''' </summary>
Public Class XmlDocProxy
    Public Property Name As String
    Public Property FloorIds As String()
End Class
