' Lets a user pick a configuration element type for one MindManager topic, choose one of that
' type's properties and edit its value, then writes the edits back into the topic's custom
' properties. The constructor resolves the target topic and the map type, then fills the element
' combo. Selecting an element rebuilds the property list, and selecting a property rebuilds the
' value combo. Every entry in the three lists is a CboItem held in one string-keyed cache, so an
' item is built once per key and then reused; property items are dropped on each element change so
' they are re-read from the topic. Save writes all property items, stamps the element type and
' deletes topic properties the chosen type does not list, and a close goes through only when the
' user closes the window or Save or Cancel has set the close flag.
Imports Mindjet.MindManager.Interop
Imports System.IO


Friend Class ElementEditorForm
    ' Form for editing Configuration Map properties
    '
    Friend Enum EnumCboType As Integer
        ''' <summary>
        ''' Tags the list a CboItem belongs to: the element combo, the property list or the value
        ''' combo, with cbo_None as the zero default. All three kinds share one cache, so
        ''' CboRemoveTypes, the element lookup in the constructor and the save loop pick items out
        ''' by this tag.
        ''' </summary>
        cbo_None = 0
        cbo_Element = 1
        cbo_Property = 2
        cbo_Value = 3
    End Enum

#Region "Private structures and variables"

    ''' <summary>
    ''' Cache of every CboItem built by CboItemGet, keyed by item key. Element, property and value
    ''' items share one key space, so the first item created under a key is returned for every later
    ''' request with that key, whatever kind, tip or value is asked for. Most value keys carry their
    ''' property key as a prefix (displayLevel3, isUndoable1) to stay apart. Bare keys such as
    ''' Always or FeatureLevel are shared by several value lists and keep the tip of whichever list
    ''' built them first.
    ''' </summary>
    Private o__CboItems As New Dictionary(Of String, CboItem)
    ''' <summary>
    ''' Set by the Save and Cancel handlers so that ElementEditorClosing lets the resulting close
    ''' through whatever CloseReason it reports. Without the flag, any close not reported as
    ''' UserClosing is cancelled.
    ''' </summary>
    Private b__CloseRequested As Boolean = False

    ''' <summary>
    ''' Collection owned by this form. It is created in the constructor before any list is built,
    ''' searched by folder in ActiveAppInfo, and disposed in DisposeLocal.
    ''' </summary>
    Private o__AppInfos As AppInfos = Nothing                           ' All AppInfos
    ''' <summary>
    ''' Raised when a property list is built or when the value text differs from the selected item's
    ''' text. The constructor resets it at its end so that building the first lists does not count
    ''' as an edit.
    ''' </summary>
    Private b__IsModified As Boolean = False                            ' Form has edits to save
    ''' <summary>
    ''' Cache for ActiveMapType, where cet_Unknown means not yet computed. Once ActiveMapType has
    ''' run, the value is never cet_Unknown again, so it is not recomputed for the life of the form.
    ''' </summary>
    Private e__ActiveMapType As EnumConfigElementType = EnumConfigElementType.cet_Unknown   ' Type of Configuration or Installation Map
    ''' <summary>
    ''' Filled lazily by ActiveAppInfo. It points either into o__AppInfos or at the shared base
    ''' AppInfo from Commons, which is why DisposeLocal only drops the reference.
    ''' </summary>
    Private o__ActiveAppInfo As AppInfo = Nothing                       ' App Info of ActiveApp
    Private m__ActiveTopic As Topic = Nothing                           ' Selected Topic
    ''' <summary>
    ''' Means the topic has been resolved, not that one exists: the ActiveTopic getter sets it True
    ''' even when the selection yields Nothing. HasActiveTopic is the test for an actual topic.
    ''' </summary>
    Private b__HasActiveTopic As Boolean = False                        ' True if has Active Topic

#End Region

#Region "Form New, Dispose, Load and Closing"

    ''' <summary>
    ''' Builds the form for m_ActiveTopic, or for the active document's primary selection when it is
    ''' Nothing. The order matters. The topic and the map type must be known before the element
    ''' combo is filled, because both decide which element types are offered. The element must be
    ''' selected before the property list and the value combo can be built from it.
    ''' </summary>
    Friend Sub New(Optional ByVal m_ActiveTopic As Topic = Nothing)
        ' This call is required by the designer.
        InitializeComponent()
        ' Created before any list is built, because building the image list during the first
        ' element selection can already call ActiveAppInfo, which searches this collection.
        o__AppInfos = New AppInfos

        ' Add any initialization after the InitializeComponent() call.
        Me.Text = "Element Editor"
        ' Passing Nothing through the setter clears the resolved flag. The first read of
        ' ActiveTopic then takes the primary topic of the active document's selection.
        Me.ActiveTopic = m_ActiveTopic

        ' Set the form data from the active topic
        Me.TopicInfoUpdate()
        Me.lblElement.Text = "Element type"
        Me.lblElementTip.Text = String.Empty

        ' Initialise all the combo boxes
        Dim e_Type As EnumConfigElementType
        Dim o_CboItem As CboItem
        ' Each element item's key is the name that the property-list builder tests for
        ' (extendedUI, ribbonButton, App installer and so on). Its ElementType is what Save stamps
        ' on the topic. Tips are passed through CboItemGet, where each two-backslash sequence
        ' becomes a line break.
        With Me.cboElement.Items
            .Clear()


            'Studio Config map only
            If ActiveMapType() = EnumConfigElementType.cet_None Or _
                ActiveMapType() = EnumConfigElementType.cet_Application Then
                ' Configuration element types are offered when the central topic is an Application
                ' or has no recognised type (cet_None). The Or in the test does not short-circuit,
                ' so ActiveMapType runs twice; the second call only reads the cache.
                .Add(CboItemGet(EnumCboType.cbo_Element, "extendedUI", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("{0} configuration root topic.\\There can be only one {0} topic in each configuration map.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)), _
                                             ConfigElementTypeToString(EnumConfigElementType.cet_Application), , , EnumConfigElementType.cet_Application))

                .Add(CboItemGet(EnumCboType.cbo_Element, "textToken", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("{0} for defining strings used in the configuration.\\A {0} is defined in one place and can then be used in multiple property values.", ConfigElementTypeToString(EnumConfigElementType.cet_TextToken)), _
                                             ConfigElementTypeToString(EnumConfigElementType.cet_TextToken), , , EnumConfigElementType.cet_TextToken))

                .Add(CboItemGet(EnumCboType.cbo_Element, "appEvent", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("{0} handled by actions in this {1}", ConfigElementTypeToString(EnumConfigElementType.cet_AppEvent), ConfigElementTypeToString(EnumConfigElementType.cet_Application)), _
                                             ConfigElementTypeToString(EnumConfigElementType.cet_AppEvent), , , EnumConfigElementType.cet_AppEvent))

                .Add(CboItemGet(EnumCboType.cbo_Element, "ribbonTab", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             "A Tab in the MindManager ribbon.\\This can be a new custom tab, or the name of an existing tab to which new groups are added.", _
                                             ConfigElementTypeToString(EnumConfigElementType.cet_RibbonTab), , , EnumConfigElementType.cet_RibbonTab))

                .Add(CboItemGet(EnumCboType.cbo_Element, "ribbonGroup", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("A {0} in a {1}.\\A {0} contains {2}s and can be a new group or an existing group.", ConfigElementTypeToString(EnumConfigElementType.cet_RibbonGroup), ConfigElementTypeToString(EnumConfigElementType.cet_RibbonTab), ConfigElementTypeToString(EnumConfigElementType.cet_RibbonButton)), _
                                             ConfigElementTypeToString(EnumConfigElementType.cet_RibbonGroup), , , EnumConfigElementType.cet_RibbonGroup))

                .Add(CboItemGet(EnumCboType.cbo_Element, "ribbonButton", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("A {0} in a {1} in a {2}.\\{0}s can contain further {0}s to create multi-level menus.", ConfigElementTypeToString(EnumConfigElementType.cet_RibbonButton), ConfigElementTypeToString(EnumConfigElementType.cet_RibbonGroup), ConfigElementTypeToString(EnumConfigElementType.cet_RibbonTab)), _
                                             ConfigElementTypeToString(EnumConfigElementType.cet_RibbonButton), , , EnumConfigElementType.cet_RibbonButton))

                .Add(CboItemGet(EnumCboType.cbo_Element, "menuButton", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("A {0} in a {1}.\\{0}s can contain further {0}s to create multi-level menus.", ConfigElementTypeToString(EnumConfigElementType.cet_MenuButton), ConfigElementTypeToString(EnumConfigElementType.cet_Application)), _
                                             ConfigElementTypeToString(EnumConfigElementType.cet_MenuButton), , , EnumConfigElementType.cet_MenuButton))
            End If

            ' Installation map only and if licenced
            If (ActiveMapType() = EnumConfigElementType.cet_None Or _
                    ActiveMapType() = EnumConfigElementType.cet_AppInstallNode) AndAlso Commons.o__Licences.FeatureLevelCheck("M126", Licence.enumFeatureLevel.flv_CorporateDeveloper) Then

                ' Installer element types are offered when the central topic is an App installer
                ' node or has no type, and only if the M126 licence check passes at
                ' corporate-developer level. The App installer type is listed only when the topic
                ' being edited is the central topic, so the other topics of a sharing map can only
                ' become folder, file or uninstall nodes.
                If HasActiveTopic AndAlso ActiveTopic.IsCentralTopic Then
                    .Add(CboItemGet(EnumCboType.cbo_Element, "App installer", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("{0} Installer map root topic.\\The central topic of an {0} sharing map must be a {1} topic.", ConfigElementTypeToString(EnumConfigElementType.cet_Application), ConfigElementTypeToString(EnumConfigElementType.cet_AppInstallNode)), _
                                             ConfigElementTypeToString(EnumConfigElementType.cet_AppInstallNode), , , EnumConfigElementType.cet_AppInstallNode))
                End If
                .Add(CboItemGet(EnumCboType.cbo_Element, "Folder installer", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("{0} sharing map folder topic.\\Creates a folder in the file installation path.", ConfigElementTypeToString(EnumConfigElementType.cet_Application), ConfigElementTypeToString(EnumConfigElementType.cet_FolderInstallNode)), _
                                             ConfigElementTypeToString(EnumConfigElementType.cet_FolderInstallNode), , , EnumConfigElementType.cet_FolderInstallNode))

                .Add(CboItemGet(EnumCboType.cbo_Element, "File installer", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("{0} sharing map file installation topic.\\Contains an attached file, which is installed at the path defined by the parent topics.", ConfigElementTypeToString(EnumConfigElementType.cet_Application), ConfigElementTypeToString(EnumConfigElementType.cet_FileInstallNode)), _
                                             ConfigElementTypeToString(EnumConfigElementType.cet_FileInstallNode), , , EnumConfigElementType.cet_FileInstallNode))

                .Add(CboItemGet(EnumCboType.cbo_Element, "File uninstaller", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("{0} sharing map file uninstallation topic.\\Names an existing file, which is uninstalled if present at the path defined by the parent topics.", ConfigElementTypeToString(EnumConfigElementType.cet_Application), ConfigElementTypeToString(EnumConfigElementType.cet_FileUninstallNode)), _
                                             ConfigElementTypeToString(EnumConfigElementType.cet_FileUninstallNode), , , EnumConfigElementType.cet_FileUninstallNode))
            End If
        End With          ' cboElement.Items

        ' Select the present Element type in the combo box
        e_Type = Me.TopicElementType
        o_CboItem = Nothing
        ' Looks for the element item whose ElementType equals the type stored on the topic. A
        ' topic with no stored type, or with a type not offered for this map, leaves the combo
        ' without a selection.
        For Each kvp As KeyValuePair(Of String, CboItem) In Me.o__CboItems
            If kvp.Value.CboType = EnumCboType.cbo_Element AndAlso kvp.Value.ElementType = e_Type Then
                o_CboItem = kvp.Value
                Exit For
            End If
        Next
        ' Assigning SelectedItem raises the combo's SelectedIndexChanged, whose handler builds the
        ' property list and, through it, the value combo. The local reference is released
        ' afterwards because the combo now holds the item.
        If o_CboItem IsNot Nothing Then
            Me.cboElement.SelectedItem = o_CboItem
            o_CboItem = Nothing
        Else
            ' With no selection there is no index change and so no event. The handler is called
            ' directly so that the tip is cleared and the property list is built for an empty
            ' element key, which equals none of the element names tested there.
            Me.cboElement_SelectedIndexChanged()
        End If
        ' Rebuilds the group caption now that ActiveElementType reflects the selected element.
        Me.TopicInfoUpdate()
        Me.lblProperty.Text = "Property"
        Me.lblValue.Text = "Property value"
        ' Building the property list raises IsModified. Clearing it here means that only changes
        ' made after the form opens count as edits.
        Me.IsModified = False
        Me.ButtonsUpdate()

    End Sub

    ''' <summary>
    ''' Releases the form's references when it closes: the active topic and the item cache are
    ''' dropped, and the owned AppInfos collection is disposed. o__ActiveAppInfo may be the shared
    ''' base AppInfo or an entry of o__AppInfos, so only its reference is released.
    ''' </summary>
    Private Sub DisposeLocal()
        Me.m__ActiveTopic = Nothing     ' on exit
        If Me.o__CboItems IsNot Nothing Then
            Me.o__CboItems.Clear()
            Me.o__CboItems = Nothing
        End If
        Me.o__ActiveAppInfo = Nothing   ' Not disposed
        If Me.o__AppInfos IsNot Nothing Then
            Me.o__AppInfos.Dispose()
            Me.o__AppInfos = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Allows a close started by the user or requested through Save or Cancel, and cancels any
    ''' other, for example one with reason WindowsShutDown or FormOwnerClosing. Local state is
    ''' released only when no other handler has already cancelled the close, because a form that
    ''' stays open still needs its cache and AppInfos.
    ''' </summary>
    Private Sub ElementEditorClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Or Me.b__CloseRequested Then
            If Not e.Cancel Then
                Me.DisposeLocal()
            End If
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub btnBrowse_Click(sender As System.Object, e As System.EventArgs) Handles btnBrowse.Click
        ' Drops the browse menu down just below the button. The point (0, button height) is given
        ' in the button's own coordinates.
        Me.mnuBrowse.Show(btnBrowse, 0, btnBrowse.Height)
    End Sub

    Private Sub btnBrowseTokens_Click(sender As System.Object, e As System.EventArgs) Handles btnBrowseTokens.Click
        ' Token browsing receives ActiveApp, which is Nothing when no document is active or the
        ' active document is unsaved.
        Call AdminActionBrowseTokens(Me.ActiveApp)
        ' The browsers copy the chosen item: the Paste link follows the clipboard.
        Me.ButtonsUpdate()
    End Sub

    Private Sub btnBrowseMacros_Click(sender As System.Object, e As System.EventArgs) Handles btnBrowseMacros.Click
        ' Macro browsing runs only when MindManager reports macro support. The same check drives
        ' this button's Enabled state in ButtonsUpdate.
        If Utilities.MindManagerHasMacros() Then
            Call AdminActionBrowseMacros(ActiveAppInfo)
        End If
        Me.ButtonsUpdate()
    End Sub

    Private Sub btnBrowseFiles_Click(sender As System.Object, e As System.EventArgs) Handles btnBrowseFiles.Click
        ' Receives ActiveAppInfo, which falls back to the base AppInfo when the active map is
        ' unsaved or its folder matches no AppInfo.
        Call AdminActionBrowseFiles(ActiveAppInfo)
        Me.ButtonsUpdate()
    End Sub


    Private Sub ElementEditorForm_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Stores the current bounds in user settings and saves them at once, so
        ' ElementEditorForm_Load can restore them the next time the form opens.
        My.Settings.ElementEditorSize = Me.Size
        My.Settings.ElementEditorLocation = Me.Location
        My.Settings.Save()
    End Sub

    Private Sub ElementEditorForm_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' Empty settings mean nothing has been stored yet. Point.IsEmpty is also true for a stored
        ' location of (0, 0), so a form closed at the screen's top-left corner reopens at the
        ' designer's default position. Size.IsEmpty is true only when width and height are both
        ' zero.
        If Not My.Settings.ElementEditorSize.IsEmpty Then
            Me.Size = My.Settings.ElementEditorSize
        End If
        If Not My.Settings.ElementEditorLocation.IsEmpty Then
            Me.Location = My.Settings.ElementEditorLocation
        End If
    End Sub

#End Region

#Region "Element Type Properties"

    Private Property IsModified() As Boolean
        Get
            Return b__IsModified
        End Get
        Set(value As Boolean)
            b__IsModified = value
        End Set
    End Property

    ''' <summary>
    ''' Classifies the whole map once, by the element type of its central topic. Application maps
    ''' get configuration elements, AppInstallNode maps get installer elements, and anything else
    ''' becomes cet_None and gets both sets, with the installer set still subject to the licence
    ''' check. The result is cached. With no active topic the map type settles on cet_None and is
    ''' not recomputed even if a topic is found later.
    ''' </summary>
    Private Function ActiveMapType() As EnumConfigElementType
        ' Window Installer map type

        If Me.e__ActiveMapType = EnumConfigElementType.cet_Unknown Then
            Me.e__ActiveMapType = EnumConfigElementType.cet_None
            If Me.HasActiveTopic Then
                ' Reads the type from the document's central topic, not from the topic being
                ' edited, so every topic of one map gets the same map type.
                Select Case TopicGetConfigElementType(Me.ActiveTopic.Document.CentralTopic)
                    Case EnumConfigElementType.cet_Application
                        Me.e__ActiveMapType = EnumConfigElementType.cet_Application
                    Case EnumConfigElementType.cet_AppInstallNode
                        Me.e__ActiveMapType = EnumConfigElementType.cet_AppInstallNode
                    Case Else
                        ' remains cet_None
                        Me.e__ActiveMapType = EnumConfigElementType.cet_None
                End Select
            End If
        End If
        Return Me.e__ActiveMapType
    End Function

    ''' <summary>
    ''' Looks up the App whose folder is the directory of the active document's file. The lookup is
    ''' attempted only for a saved document; otherwise the result is Nothing. The result is not
    ''' cached, so each call reads whichever document is active at that moment.
    ''' </summary>
    Private Function ActiveApp() As App
        ' Get the base or sub app model for the active map
        Dim o_App As App = Nothing
        ' Checks the active document at call time. This can differ from the document holding
        ' ActiveTopic when a topic was passed to the constructor.
        If ConnectFunctions.m__MindManager.ActiveDocument IsNot Nothing AndAlso DocumentIsSaved(ConnectFunctions.m__MindManager.ActiveDocument) Then
            o_App = Commons.o__BaseApp.Apps.ItemByFolder(Path.GetDirectoryName(ConnectFunctions.m__MindManager.ActiveDocument.FullName))
        End If
        Return o_App
    End Function

    ''' <summary>
    ''' Same folder lookup as ActiveApp, but against the form's own AppInfos and cached after the
    ''' first call. When the document is unsaved or the lookup finds nothing, the shared base
    ''' AppInfo is stored in the cache. Later calls keep returning it even if the map is saved while
    ''' the form is open.
    ''' </summary>
    Private Function ActiveAppInfo() As AppInfo
        ' Get the baseApp or subApp AppInfo of the active map
        ' Populates Me.o__ActiveAppInfo with the AppInfo of the active map
        ' if none is found, return Commons.o__CommonAppInfos.BaseAppInfo
        If Me.o__ActiveAppInfo Is Nothing Then
            If ConnectFunctions.m__MindManager.ActiveDocument IsNot Nothing AndAlso DocumentIsSaved(ConnectFunctions.m__MindManager.ActiveDocument) Then
                ' Searches o__AppInfos, not the common collection, so a match is an entry of the
                ' collection this form owns and disposes.
                Me.o__ActiveAppInfo = Me.o__AppInfos.ItemByFolder(Path.GetDirectoryName(ConnectFunctions.m__MindManager.ActiveDocument.FullName))
            End If
            If Me.o__ActiveAppInfo Is Nothing Then
                Me.o__ActiveAppInfo = Commons.o__CommonAppInfos.BaseAppInfo
            End If
        End If
        Return Me.o__ActiveAppInfo
    End Function

    Private Property ActiveTopic() As Topic
        ' Get the active topic, 
        ' If this sets it to Nothing, the m__ActiveTopic is set to the current selected topic
        Get
            ' Resolves lazily. The first read after the flag is cleared takes the active
            ' document's primary selected topic, or keeps Nothing when no document is active. The
            ' topic is marked resolved either way, so later reads do not query the selection
            ' again.
            If Not Me.b__HasActiveTopic Then
                If ConnectFunctions.m__MindManager.ActiveDocument IsNot Nothing Then
                    Me.m__ActiveTopic = ConnectFunctions.m__MindManager.ActiveDocument.Selection.PrimaryTopic
                End If
                Me.b__HasActiveTopic = True
            End If
            Return Me.m__ActiveTopic
        End Get
        Set(ByVal Value As Topic)
            ' Nothing does not store an empty topic; it means "resolve from the current selection
            ' on the next read".
            If Value Is Nothing Then
                ' Set to nothing and revert to current selection
                Me.m__ActiveTopic = Nothing
                Me.b__HasActiveTopic = False
            Else
                ' use value to initialise current selection
                Me.m__ActiveTopic = Value
                Me.b__HasActiveTopic = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only when a topic was actually found. Nearly every topic read and write in the form is
    ''' guarded by this property, and reading it can trigger the lazy selection lookup.
    ''' </summary>
    Private ReadOnly Property HasActiveTopic() As Boolean
        Get
            Return Me.ActiveTopic IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Sets the topic group box caption to an element type name followed by the topic text. The
    ''' case test uses the type stored on the topic, but the name shown comes from the element
    ''' combo, so the caption follows the combo once an element is selected. A topic with no stored
    ''' type gets an empty caption.
    ''' </summary>
    Private Sub TopicInfoUpdate()
        ' Update the Topic data and the element type
        Dim s_Type As String = String.Empty
        ' Set data and element name
        Select Case Me.TopicElementType
            Case Commons.EnumConfigElementType.cet_None
                ' no data
            Case Else
                ' all other elements
                If Me.HasActiveTopic Then
                    ' For example, a topic whose text is Save gets the name
                    ' ConfigElementTypeToString returns for the selected type, two spaces, and
                    ' "Save" in double quotes.
                    s_Type = String.Format("{0}  ""{1}""", ConfigElementTypeToString(Me.ActiveElementType), TopicGetText(Me.ActiveTopic))
                End If
        End Select
        Me.grpTopicInfo.Text = s_Type
    End Sub

    Friend ReadOnly Property HasActiveItem() As Boolean
        Get
            Return Me.ActiveItem IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The property list is filled only through CboItemGet, so the selected entry is cast back to
    ''' CboItem. The property returns Nothing when no row is selected.
    ''' </summary>
    Friend ReadOnly Property ActiveItem() As CboItem
        Get
            Dim o_CboItem As CboItem = Nothing
            If Me.listProperty.SelectedItem IsNot Nothing Then
                o_CboItem = CType(Me.listProperty.SelectedItem, CboItem)
            End If
            Return o_CboItem
        End Get
    End Property

    ''' <summary>
    ''' An entry in the property list can be a non-property item when CboItemGet returned a cached
    ''' item of another kind under the same key. Such an entry is not treated as editable, so
    ''' cboValue_TextChanged does not copy text into it.
    ''' </summary>
    Friend ReadOnly Property HasActiveProperty() As Boolean
        Get
            Dim b_Property As Boolean = False
            If Me.HasActiveItem Then
                b_Property = Me.ActiveItem.CboType = EnumCboType.cbo_Property
            End If
            Return b_Property
        End Get
    End Property

    ''' <summary>
    ''' Key of the selected property item, or an empty string when nothing is selected or the
    ''' selection is not a property item.
    ''' </summary>
    Friend ReadOnly Property ActiveProperty() As String
        Get
            Dim s_Key As String = String.Empty
            If Me.HasActiveProperty Then
                s_Key = Me.ActiveItem.Key
            End If
            Return s_Key
        End Get
    End Property

    ''' <summary>
    ''' s_PropertyValue is replaced only when the topic has the property, so a default passed in by
    ''' the caller survives a miss. CboItemGet relies on this twice: a property item keeps its
    ''' default text, such as productCode, when the topic lacks the property, and HasTopicValue is
    ''' set when the topic has it.
    ''' </summary>
    Private Function TopicReadPropertyValue(ByVal s_PropertyName As String, ByRef s_PropertyValue As String) As Boolean
        ' read a value from the active topic,
        ' return TRUE if the property exists and has been read
        Dim b_Exists As Boolean = False
        If Me.HasActiveTopic Then
            If TopicHasCustomProperty(Me.ActiveTopic, s_PropertyName) Then
                ' Get the current value from the active topic
                s_PropertyValue = TopicGetConfigPropertyAsString(Me.ActiveTopic, s_PropertyName)
                b_Exists = True
            End If
        End If
        Return b_Exists
    End Function

    ''' <summary>
    ''' Save path. Writes each property item that was edited or that the topic does not yet hold,
    ''' stamps the element type chosen in the combo, then deletes every custom property whose name
    ''' is not a current property key. Only the current element's property items remain in the
    ''' cache, because CboRemoveTypes drops the rest on each element change. For example, saving a
    ''' former ribbonButton topic as textToken removes its action, enabled and checked properties.
    ''' </summary>
    Private Sub TopicWritePropertyValues()
        ' Update topic from current form
        ' Element type
        Dim o_Childnodes As New List(Of CboItem)
        Dim o_Keylist As New List(Of String)

        If Me.HasActiveTopic Then

            ' Collects the property items and their keys first. The key list is the allow-list
            ' used by the orphan removal below.
            For Each kvp As KeyValuePair(Of String, CboItem) In Me.o__CboItems
                If kvp.Value.CboType = EnumCboType.cbo_Property Then
                    o_Childnodes.Add(kvp.Value)
                    o_Keylist.Add(kvp.Key)
                End If
            Next

            For Each o_CboItem As CboItem In o_Childnodes
                ' A missing property is written even when untouched, so the topic ends up with
                ' every property its element lists, filled from the item's current text. For
                ' example, an untouched productCode whose text is productCode, or empty, fails the
                ' integer parse and is stored as 0.
                If o_CboItem.IsModified Or Not TopicHasCustomProperty(Me.ActiveTopic, o_CboItem.Key) Then
                    ' if applicable, Update or assert the property
                    Me.TopicWritePropertyValue(o_CboItem)
                    ' clear the modified flag
                    o_CboItem.IsModified = False
                End If
            Next
            ' assign the element type property
            Me.TopicElementType = Me.ActiveElementType
            '
            ' remove orphaned properties in the App
            '
            If Me.ActiveTopic.DataContainer.DataContainerType = MmDataContainerType.mmDataContainerTypeCustomProperties Then
                ' Runs only when the topic's data container is the custom-properties type. One
                ' property is removed per pass: the walk stops after each removal and starts
                ' again, so no enumeration continues over a changed collection. The loop ends
                ' after a pass that removes nothing, so three orphans take four passes.
                Dim b_CheckAgain As Boolean = True
                While b_CheckAgain
                    b_CheckAgain = False
                    For Each o_Custom As CustomProperty In Me.ActiveTopic.DataContainer.CustomProperties.CustomPropertyCollection
                        If Not o_Keylist.Contains(o_Custom.CustomPropertyName) Then
                            ' The property is removed by its Uri; the name is used only for the
                            ' comparison with the key list.
                            Me.ActiveTopic.DataContainer.CustomProperties.CustomPropertyCollection.RemoveCustomProperty(o_Custom.Uri)
                            b_CheckAgain = True
                            Exit For
                        End If
                    Next
                End While
            End If
        End If
        ' Empties the local lists only; the CboItems they referenced stay in the cache.
        o_Childnodes.Clear() : o_Childnodes = Nothing
        o_Keylist.Clear()
        o_Keylist = Nothing

    End Sub

    ''' <summary>
    ''' Writes one property item into the active topic. Boolean and Integer text is normalised
    ''' first. The value the topic currently stores for that key then decides where the write goes:
    ''' a value equal to the this.text or this.notes token sends it to the topic text or notes and
    ''' leaves the property unchanged, and anything else is asserted as a typed custom property.
    ''' </summary>
    Private Sub TopicWritePropertyValue(ByVal o_CboItem As CboItem)
        ' Write the value into the active topic from the form
        If o_CboItem.CboType = EnumCboType.cbo_Property Then
            Dim s_Key As String = o_CboItem.Key
            Dim s_Value As String = o_CboItem.TextValue
            Dim i_Value As Integer
            Dim b_Value As Boolean
            ' Only the Boolean and Integer formats are normalised; Text values pass through as
            ' typed.
            Select Case o_CboItem.Format
                Case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean
                    ' A case-insensitive comparison of the trimmed text with True.ToString. " true
                    ' " and "TRUE" give True; "1", "yes" or an empty string give False.
                    b_Value = String.Compare(s_Value.Trim, True.ToString, True) = 0
                    s_Value = b_Value.ToString
                Case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeInteger
                    ' Text that does not parse becomes 0: "07" gives 7, " 12 " gives 12, and "abc"
                    ' or "" gives 0.
                    If Not Integer.TryParse(s_Value.Trim, i_Value) Then i_Value = 0
                    s_Value = i_Value.ToString
            End Select

            ' Reads the value the topic stores now, with an empty default, and cleans it the same
            ' way as the wrapped token names so that the two sides are compared in the same form.
            Dim s_Clean As String = StringCleanKeyword(TopicGetPropertyValueAsString(Me.ActiveTopic, o_CboItem.Key, ""))
            If s_Clean = StringCleanKeyword(StringWrapToken("this.text", False)) Then
                ' Special case - "this.text" is used to set the topic text 
                Me.ActiveTopic.Text = s_Value
                ' The caption includes the topic text, so it is rebuilt after the text changes.
                Me.TopicInfoUpdate()
            ElseIf s_Clean = StringCleanKeyword(StringWrapToken("this.notes", False)) Then
                ' Special case - "this.notes" is used to set the topic notes
                Me.ActiveTopic.Notes.Text = s_Value
                Me.ActiveTopic.Notes.Commit()
            Else
                ' default case - insert or update the valued property
                Select Case o_CboItem.Format
                    Case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean
                        ' Boolean and Integer properties are asserted with the parsed b_Value or
                        ' i_Value rather than the text, so the stored value matches the item's
                        ' format.
                        TopicAssertCustomProperty(Me.ActiveTopic, s_Key, b_Value, False, o_CboItem.IsReadOnly, True)
                    Case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeInteger
                        TopicAssertCustomProperty(Me.ActiveTopic, s_Key, i_Value, False, o_CboItem.IsReadOnly, True)
                    Case Else
                        ' The menu text is converted to a menu code and back before storing, so
                        ' what is saved is the text MenuCodeToString produces for the parsed code.
                        If s_Key = "menu" Then
                            ' Do any value fixing
                            s_Value = MenuCodeToString(StringToMenuCode(s_Value), True)
                        End If
                        ' Text properties are stored as strings, with the item's read-only flag
                        ' passed along.
                        TopicAssertCustomProperty(Me.ActiveTopic, s_Key, s_Value, False, o_CboItem.IsReadOnly, True)
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' True when a topic is available, a list row is selected, and the topic already holds a custom
    ''' property named by that row's key.
    ''' </summary>
    Private Function TopicCanWritePropertyValue() As Boolean
        ' write a value from the active topic
        Dim b_CanWrite As Boolean = False
        If Me.HasActiveTopic AndAlso Me.HasActiveItem Then
            b_CanWrite = TopicHasCustomProperty(Me.ActiveTopic, Me.ActiveItem.Key)
        End If
        Return b_CanWrite
    End Function

    ''' <summary>
    ''' Element type of the combo's selected item. Returns cet_None when nothing is selected or when
    ''' the selection is not an element item.
    ''' </summary>
    Private ReadOnly Property ActiveElementType() As EnumConfigElementType
        Get
            Dim e_Type As EnumConfigElementType = EnumConfigElementType.cet_None
            If Me.cboElement.SelectedItem IsNot Nothing Then
                Dim o_CboItem As CboItem = CType(Me.cboElement.SelectedItem, CboItem)
                If o_CboItem.CboType = EnumCboType.cbo_Element Then e_Type = o_CboItem.ElementType
                o_CboItem = Nothing
            End If
            Return e_Type
        End Get
    End Property

    ''' <summary>
    ''' The getter reads the type stored on the topic and returns cet_None without a topic. The
    ''' setter writes the type three ways (config element type, element type tag and element style)
    ''' and does nothing without a topic.
    ''' </summary>
    Private Property TopicElementType() As EnumConfigElementType
        ' return the element type property from the active topic
        Get
            Dim e_Type As EnumConfigElementType = EnumConfigElementType.cet_None
            If Me.HasActiveTopic Then
                e_Type = TopicGetConfigElementType(Me.ActiveTopic)
            End If
            Return e_Type
        End Get
        Set(ByVal Value As EnumConfigElementType)
            If Me.HasActiveTopic Then
                TopicSetConfigElementType(Me.ActiveTopic, Value)
                TopicSetElementTypeTag(Me.ActiveTopic, Value)
                TopicSetElementStyle(Me.ActiveTopic, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Removes every cached item of one kind. A Dictionary may not change while For Each enumerates
    ''' it, so each removal ends the pass and a new pass starts from the beginning. The loop stops
    ''' after a pass that finds nothing, so removing 20 property items takes 21 passes.
    ''' </summary>
    Private Sub CboRemoveTypes(ByVal e_CboType As EnumCboType)
        Dim b_CheckAgain As Boolean = True
        While b_CheckAgain
            b_CheckAgain = False
            For Each kvp As KeyValuePair(Of String, CboItem) In Me.o__CboItems
                If kvp.Value.CboType = e_CboType Then
                    Me.o__CboItems.Remove(kvp.Key)
                    b_CheckAgain = True
                    Exit For
                End If
            Next
        End While
    End Sub

    ''' <summary>
    ''' Returns the cached item for s_Key, or builds and caches a new one. On a hit, every argument
    ''' except s_Key is ignored, so the first creation's kind, tip, format and value win. A new
    ''' property item takes its text from the topic when the topic has it. Element and value items
    ''' get placeholder substitution instead.
    ''' </summary>
    Private Function CboItemGet(ByVal e_CboType As EnumCboType, ByVal s_Key As String, ByVal b_IsReadOnly As Boolean, ByVal e_Format As MmCustomPropertyFormatType, ByVal s_Tip As String, Optional ByVal s_Value As String = "", Optional ByVal i_Value As Integer = 0, Optional ByVal b_Value As Boolean = False, Optional ByVal e_ElementType As EnumConfigElementType = EnumConfigElementType.cet_None) As CboItem
        ' return a Cbo Item based on OriginalProperty, OriginalObject and OriginalValue
        Dim b_HasTopicValue As Boolean = False

        ' A hit returns at once, so a property item already built for this element keeps its
        ' earlier topic read and any text edited since, instead of reading the topic again.
        If Me.o__CboItems.ContainsKey(s_Key) Then
            CboItemGet = Me.o__CboItems(s_Key)

        Else
            If e_CboType = EnumCboType.cbo_Property Then
                ' s_Value is passed ByRef and is overwritten only when the topic has the property;
                ' b_HasTopicValue records which case occurred.
                b_HasTopicValue = Me.TopicReadPropertyValue(s_Key, s_Value)
            Else
                ' For text items with no value given, the key becomes the value. For example, the
                ' value item "About" gets the value text "About"; "isDefault1" shows True.
                If e_Format = MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText AndAlso String.IsNullOrEmpty(s_Value) Then s_Value = s_Key
                ' Only Text-format items fall back to their key. Boolean and Integer value items
                ' such as isDefault1 or displayLevel3 keep empty text and carry their value in
                ' b_Value or i_Value. A literal s_Key inside a value is replaced by the key:
                ' TopicProperty with value s_Key ["property name" [, "Value"]] becomes
                ' TopicProperty ["property name" [, "Value"]].
                s_Value = s_Value.Replace("s_Key", s_Key)
            End If
            ' fix up the tip
            s_Tip = s_Tip.Replace("\\", vbNewLine)
            s_Tip = s_Tip.Replace("s_Key", s_Key)
            s_Tip = s_Tip.Replace("s_Value", s_Value)
            s_Tip = s_Tip.Replace("e_Type", ConfigElementTypeToString(Me.ActiveElementType))
            ' b_HasTopicValue stays False for element and value items, since only property items
            ' read the topic.
            CboItemGet = New CboItem(e_CboType, s_Key, b_IsReadOnly, e_Format, s_Tip, b_HasTopicValue, s_Value, i_Value, b_Value, e_ElementType)
            Me.o__CboItems.Add(s_Key, CboItemGet)
        End If
    End Function

    ''' <summary>
    ''' Prefix search over the whole cache, after cleaning both sides with StringCleanKeyword. The
    ''' first key the enumeration meets wins, and keys of every kind take part, so a value starting
    ''' with Topics can match the shorter key Topic as well as Topics.
    ''' </summary>
    Private Function CboItemFind(ByVal s_Value As String, ByRef o_CboItem As CboItem) As Boolean
        ' Set o_CboItem to the value of a key at the start of s_Value, if one exists
        ' return true if found
        o_CboItem = Nothing
        s_Value = StringCleanKeyword(s_Value)
        For Each kvp As KeyValuePair(Of String, CboItem) In Me.o__CboItems
            If s_Value.StartsWith(StringCleanKeyword(kvp.Key)) Then
                o_CboItem = kvp.Value
                Exit For
            End If
        Next
        Return o_CboItem IsNot Nothing
    End Function

#End Region

#Region "Element type combo box"

    ''' <summary>
    ''' Event entry point. The parameterless overload does the work, so the constructor can also run
    ''' it when no selection change occurs.
    ''' </summary>
    Private Sub cboElement_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboElement.SelectedIndexChanged
        Me.cboElement_SelectedIndexChanged()
    End Sub

    ''' <summary>
    ''' Rebuilds the property list for the selected element key. The previous element's property
    ''' items are purged from the cache first, so every CboItemGet call below builds a fresh item
    ''' that reads the topic; value items stay cached across elements. A key can fall into several
    ''' groups: for example, extendedUI collects the root, version, name and tip properties.
    ''' </summary>
    Private Sub cboElement_SelectedIndexChanged()
        Dim s_Key As String = String.Empty
        ' SelectedIndex -1 means nothing is selected. The key then stays empty, which equals none
        ' of the element names tested below.
        If Me.cboElement.SelectedIndex <> -1 Then
            ' Store selected data from the Element Class
            Me.lblElementTip.Text = CType(Me.cboElement.SelectedItem, CboItem).Tip
            s_Key = CType(Me.cboElement.SelectedItem, CboItem).Key
        Else
            Me.lblElementTip.Text = String.Empty
        End If

        ' Initialise the property list
        Me.CboRemoveTypes(EnumCboType.cbo_Property)

        With Me.listProperty.Items
            .Clear()

            ' properties of the application root element
            If StringArrayContains(New String() {"extendedUI"}, s_Key) Then
                ' productCode and the other integer properties pass their own key as default text.
                ' If the topic lacks the property, that text fails the integer parse on save and 0
                ' is written.
                .Add(CboItemGet(EnumCboType.cbo_Property, "productCode", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeInteger, String.Format("Product code, value 1 to 99. The Licence must contain the corresponding product code to enable this {0}.\\Upgrades requiring a new licence key should use a new Product Code.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)), "productCode"))
                ' FLA defaults to empty text, so a topic without it shows an empty value and is
                ' given an empty FLA property on save.
                .Add(CboItemGet(EnumCboType.cbo_Property, "FLA", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("The FLA identifying a licence key for this {0}.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)), ""))
                ' Schema properties appear only at corporate-developer feature level. They are
                ' created read-only, and that flag is passed on when the property is asserted.
                If Commons.o__Licences.FeatureLevelCheck("M126", Licence.enumFeatureLevel.flv_CorporateDeveloper) Then
                    .Add(CboItemGet(EnumCboType.cbo_Property, "readSchema", True, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeInteger, String.Format("The Schema version for reading this {0} from XML.\\The native schema for this version of {1} is {2}", ConfigElementTypeToString(EnumConfigElementType.cet_Application), My.Resources.T_BaseAppNameShort, N_NativeSchema.ToString), "readSchema"))
                    .Add(CboItemGet(EnumCboType.cbo_Property, "writeSchema", True, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeInteger, String.Format("The Schema version for exporting this {0} to XML.\\The native schema for this version of {1} is {2}", ConfigElementTypeToString(EnumConfigElementType.cet_Application), My.Resources.T_BaseAppNameShort, N_NativeSchema.ToString), "writeSchema"))
                End If
            End If

            ' version information allowed on application only
            If StringArrayContains(New String() {"extendedUI", "App installer"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "version", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("Version descriptor for this element. Optional, for user information only."), ""))
            End If

            ' These apply only to the root element
            If StringArrayContains(New String() {"extendedUI"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "publisher", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("Publisher name"), ""))
                .Add(CboItemGet(EnumCboType.cbo_Property, "minMMVersion", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("Minimum required MindManager version to load this App, in the format Major.Minor.Build (e.g. 22.2.207).\\If empty, no minimum version applies."), ""))
                .Add(CboItemGet(EnumCboType.cbo_Property, "maxMMVersion", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("Maximum required MindManager version to load this App, in the format Major.Minor.Build (e.g. 22.2.207).\\If empty, no maximum version applies."), ""))
            End If

            If StringArrayContains(New String() {"ribbonTab", "ribbonGroup", "ribbonButton", "menuButton", "textToken"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "caption", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("Caption for a {0}, {1}, {2}, {3}, or {4}.", _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_RibbonTab), _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_RibbonGroup), _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_RibbonButton), _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_MenuButton), _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_TextToken)), ""))
            End If

            ' Only applications, tokens and App Installers have a name
            If StringArrayContains(New String() {"extendedUI", "textToken", "App installer"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "name", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("{0}, {1}, or {2} name.", _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_Application), _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_TextToken), ConfigElementTypeToString(EnumConfigElementType.cet_AppEvent)), ""))
            End If


            If StringArrayContains(New String() {"textToken"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "value", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("Text value for a {0}.\\{0}s can contain nested {0}s to a maximum depth of {1}.", ConfigElementTypeToString(EnumConfigElementType.cet_TextToken), (10).ToString), ""))
                .Add(CboItemGet(EnumCboType.cbo_Property, "editFormat", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("Token editing format for this {0}.", ConfigElementTypeToString(EnumConfigElementType.cet_TextToken)), ""))
                ' nonvolatile and nonBrowsable are Boolean properties with empty default text. On
                ' save that text fails the True comparison, so an untouched one is stored as
                ' False.
                .Add(CboItemGet(EnumCboType.cbo_Property, "nonvolatile", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, _
                                             String.Format("Non-volatile flag for a {0}.\\Non-volatile {0}s retain their value across MindManager sessions. Only selected commands can write to non-volatile {0}s.", ConfigElementTypeToString(EnumConfigElementType.cet_TextToken)), ""))
                .Add(CboItemGet(EnumCboType.cbo_Property, "nonBrowsable", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, _
                                             String.Format("Suppress browsing for a {0}.\\Non-browsable {0}s are not shown in the {0} Browser. User {0}s are browsable by default.", ConfigElementTypeToString(EnumConfigElementType.cet_TextToken)), ""))
            End If

            If StringArrayContains(New String() {"ribbonTab", "ribbonButton"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "shortcut", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("Shortcut key(s) for a {0} or {1}.", ConfigElementTypeToString(EnumConfigElementType.cet_RibbonTab), ConfigElementTypeToString(EnumConfigElementType.cet_RibbonButton)), ""))
            End If


            ' Display level property applies to most elements
            If StringArrayContains(New String() {"ribbonTab", "ribbonGroup", "ribbonButton", "menuButton", "textToken"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "displayLevel", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeInteger, _
                                             String.Format("Minimum licence feature level required to display a {0}, {1}, {2}, {3}, or {4}.\\If the user's licence key does not meet this level then the element is not shown in the UI.\\Ensure that the {0}, {1} or {3} needed to enter the licence key are always displayed by specifying level {4}.", _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_RibbonTab), ConfigElementTypeToString(EnumConfigElementType.cet_RibbonGroup), ConfigElementTypeToString(EnumConfigElementType.cet_RibbonButton), ConfigElementTypeToString(EnumConfigElementType.cet_MenuButton), ConfigElementTypeToString(EnumConfigElementType.cet_TextToken), (0).ToString), "displayLevel"))
            End If


            ' image Lists are allowed on Ribbon Group, buttons and menu items only
            If StringArrayContains(New String() {"ribbonGroup", "ribbonButton", "menuButton"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "image", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("{0}, {1} or {2} image.\\Use 16x16 images for small buttons or 32x32 for large buttons.", _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_RibbonGroup), _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_RibbonButton), _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_MenuButton)), _
                                                           ""))
            End If

            If StringArrayContains(New String() {"ribbonTab", "ribbonGroup"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "before", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("{0} or {1} before which this {0} or {1} is inserted.", _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_RibbonTab), _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_RibbonGroup)), ""))
            End If

            ' uri is defined in two groups with different tips. No element key falls into both,
            ' and property items are purged on each element change, so the two definitions never
            ' meet in the cache.
            If StringArrayContains(New String() {"ribbonTab", "ribbonGroup"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "uri", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("Specify a static URI to locate a specific tab or group, or leave blank for automatic URI allocation (default)", ConfigElementTypeToString(EnumConfigElementType.cet_RibbonTab)), ""))
            End If

            If StringArrayContains(New String() {"ribbonButton", "menuButton", "appEvent", "textToken"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "enableLevel", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeInteger, _
                            String.Format("Minimum Licence level to enable a {0}, {1}, {2}, {3} or {4}.\\If the user's licence key does not meet this level then the behaviour specified in the options is invoked.", _
                                          ConfigElementTypeToString(EnumConfigElementType.cet_AppEvent), _
                                          ConfigElementTypeToString(EnumConfigElementType.cet_RibbonButton), _
                                          ConfigElementTypeToString(EnumConfigElementType.cet_MenuButton), _
                                          ConfigElementTypeToString(EnumConfigElementType.cet_AppEvent), _
                                          ConfigElementTypeToString(EnumConfigElementType.cet_TextToken)), "enableLevel"))
            End If


            ' Help tips
            If StringArrayContains(New String() {"extendedUI", "ribbonButton", "menuButton", "textToken", "App installer"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "tip", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("One-line description of element."), ""))
            End If

            ' Displayed predicates
            If StringArrayContains(New String() {"ribbonTab", "ribbonGroup", "ribbonButton", "menuButton"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "displayed", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("Condition to be met to display this {0}, {1}, {2} or {3}", _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_RibbonTab), _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_RibbonGroup), _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_RibbonButton), _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_MenuButton)), ""))
            End If

            ' Enable and check predicates and Action
            If StringArrayContains(New String() {"ribbonButton", "menuButton", "appEvent"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "enabled", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("Condition to be met to enable this {0}, {1} or {2}", _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_RibbonButton), _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_MenuButton), _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_AppEvent)), ""))

                .Add(CboItemGet(EnumCboType.cbo_Property, "action", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("Action taken to execute this {0}, {1} or {2}", _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_RibbonButton), _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_MenuButton), _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_AppEvent)), ""))
            End If

            If StringArrayContains(New String() {"ribbonButton", "menuButton"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "checked", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("Condition to be met to highlight (check) this {0} or {1}", _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_RibbonButton), _
                                                           ConfigElementTypeToString(EnumConfigElementType.cet_MenuButton)), ""))

                ' isUndoable defaults to its own key as text. That text does not equal True, so an
                ' untouched isUndoable is saved as False.
                .Add(CboItemGet(EnumCboType.cbo_Property, "isUndoable", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, _
                                             "Allow action to be undone with MindManager's Undo command.", "isUndoable"))

                .Add(CboItemGet(EnumCboType.cbo_Property, "undoCaption", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("Undo caption for this button. Used only if the ""{0}"" property is {1}.", "isUndoable", True.ToString), ""))

                .Add(CboItemGet(EnumCboType.cbo_Property, "uri", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("URI for this button. Normally blank. Used only when referencing between buttons."), ""))

                ' ribbonButton gets isDefault, while menuButton gets menu in its place.
                If s_Key = "ribbonButton" Then
                    .Add(CboItemGet(EnumCboType.cbo_Property, "isDefault", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, _
                                             "Use this button as the default action for a parent 2-part button.", "isDefault"))
                Else
                    .Add(CboItemGet(EnumCboType.cbo_Property, "menu", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("Context menu or other menu in which this command is displayed.Not all menus are available in newer MindManager versions."), ""))
                End If
            End If

            If StringArrayContains(New String() {"appEvent"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "eventType", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             "Source of event to be handled by the Action.", ""))
            End If


            ' Installer element properties 
            If StringArrayContains(New String() {"App installer"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "disabledOnInstall", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, _
                                             String.Format("Disable this {0} by default when first installed.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)), ""))
            End If

            If StringArrayContains(New String() {"File uninstaller"}, s_Key) Then
                ' File uninstaller reuses the key name. Because property items are purged per
                ' element, this tip applies only while this element is selected.
                .Add(CboItemGet(EnumCboType.cbo_Property, "name", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                         String.Format("File name to uninstall. "), ""))
            End If
            If StringArrayContains(New String() {"File installer", "File uninstaller", "Folder installer"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "location", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                                             String.Format("Folder in the file installation path. The first {0} must be an absolute location identified by a system token,and lower level folders must be just a folder name.", ConfigElementTypeToString(EnumConfigElementType.cet_FolderInstallNode)), ""))
            End If

            If StringArrayContains(New String() {"Folder installer"}, s_Key) Then
                .Add(CboItemGet(EnumCboType.cbo_Property, "canUninstall", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, _
                             String.Format("Permission to uninstall this folder if empty.", ConfigElementTypeToString(EnumConfigElementType.cet_FolderInstallNode)), ""))
            End If

            If StringArrayContains(New String() {"File installer"}, s_Key) Then
                ' updateExisting is a Text property with a fixed set of text suggestions, unlike
                ' the Boolean run and readOnly properties that follow it.
                .Add(CboItemGet(EnumCboType.cbo_Property, "updateExisting", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                             String.Format("Permission to replace an existing file when updating an App"), ""))
                .Add(CboItemGet(EnumCboType.cbo_Property, "runPreInstall", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, _
                             String.Format("Display a .TXT or .RTF file attachment in a {0} to the user for acceptance before installation", ConfigElementTypeToString(EnumConfigElementType.cet_FileInstallNode)), ""))
                .Add(CboItemGet(EnumCboType.cbo_Property, "runPostInstall", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, _
                             String.Format("Display an attached .TXT file, .HTML file or .RTF file, run an attached macro, or open an attached map after installation", ConfigElementTypeToString(EnumConfigElementType.cet_FileInstallNode)), ""))
                .Add(CboItemGet(EnumCboType.cbo_Property, "runPreUninstall", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, _
                             String.Format("Display a .TXT or .RTF file attachment in a {0} to the user for acceptance before uninstallation", ConfigElementTypeToString(EnumConfigElementType.cet_FileInstallNode)), ""))
                .Add(CboItemGet(EnumCboType.cbo_Property, "readOnly", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, _
                             String.Format("Install the attached file(s) as read-only files", ConfigElementTypeToString(EnumConfigElementType.cet_FileInstallNode)), ""))
            End If


            ' Setting SelectedIndex to 0 raises SelectedIndexChanged and builds the value combo
            ' for the first property. For an empty list the index is already -1 after Clear, so
            ' the value refresh is called directly to reset the value combo.
            If .Count = 0 Then
                ' no items added
                Me.lblPropertyTip.Text = String.Empty
                Me.listProperty.SelectedIndex = -1
                Me.listProperty_SelectedIndexChanged()
            Else
                ' Select the first item if any values at all found, otherwise none selected
                Me.listProperty.SelectedIndex = 0
                ' Raised whenever a non-empty list is built, which is why the constructor resets
                ' IsModified after its first build.
                Me.IsModified = True
            End If
        End With
        ' Refreshes the button states after the rebuild.
        Me.ButtonsUpdate()
    End Sub

#End Region

#Region "Property selection list"

    Private Sub listProperty_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles listProperty.SelectedIndexChanged
        Me.listProperty_SelectedIndexChanged()
    End Sub

    ''' <summary>
    ''' Rebuilds the value combo for the selected property key and shows that property's current
    ''' value. Each recognised key adds its suggestions as cached value items, and b_ControlSet
    ''' records that a group recognised the key. The property item's own state then decides the
    ''' text: a topic value is shown with the tip of its prefix match; otherwise the text and
    ''' selection are cleared. Exceptions, such as a failed cast, are reported through the error
    ''' form instead of leaving the event.
    ''' </summary>
    Private Sub listProperty_SelectedIndexChanged()
        ' Selected Index has changed, select the Cbo Item 
        Dim s_Key As String = String.Empty
        Dim s_Value As String = String.Empty
        Dim b_HasTopicValue As Boolean = False
        Dim o_SelectedItem As CboItem = Nothing
        Dim s_ValueTip As String
        Dim b_ControlSet As Boolean = False
        Dim o_CboItem As CboItem = Nothing

        Try
            ' Store selected data from the Element Class
            If Me.listProperty.SelectedIndex <> -1 Then
                ' let's hope it's a CboItem
                Me.lblPropertyTip.Text = CType(Me.listProperty.SelectedItem, CboItem).Tip
                s_Key = CType(Me.listProperty.SelectedItem, CboItem).Key
            Else
                ' nothing selected
                Me.lblPropertyTip.Text = String.Empty
            End If

            ' Initialise the value combo box
            '
            With Me.cboValue.Items
                .Clear()

                ' Simple text properties
                If StringArrayContains(New String() {"caption", "undoCaption", "tip", "shortcut", "name", "FLA", "productCode", "uri", "value", "to", "location", "version", "publisher", "minMMVersion", "maxMMVersion", "readSchema", "writeSchema"}, s_Key) Then

                    ' Existing ribbon tab names are suggested as captions only for a RibbonTab
                    ' element. Their keys carry the caption prefix, so a tab named like another
                    ' key does not collide with it.
                    If s_Key = "caption" And ActiveElementType = EnumConfigElementType.cet_RibbonTab Then
                        ' Add the tab names
                        Dim o_Tabs As New List(Of String)

                        o_Tabs = Utilities.RibbonGetTabList("")
                        For Each s_TabCaption As String In o_Tabs
                            ' Each tab caption becomes the value and fills the tip's s_Value slot,
                            ' so a tab captioned Home gets the tip Use existing Tab "Home".
                            .Add(Me.CboItemGet(EnumCboType.cbo_Value, "caption" & s_TabCaption, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Use existing Tab ""s_Value""", s_TabCaption))
                        Next
                        o_Tabs = Nothing
                    End If
                    ' Any value can be typed in
                    b_ControlSet = True
                End If

                '  Tab names
                If StringArrayContains(New String() {"before"}, s_Key) Then
                    If Me.ActiveElementType = EnumConfigElementType.cet_RibbonTab Then
                        ' Add the tab names after the name authored
                        Dim o_Tabs As New List(Of String)

                        Dim s_Tab As String = String.Empty
                        ' Reads the tab's own caption from the topic, empty when absent, and
                        ' passes it to RibbonGetTabList to build the before suggestions.
                        Me.TopicReadPropertyValue("caption", s_Tab)
                        o_Tabs = Utilities.RibbonGetTabList(s_Tab)
                        For Each s_TabCaption As String In o_Tabs
                            ' Keys carry the before prefix, and each tip reads Insert before Tab
                            ' with the tab name in quotes.
                            .Add(Me.CboItemGet(EnumCboType.cbo_Value, "before" & s_TabCaption, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Insert before Tab ""s_Value""", s_TabCaption))
                        Next
                        o_Tabs = Nothing
                    End If
                    ' Any value can be typed in
                    b_ControlSet = True
                End If


                '  Display levels
                If StringArrayContains(New String() {"displayLevel"}, s_Key) Then
                    Dim i_Level As Integer

                    ' Higher levels
                    For i_Level = 0 To 15
                        s_ValueTip = String.Format("Display at or above {0}", Commons.o__Licences.LicenceItems("M126")(True, CType(i_Level, Licence.enumFeatureLevel)))
                        o_CboItem = Me.CboItemGet(EnumCboType.cbo_Value, s_Key & i_Level.ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeInteger, s_ValueTip, , i_Level)
                        ' As a .NET numeric format, 00 renders level 3 as 03 and level 12 as 12.
                        o_CboItem.FormatString = "00"
                        ' Adds the item whether it was built now or taken from the cache; a cached
                        ' item reappears with the tip it was first given.
                        .Add(o_CboItem)
                    Next
                    ' Value list may not be edited
                    b_ControlSet = True
                End If

                '  Enable levels
                If StringArrayContains(New String() {"enableLevel"}, s_Key) Then
                    Dim i_Level As Integer

                    ' Higher Levels
                    For i_Level = 0 To 15
                        s_ValueTip = String.Format("Enable at or above {0}", Commons.o__Licences.LicenceItems("M126")(True, CType(i_Level, Licence.enumFeatureLevel)))
                        o_CboItem = Me.CboItemGet(EnumCboType.cbo_Value, s_Key & i_Level.ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeInteger, s_ValueTip, , i_Level)
                        o_CboItem.FormatString = "00"
                        .Add(o_CboItem)
                    Next
                    ' Value list may not be edited
                    b_ControlSet = True
                End If

                If StringArrayContains(New String() {"image"}, s_Key) Then
                    ' Add the image names
                    For Each s_image As String In Me.ActiveAppInfo.GetFileList(New String() {"png", "gif", "ico", "bmp"}, True)
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "image" & s_image, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Image file (.png or .gif)\\The path can be absolute, or relative to the {0} folder.\\Use 16 x 16 pixel images for small buttons, and 32 x 32 pixel images for large buttons.\\The image for a Group is used to create a button if the Group is collapsed.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)), Path.GetFileName(s_image)))
                    Next
                    ' Value list may not be edited
                    b_ControlSet = True
                End If


                If StringArrayContains(New String() {"from"}, s_Key) Then
                    ' Add the App file names
                    For Each s_file As String In Me.ActiveAppInfo.GetFileList(New String() {"*"}, False)
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "from" & s_file, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Source file (*.*)\\The path can be absolute, or relative to the {0} folder.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)), Path.GetFileName(s_file)))
                    Next
                    ' Value list may not be edited
                    b_ControlSet = True
                End If


                ' Enabled value lists topic element class
                If StringArrayContains(New String() {"enabled"}, s_Key) Then

                    ' Conditions offered only for enabled. Items given an empty value take their
                    ' key as value text, so choosing SavedMap sets the text SavedMap.
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "SavedMap", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: the active Document must be saved.", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "Topic", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: a single Topic of any type must be selected.", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "ConfigurationMap", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Condition: the active map must be a {0} {1} configuration map.", My.Resources.T_BaseAppNameShort, ConfigElementTypeToString(EnumConfigElementType.cet_Application)), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "CanRebuild", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Condition: the active map must be a {0} {1} configuration map that can be rebuilt.", My.Resources.T_BaseAppNameShort, ConfigElementTypeToString(EnumConfigElementType.cet_Application)), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "InstallerMap", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Condition: the active map must be a {0} {1} sharing map.", My.Resources.T_BaseAppNameShort, ConfigElementTypeToString(EnumConfigElementType.cet_Application)), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "InstallerMapNoBlock", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Condition: the active map must be a {0} {1} sharing map and must not be in a blocked folder.", My.Resources.T_BaseAppNameShort, ConfigElementTypeToString(EnumConfigElementType.cet_Application)), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "CentralTopic", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: the Central Topic must be selected.", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "MainTopic", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: a single Main Topic must be selected.", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "FloatingTopic", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: a single Floating Topic must be selected.", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "CalloutTopic", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: a single Callout Topic must be selected.", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "Topics", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: one or more topics of any type must be selected.", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "2Topics", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: two topics must be selected.", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "DocObject", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: a map object of any type must be selected.", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "DocObjects", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: 2 or more map objects of any type must be selected.", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "TopicNotes", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: a single Topic with Topic Notes must be selected.", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "Relationship", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: a single Relationship must be selected.", ""))
                    ' The value expands s_Key first and then fills the tip's s_Value slot, so the
                    ' syntax line reads TopicAttribute followed by the bracketed Namespace, Name
                    ' and Value arguments.
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "TopicAttribute", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: a single Topic with a Topic Attribute must be selected.\\Syntax: s_Value\\Namespace is optional. If a Namespace is specified, that Namespace must be present.\\Name is optional. If a Name is specified, that Attribute must be present.\\Value is optional. If a Value is specified, the named Attribute must have that Value.", "s_Key [""Namespace"" [, ""Name"" [, ""Value""]]]"))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "TreeAttribute", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: a single Topic which inherits a Topic Attribute must be selected. The attribute must exist on the selected topic or any of its direct ancestors.\\Syntax: s_Value\\Namespace is optional. If a Namespace is specified, that Namespace must be present.\\Name is optional. If a Name is specified, that Attribute must be present.\\Value is optional. If a Value is specified, the named Attribute must have that Value.", "s_Key [""Namespace"" [, ""Name"" [, ""Value""]]"))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "TopicProperty", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: a single Topic with a Topic Property must be selected.\\Syntax: s_Value\\Name is optional. If a Name is specified, that property must be present.\\Value is optional. If a Value is specified, the named property must have that Value.", "s_Key [""property name"" [, ""Value""]]"))
                    ' Macro-related suggestions here and in the lists below appear only when
                    ' MindManager reports macro support.
                    If MindManagerHasMacros() Then
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "AttachedMacro", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: a single Topic with an attached Macro must be selected.\\Syntax: s_Value\\Name is optional. If a Name is specified, the attached macro must have that Name", "s_Key [""Name""]"))
                    End If
                    ' Value list may not be edited
                    b_ControlSet = True
                End If

                ' Checked and Enabled value lists allowed for a button, menuItem, actiontopic, appEvent
                If StringArrayContains(New String() {"enabled", "checked"}, s_Key) Then

                    ' enabled and checked share these entries. Always gets no value argument, so
                    ' its text falls back to the key Always. Always is also a bare key in the
                    ' updateExisting list, so whichever list builds it first fixes its tip for
                    ' both.
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "Always", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Always enabled"))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "Map", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: a Document must be active", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "MacrosEnabled", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: Macros must be enabled in this MindManager client", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "MapNoSelection", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: a Document must be active but must have no selection", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "MapAttribute", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: a Document-level Attribute must exist.\\Syntax: s_Value\\Namespace is optional. If a Namespace is specified, that Namespace must be present at Document level.\\Name is optional. If a Name is specified, that Attribute must be present at Document level.\\Value is optional. If a Value is specified, the named Attribute must have that Value.", "s_Key [""Namespace"" [, ""Name"" [, ""Value""]]"))
                    If MindManagerHasMacros() Then
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "CentralTopicMacro", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: a document with a macro attached in the Central Topic must be selected.\\Syntax: s_Value\\Name is optional. If a Name is specified, the attached macro must have that Name", "s_Key [""Name""]"))
                    End If
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "SessionLogActive", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: session logging must be active", ""))
                    ' Value list may not be edited
                    b_ControlSet = True
                End If

                ' Enable, check and display values allowed
                If StringArrayContains(New String() {"enabled", "checked", "displayed"}, s_Key) Then
                    ' FeatureLevel is also a bare key in the eventType list, so both lists show
                    ' the tip built first.
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "FeatureLevel", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: the licensed Feature Level must be at or above the value N (0 to 9)\\Syntax: s_Value", "s_Key N"))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "HasReadWriteApps", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: one or more editable Apps must be present", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "IsReadWriteApp", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: the current App must be read-write (under development)", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "HasReadOnlyApps", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: one or more installed Apps must be present", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "HasApp", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: a named App must be present\\Syntax: s_Value", "s_Key AppName"))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "Token", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: the named Token must be present in the base App.\\Syntax: s_Value\\Value is optional. If a Value is specified, the named Token must have that Value", "s_Key ""Name"" [, ""Value""]"))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "AppToken", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: the named Token must be present in a named App.\\Syntax: s_Value\\Value is optional. If a Value is specified, the named Token must have that Value", "s_Key ""App"", ""Name"" [, ""Value""]"))

                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "MMAttribute", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: a MindManager-level Attribute must exist.\\Syntax: s_Value\\Namespace is optional. If a Namespace is specified, that Namespace must be present at MindManager level.\\Name is optional. If a Name is specified, that Attribute must be present at Mindmanager level.\\Value is optional. If a Value is specified, the named Attribute must have that Value.", "s_Key [""Namespace"" [, ""Name"" [, ""Value""]]"))

                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "AppLang", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Condition: based on the current App language.\\Syntax: s_Value\\IncludeLang is optional. If specified, the App must be set to that language.\\ExcludeLang is optional. If specified, the App must not currently be set to that language.", "s_Key [""IncludeLang"" [, ""ExcludeLang""]"))
                    ' Value list may not be edited
                    b_ControlSet = True
                End If


                ' Actions values allowed
                If StringArrayContains(New String() {"action"}, s_Key) Then
                    ' Action suggestions. The macro actions depend on macro support, and the admin
                    ' group depends on platform-developer feature level.
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "MessageBox", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Display text in an information MessageBox with an optional caption.\\Syntax: s_Value", "s_Key ""Text"" [, ""Caption""]"))
                    If MindManagerHasMacros() Then
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "RunMacro", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Run the named macro file.\\Syntax: s_Value\\The Name should include a path if necessary.", "s_Key ""macro filename"""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "RunAttachedMacro", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Run a macro attached to the currently selected topic.\\Syntax: s_Value\\The macro name is optional. If no macro is specified, the first attached macro is used.", "s_Key [""macro filename""]"))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "RunCentralTopicMacro", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Run a macro attached to the Central Topic of the currently active document.\\Syntax: s_Value\\The macro name is optional. If no macro is specified, the first attached macro is used.", "s_Key [""macro filename""]"))
                    End If
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "RunFile", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Run a named executable file, e.g. another Windows application.\\Syntax: s_Value\\The Name should include a path if necessary.", "s_Key ""filename"" [,parameter [,parameter [,parameter]]]"))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "AssertFile", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Assert the Destination file from the Source file, copying if required\\Syntax: s_Value", "s_Key ""Source filename"" [, ""Destination filename"" [, overwrite [, marker [, group]]]]"))

                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "CopyFile", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Copies the source file to the destination file\\Syntax: s_Value", "s_Key ""Source filename"" [, ""Destination filename"" [, overwrite]]"))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "OpenFile", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Open the specified file using the Windows file association.\\Syntax: s_Value\\MindManager file types (Maps, Themes, Templates and Map Parts) are opened locally in MindManager.\\The password for maps is optional but must be encoded with PwEncode if present.", "s_Key ""Name"" [, ""Password"" [, r-wLevel [, markername [, groupname]]]]"))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "OpenFilefromToken", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Open a file pointed out by a non-volatile token.\\Syntax: s_Value\\The token must be declared as a non-volatile token. The password for maps is optional but must be encoded with PwEncode if present.The template file is used to create a new file if none exists", "s_Key ""Token name"", [""Password"", [""Template filename""]]"))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "OpenFolder", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Open the specified folder in Windows File Explorer.\\Syntax: s_Value", "s_Key ""Name"""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "BrowseFiles", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Browse a folder and open or edit files.\\A preferred file extension may be specified as the initial file type filter.\\Syntax: s_Value", "s_Key ""folder path"" [, ""file type"", ""file extension"" [, ""title""]]"))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "NewFromFiles", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Browse a folder, select a file and use it as a template for a new map.\\Syntax: s_Value", "s_Key ""folder path"" [, ""title""]"))

                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "AddFile", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Adds a new document in MindManager and navigate to a marked topic.\\The file Name is optional. Maps, Templates or Map Parts can be specified.\\If no file Name is specified, a new empty Map is added by default.", "s_Key [""filename"" [, markername [, groupname]]]"))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "ViewFile", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "View a text or RTF file in the Info Form.\\A text (.txt) or RTF (.rtf) file only should be specified. Other files are not supported.\\A form caption can optionally be specified, and Tokens can be resolved if required.", "s_Key ""filename"" [, ""Caption"" [,resolvetokens]]"))
                    ' ArchiveFile gets no value argument, so its value falls back to the key, and
                    ' the s_Key placeholder in its tip is filled with ArchiveFile.
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "ArchiveFile", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Archive a file by renaming it to include the current timestamp.s_Key ""filename"""))

                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "OpenLink", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Open the specified URL in the default system browser.\\Syntax: s_Value", "s_Key ""url"""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "BrowserPane", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Open the specified URL in the MindManager web browser task pane if available, else use the system Web browser.\\Syntax: s_Value", "s_Key ""url"""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "About", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "View the About information for the Add-in", ""))
                    ' The tip is a formatted sentence joined to a syntax line. The value then
                    ' expands to ToggleToken token_name, which also fills the syntax line.
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "ToggleToken", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Toggle a token value between ""0"" and ""1"".") & "\\Syntax: s_Value", "s_Key token_name"))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "EditLicence", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Enter or obtain a licence key.\\If a ""{0}"" event is defined, the user can click to launch this action.", ConfigElementTypeToString(EnumConfigElementType.cet_Application), "GetLicence"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "AppInstall", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Install or update an App", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "AppUninstall", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Uninstall an App", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "AppWizard", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Automatically install, update or uninstall an App depending on current status", ""))

                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "SetAppLang", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Set an explicit user language for this App.") & "\\Syntax: s_Value", "s_Key ""IETF code"""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "ResetAppLang", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Reset the user language for this App to the MindManager language.") & "\\Syntax: s_Value", "s_Key"))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "BrowseAppLangs", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Browse available App languages. The ""{0}"" token must be declared.", "this.app.langs"), ""))


                    ' Admin actions
                    If Commons.o__Licences.FeatureLevelCheck("M126", Licence.enumFeatureLevel.flv_PlatformDeveloper) Then
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.EditOptions", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("View and edit the {0} options.", My.Resources.T_BaseAppNameShort), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.Controls", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("View the loaded controls in all Apps."), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.Commands", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("View the command names in all active buttons."), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.Tokens", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("View all {0} names and current values.", ConfigElementTypeToString(EnumConfigElementType.cet_TextToken)), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.AppsMenuTokens", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("View Apps Menu Token names and current values."), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.uris", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("View manual URIs."), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.ToggleIcon", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Toggle an icon on the selected topic.\\The icon number is the enumeration value of a stock icon (2-71) and defaults to the block icon\\Syntax: s_Value", "s_Key iconNumber"))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.Rebuild", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Export the {0} configuration, reimport it and refresh the configuration map.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.insertEvent", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Insert a topic representing a new {0}.", ConfigElementTypeToString(EnumConfigElementType.cet_AppEvent)), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.InsertToken", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Insert a topic representing a new {0}.", ConfigElementTypeToString(EnumConfigElementType.cet_TextToken)), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.InsertRibbonTab", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Insert a topic representing a new {0}.", ConfigElementTypeToString(EnumConfigElementType.cet_RibbonTab)), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.InsertRibbonGroup", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Insert a topic representing a new {0}.", ConfigElementTypeToString(EnumConfigElementType.cet_RibbonGroup)), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.InsertRibbonButton", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Insert a topic representing a new {0}.", ConfigElementTypeToString(EnumConfigElementType.cet_RibbonButton)), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.InsertMenuButton", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Insert a topic representing a new {0}.", ConfigElementTypeToString(EnumConfigElementType.cet_MenuButton)), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.InsertFolderInstallNode", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Insert a topic representing a new {0}.", ConfigElementTypeToString(EnumConfigElementType.cet_FolderInstallNode)), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.InsertFileInstallNode", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Insert a topic representing a new {0}.", ConfigElementTypeToString(EnumConfigElementType.cet_FileInstallNode)), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.InsertFileUninstallNode", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Insert a topic representing a new {0}.", ConfigElementTypeToString(EnumConfigElementType.cet_FileUninstallNode)), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.EditProperties", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Edit element configuration properties.", ""))


                        ' Developer licenced only
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.BrowseTokens", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Browse {0} names and descriptions.", ConfigElementTypeToString(EnumConfigElementType.cet_TextToken)), ""))
                        If MindManagerHasMacros() Then
                            .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.BrowseMacros", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Browse macros and their descriptions in the {0} folder.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)), ""))
                        End If
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.BrowseFiles", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Browse all files in the {0} folder.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.EditApp", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Browse for {0} files to edit. If no {0} caption is specified, choose from the current {0}s.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)) & "\\Syntax: s_Value", "s_Key ""App caption"""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.EditAppProject", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Edit the project dashboard map for an {0}. If no {0} is specified, choose from the current {0}s.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)) & "\\Syntax: s_Value", "s_Key ""App caption"""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.EditAppConfig", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Edit the configuration map for an {0}. If no {0} is specified, choose from the current {0}s.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)) & "\\Syntax: s_Value", "s_Key ""App caption"""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.EditAppInstaller", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Edit the sharing map for an {0}. If no {0} is specified, choose from the current {0}s.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)) & "\\Syntax: s_Value", "s_Key ""App caption"""))

                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.AddApp", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Add a new {0} folder and create a configuration map and sharing map for it. Templates for the configuration and sharing maps can optionally be specified. ", ConfigElementTypeToString(EnumConfigElementType.cet_Application)) & "\\Syntax: s_Value", "s_Key [""configuration map template"" [, ""sharing map template""]]"))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.ConvertApp", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Convert an existing installed {0} for continued development.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)) & "\\Syntax: s_Value", "s_Key"))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.CopyApp", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Create a new {0} by copying an existing one. \\Syntax: s_Value", "s_Key")))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.RenameApp", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Rename an existing {0}. \\Syntax: s_Value", "s_Key")))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.AddAppFile", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Add a new file from a template to an existing {0}. The template for the file is required. A short description of the file and a target filename may be added. ", ConfigElementTypeToString(EnumConfigElementType.cet_Application)) & "\\Syntax: s_Value", "s_Key ""file template"" [, ""file description"" [, ""target filename""]]"))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.AddAppMacro", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Add a new macro from a template to an existing {0}. If the App or template are omitted the default is used. ", ConfigElementTypeToString(EnumConfigElementType.cet_Application)) & "\\Syntax: s_Value", "s_Key [""App name"" [,""macro template""]]"))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.AddAppInstaller", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Add a new sharing map from a template to an existing {0}. The app name and template name are optional. ", ConfigElementTypeToString(EnumConfigElementType.cet_Application)) & "\\Syntax: s_Value", "s_Key [""app name"" [, ""sharing map template""]]"))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.AddAppProjectMap", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Add a new project map from a template to an existing {0}. The App name and template name are optional. ", ConfigElementTypeToString(EnumConfigElementType.cet_Application)) & "\\Syntax: s_Value", "s_Key [""app name"" [, ""project map template""]]"))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.ExportAppInstaller", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Export or update {0}", "App Sharing Map"), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.RefreshInstaller", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Select {0} and refresh it.", "App Sharing Map"), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.SignAppInstaller", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Sign {0}", "App Sharing Map"), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.UnsignAppInstaller", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Remove the signature from {0}", "App Sharing Map"), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.CheckAppInstaller", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Check the signature on {0}", "App Sharing Map"), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.FactoryReset", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Reset all stored data and remove Apps"), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.DeleteFile", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Delete a named file"), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.PwEncode", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Encode a map password to protect it in a configuration file."), ""))
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.EditAttributes", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Edit custom attributes on a MindManager map."), ""))

                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.Debug", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Run debug command (testing only)"), ""))

                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, "admin.RaiseEvent", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Manually raise an event. If the target app is not specified, it is prompted for.") & "\\Syntax: s_Value", "s_Key ""EventName"" [, ""App name""]"))
                    End If
                    ' Value list may not be edited
                    b_ControlSet = True
                End If

                ' Event sources for appEvent elements. Each value is its own key, and its text
                ' equals the key.
                If StringArrayContains(New String() {"eventType"}, s_Key) Then
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "Manual", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Test event fires only when manually triggered.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "AppInstalled", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires after this {0} is installed or updated.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "AppLoad", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires after this {0} is loaded.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "NoAppsInstalled", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires when {0} starts up with no {1}s installed.", My.Resources.T_BaseAppNameShort, ConfigElementTypeToString(EnumConfigElementType.cet_Application)), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "StartupComplete", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires when MindManager has finished initialisation and is ready to use"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "FeatureLevel", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires when the licence key feature level changes"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "FirstStartupComplete", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires when MindManager has finished initialisation the first time after installation of {0}", My.Resources.T_BaseAppNameShort), ""))

                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "GetLicence", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires when the user requests a licence key for this {0}.", ConfigElementTypeToString(EnumConfigElementType.cet_Application)), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "DocumentNew", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "Fires when a new map is created", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "DocumentOpen", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires when an existing document is opened"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "DocumentActivate", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires when a map is activated"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "BeforeHyperlink", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires when a hyperlink is clicked"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "BeforeURL", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires when a URL is clicked"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "BeforeAttachment", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires when an an attachment is clicked"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "InstallerMapOpen", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires when an {0} sharing map is opened, if the AutoInstallApp option is enabled", ConfigElementTypeToString(EnumConfigElementType.cet_Application)), ""))

                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "DocumentFirstSave", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires after a document is saved for the first time"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "DocumentAfterSave", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires after a document is saved"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "DocumentInsert", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires when a topic, relationship or other Document Object is inserted in a map"), ""))

                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "Manual", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Manual event raised through the API"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "30Seconds", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires every 30 seconds during an active MindManager session"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "1Minute", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires every minute during an active MindManager session"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "2Minutes", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires every 2 minutes during an active MindManager session"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "5Minutes", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires every 5 minutes during an active MindManager session"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "10Minutes", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Fires every 10 minutes during an active MindManager session"), ""))
                    ' Value list may not be edited
                    b_ControlSet = True
                End If

                ' Token edit value lists
                If StringArrayContains(New String() {"editFormat"}, s_Key) Then
                    ' editFormat suggestions use bare keys (none, text, number, integer, boolean,
                    ' file, folder). They share the key space with every other item in the cache.
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "none", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Not user editable"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "text", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Edit a plain text value"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "number", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Edit a real number value"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "integer", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Edit a whole number value"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "boolean", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Edit a boolean value, true (1) or false (0)"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "file", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Edit a link to a file"), ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "folder", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, String.Format("Edit a link to a folder"), ""))
                    ' Value list may not be edited
                    b_ControlSet = True
                End If

                ' Allowed Menu values
                If StringArrayContains(New String() {"menu"}, s_Key) Then
                    ' All allowed menu codes
                    For i_Char As Integer = 0 To e__MenuCodes.Count - 1
                        ' Menu suggestions come from parallel tables read at the same index.
                        ' e__MenuCodes sets the count, while s__MenuNamesRaw and
                        ' s__MenuDescriptions supply each key and tip, so both tables must be at
                        ' least as long as the code list.
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, s__MenuNamesRaw(i_Char), False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, s__MenuDescriptions(i_Char), ""))
                    Next
                    ' Value list may not be edited
                    b_ControlSet = True
                End If

                If StringArrayContains(New String() {"isDefault"}, s_Key) Then
                    ' Boolean pairs follow one pattern: the key plus 0 with b_Value False, and the
                    ' key plus 1 with True passed as the eighth argument. Their value text stays
                    ' empty because they are not Text format.
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (0).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, "This button is not the default for a parent 2-part button."))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (1).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, "This button acts as the default for a parent 2-part button.", , , True))
                    ' Value list may not be edited
                    b_ControlSet = True
                End If

                If StringArrayContains(New String() {"isUndoable"}, s_Key) Then
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (0).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, "Do not add the action of this button to MindManager's Undo queue."))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (1).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, "The action of this button can be undone in MindManager's Undo queue.", , , True))
                    ' Value list may not be edited
                    b_ControlSet = True
                End If

                If StringArrayContains(New String() {"overwrite"}, s_Key) Then
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (0).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, "Do not overwrite the destination file if it is newer than the source."))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (1).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, "Overwrite the destination file even if it is newer than the source.", , , True))
                    ' Value list may not be edited
                    b_ControlSet = True
                End If

                If StringArrayContains(New String() {"nonvolatile"}, s_Key) Then
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (0).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, String.Format("The {0} value is initialised each time the App is loaded.", ConfigElementTypeToString(EnumConfigElementType.cet_TextToken))))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (1).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, String.Format("The {0} value is preserved across MindManager sessions.", ConfigElementTypeToString(EnumConfigElementType.cet_TextToken)), , , True))
                    ' Value list may not be edited
                    b_ControlSet = True
                End If

                If StringArrayContains(New String() {"nonBrowsable"}, s_Key) Then
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (0).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, String.Format("The {0} can be browsed.", ConfigElementTypeToString(EnumConfigElementType.cet_TextToken))))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (1).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, String.Format("The {0} is not shown in the {0} browser.", ConfigElementTypeToString(EnumConfigElementType.cet_TextToken)), , , True))
                    ' Value list may not be edited
                    b_ControlSet = True
                End If

                If StringArrayContains(New String() {"location"}, s_Key) Then
                    ' Key and value are both the wrapped token, so choosing an entry writes the
                    ' token itself as the location, and the tip comes from a resource string.
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, StringWrapToken("my.apps", False), False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, My.Resources.T_TokenTipMyApps))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, StringWrapToken("mm.blanktemplates", False), False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, My.Resources.T_TokenTipLibraryBlankTemplates))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, StringWrapToken("mm.localtemplates", False), False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, My.Resources.T_TokenTipLibraryLocalTemplates))
                    If MindManagerHasMacros() Then
                        .Add(Me.CboItemGet(EnumCboType.cbo_Value, StringWrapToken("mm.macros", False), False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, My.Resources.T_TokenTipLocalMacros))
                    End If
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, StringWrapToken("mm.mapparts", False), False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, My.Resources.T_TokenTipLibraryMapParts))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, StringWrapToken("mm.icons", False), False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, My.Resources.T_TokenTipLibraryIcons))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, StringWrapToken("mm.images", False), False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, My.Resources.T_TokenTipLibraryImages))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, StringWrapToken("mm.markerlists", False), False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, My.Resources.T_TokenTipLibraryMarkerLists))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, StringWrapToken("mm.shapes", False), False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, My.Resources.T_TokenTipLibraryShapes))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, StringWrapToken("mm.styles", False), False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, My.Resources.T_TokenTipLibraryStyles))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, StringWrapToken("my.maps", False), False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, My.Resources.T_TokenTipMyMaps))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, StringWrapToken("my.templates", False), False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, My.Resources.T_TokenTipMyTemplates))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, StringWrapToken("my.themes", False), False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, My.Resources.T_TokenTipMyThemes))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, StringWrapToken("mm.templates", False), False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, My.Resources.T_TokenTipLibraryTemplates))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, StringWrapToken("temp.path", False), False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, My.Resources.T_TokenTipTempPath))
                End If

                If StringArrayContains(New String() {"canUninstall"}, s_Key) Then
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (0).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, "Do not permit this folder to be uninstalled."))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (1).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, "Permit this folder to be uninstalled if all its files and subfolders are uninstalled.", , , True))
                    ' Value list may not be edited
                    b_ControlSet = True
                End If

                If StringArrayContains(New String() {"disabledOnInstall"}, s_Key) Then
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (0).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, "This App is enabled on first install. Used for regular Apps."))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (1).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, "This App is disabled on first install. Used for template Apps.", , , True))
                    ' Value list may not be edited
                    b_ControlSet = True
                End If

                If StringArrayContains(New String() {"updateExisting"}, s_Key) Then
                    ' Text suggestions for how an existing file is treated on update. The Always
                    ' key is shared with the condition list.
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "Never", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                        "Never update this file (any user edits are preserved)", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "NoEdit", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                        "Update this file only if it has not been edited", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "Ask", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                        "Ask for permission to update this file if it been edited", ""))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, "Always", False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, _
                        "Always update this file even if it has been edited", ""))
                End If

                If StringArrayContains(New String() {"runPreInstall", "runPostInstall", "runPreUninstall"}, s_Key) Then
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (0).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, "Treat an attached text file, rtf file, map or macro as a normal file during installation and uninstallation"))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (1).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, "Display or run an attached text file, rtf file, map or macro during installation or uninstallation", , , True))
                    ' Value list may not be edited
                    b_ControlSet = True
                End If


                If StringArrayContains(New String() {"readOnly"}, s_Key) Then
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (0).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, "Install attached file(s) as read-write files that can be edited"))
                    .Add(Me.CboItemGet(EnumCboType.cbo_Value, s_Key & (1).ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean, "Install attached file(s) as read-only files to prevent accidental editing", , , True))
                    ' Value list may not be edited
                    b_ControlSet = True
                End If

                If StringArrayContains(New String() {"readSchema", "writeSchema"}, s_Key) Then
                    Dim i_Schema As Integer
                    ' Three schema choices, 0 to 2. Choice 0 is default write with automatic read,
                    ' and 1 and 2 fix the schema. Keys run readSchema0 to readSchema2 or
                    ' writeSchema0 to writeSchema2.
                    For i_Schema = 0 To 2
                        If i_Schema = 0 Then
                            s_ValueTip = String.Format("Default write / automatic read")
                        Else
                            s_ValueTip = String.Format("Fixed Schema {0}", i_Schema.ToString)
                        End If
                        o_CboItem = Me.CboItemGet(EnumCboType.cbo_Value, s_Key & i_Schema.ToString, False, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeInteger, s_ValueTip, , i_Schema)
                        .Add(o_CboItem)
                    Next
                    ' Value list may not be edited
                    b_ControlSet = True
                End If


                ' Cannot match this element's key

                If Not b_ControlSet Then
                    ' no items matched
                    Me.cboValue.Text = String.Empty
                    ' When no group recognised the key, the value text and tip are blanked before
                    ' the property's own value is applied below.
                    Me.lblValueTip.Text = String.Empty
                End If

                ' Select the last item if it can be found in the combo box
                '
                If Not String.IsNullOrEmpty(s_Key) Then
                    ' s_Key came from the selected list entry, which CboItemGet stored under that
                    ' key. The item's text may be the topic value, the default, or text already
                    ' entered this session, because cboValue_TextChanged writes back into the
                    ' item.
                    b_HasTopicValue = Me.o__CboItems(s_Key).HasTopicValue
                    s_Value = Me.o__CboItems(s_Key).TextValue
                End If

                ' With a topic value, the text is shown and the tip comes from the first cached
                ' key the value starts with. For example, a stored TopicAttribute condition shows
                ' the TopicAttribute syntax tip. Assigning the text raises TextChanged, which
                ' writes the same text back into the item.
                If b_HasTopicValue Then
                    ' data read from active topic
                    If Me.cboValue.Items.Count > 0 Then
                        ' Update the Value Tip
                        If Me.CboItemFind(s_Value, o_SelectedItem) Then
                            Me.lblValueTip.Text = o_SelectedItem.Tip
                            o_SelectedItem = Nothing
                        Else
                            Me.lblValueTip.Text = String.Empty
                        End If
                    Else
                        Me.lblValueTip.Text = String.Empty
                    End If
                    Me.cboValue.Text = s_Value
                Else
                    ' not found
                    Me.cboValue.Text = String.Empty
                    ' Blanking the text first also blanks the item's text through TextChanged, and
                    ' raises IsModified if the item held a default. The tip refresh is called
                    ' directly because setting -1 may not change the index.
                    Me.cboValue.SelectedIndex = -1
                    Me.cboValue_SelectedIndexChanged()
                End If
            End With

        Catch ex As Exception
            ' Passes the current method's name as the error source.
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally
            o_SelectedItem = Nothing
            o_CboItem = Nothing
        End Try
    End Sub
#End Region

#Region "Value combo"

    ''' <summary>
    ''' Keeps the selected property item in step with the value text, whether it was typed, picked
    ''' from the list or pasted. IsModified is raised only when the text actually differs. Changes
    ''' made while a non-property entry is selected are ignored.
    ''' </summary>
    Private Sub cboValue_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboValue.TextChanged
        ' Text has changed, update the active item
        If Me.HasActiveProperty Then
            If Me.ActiveItem.TextValue <> Me.cboValue.Text Then Me.IsModified = True
            ' Assigned even when equal, so the item always holds the combo's current text.
            Me.ActiveItem.TextValue = Me.cboValue.Text

        End If
        Me.ButtonsUpdate()
    End Sub


    Private Sub cboValue_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboValue.SelectedIndexChanged
        Me.cboValue_SelectedIndexChanged()
    End Sub

    Private Sub cboValue_SelectedIndexChanged()
        ' Selected Index has changed, select the Cbo Item 
        Try
            If Me.cboValue.SelectedIndex <> -1 Then
                ' Shows the tip of the picked suggestion; the cast assumes the combo holds only
                ' CboItems built by CboItemGet.
                Me.lblValueTip.Text = CType(Me.cboValue.SelectedItem, CboItem).Tip
            Else
                Me.lblValueTip.Text = String.Empty
            End If
            Me.ButtonsUpdate()

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        End Try
    End Sub
#End Region

#Region "Buttons and Links"

    Private Sub LinkPaste_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkPaste.LinkClicked

        ' Only the combo text is set here; the TextChanged handler then copies it into the
        ' selected property item.
        If Clipboard.ContainsText Then
            ' Paste Value
            Me.cboValue.Text = Clipboard.GetText
        End If
    End Sub

    ''' <summary>
    ''' Recomputes enabled states and is called after every browse, selection and text change. Save
    ''' needs a topic, the password encoder needs corporate-developer feature level, and the macro
    ''' browser needs macro support.
    ''' </summary>
    Private Sub ButtonsUpdate()
        ' enable buttons
        Me.btnPwEncode.Enabled = Commons.o__Licences.FeatureLevelCheck("M126", Licence.enumFeatureLevel.flv_CorporateDeveloper)
        Me.btnSave.Enabled = Me.HasActiveTopic
        ' The clipboard is read only when this method runs, so the Paste link reflects the
        ' clipboard as of the last call.
        Me.LinkPaste.Enabled = Clipboard.ContainsText
        Me.btnBrowseMacros.Enabled = Utilities.MindManagerHasMacros()
    End Sub

    ''' <summary>
    ''' The topic is written here, then the form closes; the close is accepted because of
    ''' b__CloseRequested.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' An exception from the write ends the handler before the flag and DialogResult are set,
        ' so the form stays open.
        If Me.HasActiveTopic Then Me.TopicWritePropertyValues()
        Me.b__CloseRequested = True
        ' Setting DialogResult closes a form shown with ShowDialog, and b__CloseRequested lets
        ' that close through ElementEditorClosing.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Closes through the same flag path as Save but writes nothing, so property items changed
        ' in this session are discarded with the cache.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.b__CloseRequested = True
    End Sub
#End Region

#Region "Library and Icon browsers"

    Private Sub btnPwEncode_Click(sender As System.Object, e As System.EventArgs) Handles btnPwEncode.Click
        ' Delegates to AdminActionPwEncode. ButtonsUpdate enables this button only at
        ' corporate-developer feature level.
        Call AdminActionPwEncode()
    End Sub
#End Region


End Class
