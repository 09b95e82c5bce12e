' Stand-in for the host program: the application object, its commands, ribbon, events and link
' manager, as the add-in calls them. Members marked "host's part" are for the program that plays
' the host (an example or a test); the add-in does not call them.
Imports System.Linq

Namespace Mindjet.MindManager.Interop

    ''' <summary>1-based list with For Each over a snapshot (items may be removed while iterating).</summary>
    Public Class HostList(Of T)
        Implements IEnumerable(Of T)
        Friend ReadOnly List As New List(Of T)
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return List(index - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return New List(Of T)(List).GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
        ''' <summary>index 0 appends; k inserts before the k-th item.</summary>
        Friend Function Insert(Of U As T)(index As Integer, x As U) As U
            If index < 1 OrElse index > List.Count Then List.Add(x) Else List.Insert(index - 1, x)
            Return x
        End Function
    End Class

    ''' <summary>Named attribute values of one namespace.</summary>
    Public Class AttributeSet
        Public ReadOnly Values As New Dictionary(Of String, String)
        Private ReadOnly Owner As AttributeOwner
        Friend Sub New(owner As AttributeOwner)
            Me.Owner = owner
        End Sub
        Public Function HasAttribute(name As String) As Boolean
            Return Values.ContainsKey(name)
        End Function
        Public Function GetAttributeValue(name As String) As String
            Dim s As String = Nothing
            Return If(Values.TryGetValue(name, s), s, "")
        End Function
        Public Sub SetAttributeValue(name As String, value As String)
            Values(name) = If(value, "") : Owner.Touch()
        End Sub
        Public Sub DeleteAttribute(name As String)
            If Values.Remove(name) Then Owner.Touch()
        End Sub
    End Class

    ''' <summary>Anything carrying attributes by namespace (application, document, topic).</summary>
    Public Class AttributeOwner
        Public ReadOnly AttributeSets As New Dictionary(Of String, AttributeSet)
        Friend Overridable Sub Touch()
        End Sub
        Public Function HasAttributesNamespace(ns As String) As Boolean
            Return AttributeSets.ContainsKey(ns) AndAlso AttributeSets(ns).Values.Count > 0
        End Function
        Public Function ContainsAttributesNamespace(ns As String) As Boolean
            Return HasAttributesNamespace(ns)
        End Function
        Public Function GetAttributes(ns As String) As AttributeSet
            If Not AttributeSets.ContainsKey(ns) Then AttributeSets(ns) = New AttributeSet(Me)
            Return AttributeSets(ns)
        End Function
        Default Public ReadOnly Property Attributes(ns As String) As AttributeSet
            Get
                Return GetAttributes(ns)
            End Get
        End Property
    End Class

    Public Class Application
        Inherits AttributeOwner
        Private ReadOnly Home As String
        Friend ReadOnly Docs As New List(Of Document)
        Friend ReadOnly EventList As New List(Of [Event])
        Friend Active As Document
        Friend MapCounter As Integer

        ''' <summary>Host's part: host version (e.g. "26.0.140"), UI language (e.g. "en-US") and the
        ''' folder under which every host folder (Path) lives.</summary>
        Public Sub New(version As String, language As String, homeFolder As String)
            Me.Version = version : MindManagerLanguage = language : Home = IO.Path.GetFullPath(homeFolder)
            IO.Directory.CreateDirectory(Home)
        End Sub

        Public ReadOnly Property Version As String
        Public ReadOnly Property MindManagerLanguage As String
        Public ReadOnly Property hWnd As Integer = 0
        Public ReadOnly Property ArchitectureType As MmArchitectureType =
            If(Environment.Is64BitProcess, MmArchitectureType.mmArchitectureAMD64, MmArchitectureType.mmArchitectureX86)
        Public ReadOnly Property Options As New Options
        Public ReadOnly Property BrowserDialog As New BrowserDialog
        Public ReadOnly Property TaskPanes As New HostList(Of TaskPane)
        Public ReadOnly Property Commands As New Commands
        Public ReadOnly Property Ribbon As New Ribbon
        Public ReadOnly Property LinkManager As New LinkManager
        Public ReadOnly Property Events As New Events(Me)
        ''' <summary>Host's part: the macro files RunMacro was asked to run, in order.</summary>
        Public ReadOnly Property MacrosRun As New List(Of String)

        Public ReadOnly Property ActiveDocument As Document
            Get
                Return Active
            End Get
        End Property
        ''' <summary>Visible documents (the flag does not change the list).</summary>
        Public ReadOnly Property Documents(Optional flag As Boolean = True) As Documents
            Get
                Return New Documents(Me, True)
            End Get
        End Property
        ''' <summary>Visible and hidden documents.</summary>
        Public ReadOnly Property AllDocuments As Documents
            Get
                Return New Documents(Me, False)
            End Get
        End Property
        Public ReadOnly Property Path(directory As MmDirectory) As String
            Get
                Dim p As String = IO.Path.Combine(Home, directory.ToString().Substring(11))
                IO.Directory.CreateDirectory(p)
                Return p
            End Get
        End Property
        ''' <summary>Host's part: a macro's own code, which may call the add-in back, runs when this is raised.</summary>
        Public Event MacroRunning(fileName As String)
        Public Sub RunMacro(fileName As String)
            MacrosRun.Add(fileName)
            RaiseEvent MacroRunning(fileName)
        End Sub

        ''' <summary>Host's part: the host goes idle (fires every enabled user-interface event of mask 1).</summary>
        Public Sub FireIdle()
            FireEvents(False, 1, MmEventTime.mmEventTimeAfter, Nothing)
        End Sub
        ''' <summary>Fires document events (isDocument) or user-interface events whose mask has a bit of eventBits.</summary>
        Public Sub FireEvents(isDocument As Boolean, eventBits As Integer, time As MmEventTime, source As Object)
            For Each e As [Event] In EventList.ToArray()
                If e.Enabled AndAlso e.IsDocumentEvent = isDocument AndAlso (e.Mask And eventBits) <> 0 AndAlso
                   (time = MmEventTime.mmEventTimeAfter OrElse e.WantsBefore) Then e.Raise(eventBits, time, source)
            Next
        End Sub
    End Class

    Public Class Options
        Public Property UserName As String = ""
        Public Property UserEmail As String = ""
    End Class

    Public Class BrowserDialog
        Public Property Title As String = ""
        Public Property Url As String = ""
        Public Property IsVisible As Boolean
    End Class

    Public Class TaskPane
        Public Property IsValid As Boolean = True
        Public Property Visible As Boolean
    End Class

    ''' <summary>Event masks: user interface 1 = idle; document 8 = new, 16 = opened, 32 = saved,
    ''' 128 = activated, 1 = object inserted.</summary>
    Public Class Events
        Private ReadOnly App As Application
        Friend Sub New(app As Application)
            Me.App = app
        End Sub
        Public Function AddUserInterfaceEvent(eventMask As Integer, flag1 As Boolean, flag2 As Boolean, extra As Object) As [Event]
            Dim e As New [Event](False, eventMask, flag1)
            App.EventList.Add(e)
            Return e
        End Function
        Public Function AddDocumentEvent(eventMask As Integer, flag1 As Boolean, flag2 As Boolean, extra As Object) As [Event]
            Dim e As New [Event](True, eventMask, flag1)
            App.EventList.Add(e)
            Return e
        End Function
    End Class

    Public Class [Event]
        Public Property Enabled As Boolean = True
        Public ReadOnly Property IsDocumentEvent As Boolean
        Public ReadOnly Property Mask As Integer
        ''' <summary>Also notified before the change (mmEventTimeBefore).</summary>
        Public ReadOnly Property WantsBefore As Boolean
        Public Event Fire(eventFlag As Integer, time As MmEventTime, pSource As Object, ByRef pExtra As Object)
        Friend Sub New(isDocument As Boolean, mask As Integer, before As Boolean)
            IsDocumentEvent = isDocument : Me.Mask = mask : WantsBefore = before
        End Sub
        Public Sub Raise(eventFlag As Integer, time As MmEventTime, source As Object)
            Dim extra As Object = Nothing
            RaiseEvent Fire(eventFlag, time, source, extra)
        End Sub
    End Class

    Public Class LinkManager
        Public Event EventBeforeHyperlink(pDocument As Document, pTopic As Topic, pHyperlink As Hyperlink, ByRef pCancel As Boolean)
        Public Event EventBeforeURL(url As String, ByRef pCancel As Boolean)
        Public Event EventBeforeAttachment(pDocument As Document, pTopic As Topic, pAttachment As Attachment, ByRef pCancel As Boolean)
        ''' <summary>Host's part: the user clicks a hyperlink; returns True when a listener cancelled.</summary>
        Public Function RaiseBeforeHyperlink(doc As Document, topic As Topic, link As Hyperlink) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent EventBeforeHyperlink(doc, topic, link, cancel)
            Return cancel
        End Function
        Public Function RaiseBeforeURL(url As String) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent EventBeforeURL(url, cancel)
            Return cancel
        End Function
        Public Function RaiseBeforeAttachment(doc As Document, topic As Topic, att As Attachment) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent EventBeforeAttachment(doc, topic, att, cancel)
            Return cancel
        End Function
    End Class

    Public Class Commands
        Inherits HostList(Of Command)
        ''' <summary>The same name gives the same command.</summary>
        Public Function Add(progId As String, commandName As String) As Command
            Dim c As Command = List.Find(Function(x) x.ProgId = progId AndAlso x.RegisteredName = commandName)
            If c Is Nothing Then c = New Command(progId, commandName) : List.Add(c)
            Return c
        End Function
    End Class

    Public Class Command
        Public Property Caption As String = ""
        Public Property ToolTip As String = ""
        Public Property IsUndoable As Boolean
        Public Property UndoCaption As String = ""
        Public Property VisibleInDynamicMenu As Boolean
        Public Property ImagePath As String = ""
        Public Property LargeImagePath As String = ""
        Public ReadOnly Property ProgId As String
        Public ReadOnly Property RegisteredName As String
        ''' <summary>Dynamic (context) menus the command is shown in; mmDynamicMenuNone clears them.</summary>
        Public ReadOnly Property DynamicMenus As New List(Of MmDynamicMenu)
        Public Event UpdateState(ByRef pEnabled As Boolean, ByRef pChecked As Boolean)
        Public Event Click()
        Friend Sub New(progId As String, name As String)
            Me.ProgId = progId : RegisteredName = name
        End Sub
        Public Sub SetDynamicMenu(menu As MmDynamicMenu, flag As Boolean)
            If menu = MmDynamicMenu.mmDynamicMenuNone Then
                DynamicMenus.Clear()
            ElseIf Not DynamicMenus.Contains(menu) Then
                DynamicMenus.Add(menu)
            End If
        End Sub
        ''' <summary>Host's part: asks the add-in for the state (enabled, checked); starts from (True, False).</summary>
        Public Function RaiseUpdateState() As (Enabled As Boolean, Checked As Boolean)
            Dim en As Boolean = True, ch As Boolean = False
            RaiseEvent UpdateState(en, ch)
            Return (en, ch)
        End Function
        Public Sub RaiseClick()
            RaiseEvent Click()
        End Sub
    End Class

    Public Class Ribbon
        Public ReadOnly Property Tabs As New RibbonTabs
    End Class

    Public Class RibbonTabs
        Inherits HostList(Of RibbonTab)
        Public Function Add(beforeIndex As Integer, displayName As String, uri As String) As RibbonTab
            Return Insert(beforeIndex, New RibbonTab With {.DisplayName = displayName, .Uri = uri, .Owner = Me})
        End Function
        Public Function FindRibbonTabByUri(uri As String) As RibbonTab
            Return List.Find(Function(t) String.Equals(t.Uri, uri, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class RibbonTab
        Friend Owner As RibbonTabs
        Public Property Uri As String = ""
        Public Property DisplayName As String = ""
        Public Property Visible As Boolean = True
        Public ReadOnly Property Groups As New RibbonGroups
        Public Sub Delete()
            Owner.List.Remove(Me)
        End Sub
    End Class

    Public Class RibbonGroups
        Inherits HostList(Of RibbonGroup)
        Public Function Add(beforeIndex As Integer, displayName As String, uri As String, imagePath As String) As RibbonGroup
            Return Insert(beforeIndex, New RibbonGroup With {.DisplayName = displayName, .Uri = uri, .ImagePath = imagePath, .Owner = Me})
        End Function
        Public Function FindRibbonGroupByUri(uri As String) As RibbonGroup
            Return List.Find(Function(g) String.Equals(g.Uri, uri, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class RibbonGroup
        Friend Owner As RibbonGroups
        Public Property Uri As String = ""
        Public Property DisplayName As String = ""
        Public Property ImagePath As String = ""
        Public ReadOnly Property GroupControls As New Controls
        Public Sub Delete()
            Owner.List.Remove(Me)
        End Sub
    End Class

    Public Class Controls
        Inherits HostList(Of Control)
        Public Function AddButton(cmd As Command, index As Integer) As Control
            Return Insert(index, New Control With {.Command = cmd, .Kind = "button", .Owner = Me})
        End Function
        Public Function AddTwoPartButton(cmd As Command, index As Integer) As Control
            Return Insert(index, New Control With {.Command = cmd, .Kind = "twopart", .Owner = Me})
        End Function
        Public Function AddPopupMenu(caption As String, index As Integer) As Control
            Return Insert(index, New Control With {.OwnCaption = caption, .Kind = "popup", .Owner = Me})
        End Function
    End Class

    ''' <summary>A ribbon control: a button or two-part button holding a Command, or a popup menu.</summary>
    Public Class Control
        Friend Owner As Controls
        Friend OwnCaption As String = ""
        Public Property Command As Command
        ''' <summary>"button", "twopart" or "popup".</summary>
        Public Property Kind As String
        Public ReadOnly Property Controls As New Controls
        Public ReadOnly Property Caption As String
            Get
                Return If(Command Is Nothing, OwnCaption, Command.Caption)
            End Get
        End Property
        Public Sub Delete()
            Owner.List.Remove(Me)
        End Sub
    End Class

    ''' <summary>The host's browser add-in (late bound by ProgId). Its state is shared by all
    ''' instances so the host's part can read what was viewed.</summary>
    <System.Runtime.InteropServices.ProgId("Mindjet.Mm8Browser.AddIn")>
    Public Class BrowserAddIn
        Public Shared ReadOnly Property Viewed As New List(Of String)
        Public Shared Property PaneOpen As Boolean
        Public ReadOnly Property IsViewerPaneOpen As Boolean
            Get
                Return PaneOpen
            End Get
        End Property
        Public Sub OpenViewerPane()
            PaneOpen = True
        End Sub
        Public Sub CloseViewerPane()
            PaneOpen = False
        End Sub
        Public Sub ViewDocument(url As String)
            Viewed.Add(url)
        End Sub
    End Class

End Namespace
