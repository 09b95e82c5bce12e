' Holds two classes. MenuButton is a tree of configured MindManager menu commands: it loads from
' XML or from mindmap topics, writes itself back out as XML, as topics or as an indented text
' outline, and registers a host Command for each leaf so that clicks and state queries come back
' into the button. Export builds the commands and Unexport removes them, both recursing through
' the children, and Dispose only drops references. AppEvents holds a list of AppEvent and caches
' which event types and periodic events it contains, so that Execute can skip types that no event
' listens for.
Imports Mindjet.MindManager.Interop

Friend Class MenuButton : Inherits ButtonBase : Implements IDisposable
	''' <summary>
	''' Holds the menu name as text; it defaults to the name of the topic context menu, and the Menu
	''' property turns it back into an MmDynamicMenu value.
	''' </summary>
	Private s__Menu As String = MmDynamicMenu.mmDynamicMenuContextTopic.ToString()
	Private o__ParentButton As MenuButton = Nothing
	''' <summary>
	''' Child buttons. The MenuButtons property creates this list on first use, while
	''' MenuButtonCount reads the field directly so that counting never creates the list.
	''' </summary>
	Private o__MenuButtons As List(Of MenuButton) = Nothing
	''' <summary>
	''' Index is the 1-based position among siblings; Import passes MenuButtonCount + 1 for each
	''' child it adds.
	''' </summary>
	Friend Sub New(o_ParentApp As App, o_ParentButton As MenuButton, Optional i_Index As Integer = 1)
		MyBase.New()
		o__ThisApp = o_ParentApp
		o__ParentButton = o_ParentButton
		e__ConfigElementType = EnumConfigElementType.cet_MenuButton
		Index = i_Index
	End Sub
	''' <summary>
	''' Base validation runs first, then a caption check, then every child is validated into the
	''' same error and warning strings; a child's result does not change the value this button
	''' returns.
	''' </summary>
	Friend Overrides Function Validate(ByRef s_Errors As String, ByRef s_Warnings As String) As Boolean
		Call MyBase.Validate(s_Errors, s_Warnings)
		If Not HasCaption Then
			Call StringAppendLine(s_Warnings, String.Format("Unnamed menu button not loaded"))
			IsValid = False
		End If
		For Each o_MenuButton In MenuButtons
			Call o_MenuButton.Validate(s_Errors, s_Warnings)
		Next o_MenuButton
		Return IsValid
	End Function
	''' <summary>
	''' Concatenates both levels, the three argument lists, a two-digit child count and the hashes
	''' of the children, recursively. For example, DisplayLevel 1, EnableLevel 2, empty lists and
	''' three children gives "1203" followed by the child hashes. Excluded children still count
	''' toward the number but add no hash.
	''' </summary>
	Friend ReadOnly Property Hash As String
		Get
			Hash = String.Empty
			Hash += CInt(DisplayLevel).ToString()
			Hash += CInt(EnableLevel).ToString()
			Hash += Join(EnabledArgs, ",")
			Hash += Join(CheckedArgs, ",")
			Hash += Join(ActionArgs, ",")
			Hash += MenuButtons.Count.ToString("00")
			For Each o_MenuButton In MenuButtons
				If Not o_MenuButton.ExcludeFromHash Then
					Hash += o_MenuButton.Hash
				End If
			Next o_MenuButton
		End Get
	End Property
	''' <summary>
	''' Reads this element's attributes, then walks its subtree. Each nested menuButton element
	''' becomes a child that imports itself recursively from the same sub-reader. Any exception is
	''' shown and leaves the result False.
	''' </summary>
	Friend Function Import(ByRef o_XMLReader As Xml.XmlReader) As Boolean
		Import = False
		Try
			Call XMLAttributesRead(o_XMLReader)
			o_XMLReader.MoveToContent()
			Using o_ChildReader As Xml.XmlReader = o_XMLReader.ReadSubtree()
				o_ChildReader.MoveToContent()
				While o_ChildReader.Read()
					Select Case o_ChildReader.NodeType
						Case Xml.XmlNodeType.Element
							Select Case o_ChildReader.Name
								Case "menuButton"
									MenuButtons.Add(New MenuButton(ThisApp, Me, MenuButtonCount + 1))
									Call MenuButtons(MenuButtons.Count - 1).Import(o_ChildReader)
							End Select
					End Select
				End While
				o_ChildReader.Close()
				Import = True
			End Using
		Catch o_Exception As Exception
			Call ErrorFormShow(Reflection.MethodBase.GetCurrentMethod().Name, "Exception", o_Exception, InfoForm.EnumInfoFormType.ift_Error, True)
		End Try
	End Function
	''' <summary>
	''' Registers host commands for this button and its descendants. Resetting ID forces it to be
	''' recomputed from the current parent and Guid. Invalid or hidden buttons are skipped and still
	''' report True.
	''' </summary>
	Friend Overloads Function Export() As Boolean
		Export = True
		ID = 0
		Call o__SessionLog.Push(2, String.Format("Load Menu Button {0} ""{1}""", ID.ToString(), CaptionResolved))
		If (IsValid AndAlso CanDisplay()) Then
			Export = False
			Try
				' A button with children passes on to them; a leaf succeeds only if its command
				' could be created. The result is False when that creation fails or when any child
				' export fails.
				If (HasMenuButtons Or (Not HasMenuButtons And MMCommand(True) IsNot Nothing)) Then
					Export = True
					If HasMenuButtons Then
						For Each o_MenuButton In MenuButtons
							If Not o_MenuButton.Export() Then
								Export = False
							End If
						Next o_MenuButton
					End If
				End If
			Catch o_Exception As Exception
				Call ErrorFormShow(Reflection.MethodBase.GetCurrentMethod().Name, "Exception", o_Exception, InfoForm.EnumInfoFormType.ift_Error, True)
			End Try
		End If
		Call o__SessionLog.Pop("")
	End Function
	''' <summary>
	''' Children are removed before this button's own command.
	''' </summary>
	Friend Sub Unexport()
		Call o__SessionLog.Push(2, String.Format("Unload Menu Button {0} ""{1}""", ID.ToString(), CaptionResolved))
		Try
			If HasMenuButtons Then
				For Each o_MenuButton In MenuButtons
					Call o_MenuButton.Unexport()
				Next o_MenuButton
			End If
			' HasMMCommand creates the command on demand when the app's AddToMenu is
			' atm_Immediate; assigning to MMCommand removes whatever command exists, whatever
			' value is assigned.
			If HasMMCommand Then
				MMCommand(False) = Nothing
			End If
		Catch o_Exception As Exception
			Call ErrorFormShow(Reflection.MethodBase.GetCurrentMethod().Name, "Exception", o_Exception, InfoForm.EnumInfoFormType.ift_Error, True)
		Finally
			Call o__SessionLog.Pop("")
		End Try
	End Sub
	''' <summary>
	''' Adds one line per button to the outline, indented by Indent, and stops at the first child
	''' that fails.
	''' </summary>
	Friend Overloads Function Export(ByRef s_StringBuilder As Text.StringBuilder) As Boolean
		Export = True
		Dim s_StringBuffer As String = String.Format("{0}{1} ""{2}""", Indent, ConfigElementTypeToString(EnumConfigElementType.cet_MenuButton), CaptionResolved)
		If HasMenuButtons Then
			s_StringBuffer += String.Format(" has {0} {1}(s)", MenuButtonCount.ToString(), ConfigElementTypeToString(EnumConfigElementType.cet_MenuButton))
		End If
		Call s_StringBuilder.AppendLine(s_StringBuffer)
		If HasMenuButtons Then
			For Each o_MenuButton In MenuButtons
				If Not o_MenuButton.Export(s_StringBuilder) Then Export = False : Exit Function
			Next o_MenuButton
		End If
	End Function
	''' <summary>
	''' Clears cached arguments here and in every descendant.
	''' </summary>
	Friend Overrides Sub ResetCachedArgs()
		MyBase.ResetCachedArgs()
		If HasMenuButtons Then
			For Each o_MenuButton As MenuButton In MenuButtons
				Call o_MenuButton.ResetCachedArgs()
			Next o_MenuButton
		End If
	End Sub
	''' <summary>
	''' Computed lazily while the stored value is 0: the parent button's ID, or the app's ID for a
	''' top-level button, plus StringGetHash(Guid). For example, a parent ID of 100 and a Guid hash
	''' of 25 give 125. Export sets it to 0 so that it is derived again.
	''' </summary>
	Friend Overloads Overrides Property ID As Long
		Get
			If i__ID = 0 Then
				If (o__ParentButton IsNot Nothing) Then
					i__ID += o__ParentButton.ID
				ElseIf o__ThisApp IsNot Nothing Then
					i__ID += o__ThisApp.ID
				End If
				i__ID += StringGetHash(Guid)
			End If
			ID = i__ID
		End Get
		Set(value As Long)
			i__ID = value
		End Set
	End Property
	''' <summary>
	''' Recursive: two spaces per level added to the app's own indent, so a child of a top-level
	''' button is the app indent plus four spaces.
	''' </summary>
	Friend Function Indent() As String
		Indent = String.Empty
		If (ParentButton IsNot Nothing) Then
			Indent = ParentButton.Indent + "  "
		ElseIf ThisApp IsNot Nothing Then
			Indent = ThisApp.Indent + "  "
		End If
	End Function
	''' <summary>
	''' Appends the macros of this button and then of every descendant to the shared list.
	''' </summary>
	Friend Overrides Sub GetMacros(ByRef s_Macros As List(Of String))
		MyBase.GetMacros(s_Macros)
		If HasMenuButtons Then
			For Each o_MenuButton As MenuButton In MenuButtons
				o_MenuButton.GetMacros(s_Macros)
			Next o_MenuButton
		End If
	End Sub
	''' <summary>
	''' Only custom properties present on the topic overwrite defaults, except caption and action,
	''' which are always assigned. The menu value is normalised by converting it to a code and back.
	''' Child menu-button topics are imported recursively, and the function always returns True.
	''' </summary>
	Friend Function Import(m_Topic As Topic) As Boolean
		Dim a_Topics As New List(Of Topic)
		Import = True
		Guid = m_Topic.Guid
		If TopicHasCustomProperty(m_Topic, "displayLevel") Then DisplayLevel = IntegerToFeatureLevel(TopicGetPropertyValueAsInteger(m_Topic, "displayLevel", 0))
		If TopicHasCustomProperty(m_Topic, "enableLevel") Then EnableLevel = IntegerToFeatureLevel(TopicGetPropertyValueAsInteger(m_Topic, "enableLevel", 0))
		Caption = TopicGetConfigPropertyAsString(m_Topic, "caption")
		If TopicHasCustomProperty(m_Topic, "tip") Then Tip = TopicGetConfigPropertyAsString(m_Topic, "tip")
		If TopicHasCustomProperty(m_Topic, "image") Then Image = TopicGetConfigPropertyAsString(m_Topic, "image")
		If TopicHasCustomProperty(m_Topic, "displayed") Then SetDisplayedArgs(TopicGetConfigPropertyAsString(m_Topic, "displayed"))
		If TopicHasCustomProperty(m_Topic, "enabled") Then SetEnabledArgs(TopicGetConfigPropertyAsString(m_Topic, "enabled"))
		If TopicHasCustomProperty(m_Topic, "checked") Then SetCheckedArgs(TopicGetConfigPropertyAsString(m_Topic, "checked"))
		If TopicHasCustomProperty(m_Topic, "uri") Then URI = TopicGetConfigPropertyAsString(m_Topic, "uri")
		Action = TopicGetConfigPropertyAsString(m_Topic, "action")
		If TopicHasCustomProperty(m_Topic, "menu") Then
			s__Menu = TopicGetConfigPropertyAsString(m_Topic, "menu")
			s__Menu = MenuCodeToString(StringToMenuCode(s__Menu), False)
		End If
		' Stored as a tristate so that a topic without the property keeps the inherited default.
		If TopicHasCustomProperty(m_Topic, "isUndoable") Then b__IsUndoable = BooleanToTristate(TopicGetPropertyValueAsBoolean(m_Topic, "isUndoable", False))
		If TopicHasCustomProperty(m_Topic, "undoCaption") Then UndoCaption(True) = TopicGetConfigPropertyAsString(m_Topic, "undoCaption")
		If TopicFindConfigElements(a_Topics, m_Topic, EnumConfigElementType.cet_MenuButton, "", True, False) Then
			For Each o_Topic As Topic In a_Topics
				' m_Topic is ByVal, so reassigning it here does not change the caller's topic.
				m_Topic = o_Topic
				MenuButtons.Add(New MenuButton(ThisApp, Me, MenuButtonCount + 1))
				Call MenuButtons(MenuButtons.Count - 1).Import(m_Topic)
			Next o_Topic
		End If
		Call a_Topics.Clear()
		a_Topics = Nothing
	End Function
	''' <summary>Export this menu button from the mindmap model into memory</summary>
	Friend Overloads Function Export(m_ParentTopic As Topic, ByRef m_TargetTopic As Topic, Optional b_Select As Boolean = False, Optional b_Expand As Boolean = False, Optional b_SelectNew As Boolean = False) As Boolean
		Dim m_MenuButtonTopic As Topic = Nothing
		Export = True
		ID = 0
		Try
			' The topic created for this button becomes the parent of the child topics below it.
			m_TargetTopic = ExportButtonTopic(m_ParentTopic, b_Expand, b_SelectNew)
			If HasMenuButtons Then
				For Each o_MenuButton In MenuButtons
					' Each child writes its own topic into m_MenuButtonTopic, which is then
					' overwritten; only this button's topic is handed back.
					If Not o_MenuButton.Export(m_TargetTopic, m_MenuButtonTopic, False, False, False) Then Export = False
				Next o_MenuButton
			End If
			' Selection is queued as an admin action that carries the new topic's Guid instead of
			' being done here.
			If b_Select Then o__AdminActionQueue.Enqueue(Nothing, Nothing, EnumEventType.evt_None, ThisApp, EnumActionTypes.act_AdminSelectTopic, String.Empty, New String() {String.Empty, m_TargetTopic.Guid})
		Catch o_Exception As Exception
			Call ErrorFormShow(Reflection.MethodBase.GetCurrentMethod().Name, "Exception", o_Exception, InfoForm.EnumInfoFormType.ift_Error, True)
			Export = False
		Finally
			m_MenuButtonTopic = Nothing
		End Try
	End Function
	''' <summary>
	''' Children are written only if this button's attributes were written. The loop stops at the
	''' first child that fails, but the end element is always written, so the XML stays balanced.
	''' </summary>
	Friend Overloads Function Export(o_XMLTextWriter As Xml.XmlTextWriter) As Boolean
		Export = False
		Try
			With o_XMLTextWriter
				.WriteStartElement("menuButton")
				If XMLAttributesWrite(o_XMLTextWriter) Then
					If HasMenuButtons Then
						For Each o_MenuButton In MenuButtons
							If Not o_MenuButton.Export(o_XMLTextWriter) Then Exit For
						Next o_MenuButton
					End If
				End If
				.WriteEndElement()
				Export = True
			End With
		Catch o_Exception As Exception
			Call ErrorFormShow(Reflection.MethodBase.GetCurrentMethod().Name, "Exception", o_Exception, InfoForm.EnumInfoFormType.ift_Error, True)
			Export = False
		End Try
	End Function
	Friend Overrides Sub XMLAttributesRead(ByRef o_XMLReader As Xml.XmlReader)
		MyBase.XMLAttributesRead(o_XMLReader)
		' The menu name is trimmed and passed through StringCleanKeyword before it is stored.
		If o_XMLReader.MoveToAttribute("menu") Then s__Menu = StringCleanKeyword(o_XMLReader.ReadContentAsString().Trim())
		If o_XMLReader.MoveToAttribute("displayed") Then SetDisplayedArgs(o_XMLReader.ReadContentAsString())
		If o_XMLReader.MoveToAttribute("enabled") Then SetEnabledArgs(o_XMLReader.ReadContentAsString())
		If o_XMLReader.MoveToAttribute("checked") Then SetCheckedArgs(o_XMLReader.ReadContentAsString())
		If o_XMLReader.MoveToAttribute("action") Then Action = o_XMLReader.ReadContentAsString()
	End Sub
	''' <summary>
	''' An empty menu name gives mmDynamicMenuNone. A name that cannot be converted is reported, and
	''' the property then also returns mmDynamicMenuNone.
	''' </summary>
	Friend ReadOnly Property Menu As MmDynamicMenu
		Get
			Menu = MmDynamicMenu.mmDynamicMenuNone
			Try
				If Not String.IsNullOrEmpty(s__Menu) Then Menu = StringToMenuCode(s__Menu)
			Catch o_Exception As Exception
				Call ErrorFormShow(Reflection.MethodBase.GetCurrentMethod().Name, String.Format("Menu command ""{0}"" Invalid menu enumeration ""{1}""", CaptionResolved, s__Menu), o_Exception, InfoForm.EnumInfoFormType.ift_Error, True)
			End Try
		End Get
	End Property
	' ----------------------------------------------------------------------
	Friend ReadOnly Property ParentButton As MenuButton
		Get
			Return o__ParentButton
		End Get
	End Property
	Friend ReadOnly Property HasParentButton As Boolean
		Get
			Return o__ParentButton IsNot Nothing
		End Get
	End Property
	Friend ReadOnly Property MenuButtons As List(Of MenuButton)
		Get
			If o__MenuButtons Is Nothing Then o__MenuButtons = New List(Of MenuButton)
			Return o__MenuButtons
		End Get
	End Property
	Friend ReadOnly Property HasMenuButtons As Boolean
		Get
			' Uses the count so that checking does not create the child list.
			Return MenuButtonCount > 0
		End Get
	End Property
	Friend ReadOnly Property MenuButtonCount As Integer
		Get
			MenuButtonCount = 0
			If o__MenuButtons IsNot Nothing Then Return MenuButtons.Count
		End Get
	End Property
	Friend Overrides Sub UpdateUnlicensed()
		MyBase.UpdateUnlicensed()
		For Each o_MenuButton As MenuButton In MenuButtons
			Call o_MenuButton.UpdateUnlicensed()
		Next o_MenuButton
	End Sub
	''' <summary>
	''' Creates the host command only when asked and when none exists. The name is "appID.buttonID".
	''' A child leaf is attached to its parent's menu and a top-level leaf to its own menu; buttons
	''' that have children never get a command here.
	''' </summary>
	Friend Overloads Property MMCommand(b_CreateOnDemand As Boolean) As Command
		Get
			If (m__MMCommandLocal Is Nothing And b_CreateOnDemand) Then
				Try
					' A caption is required, and a top-level button also needs a menu name.
					If (String.IsNullOrEmpty(s__Caption) Or (Not HasParentButton And String.IsNullOrEmpty(s__Menu))) Then
						Call ErrorFormShow(Reflection.MethodBase.GetCurrentMethod().Name, String.Format("Menu button is missing caption or menu"), Nothing, InfoForm.EnumInfoFormType.ift_Error, True)
					Else
						' set up this command
						Dim s_Name As String = String.Format("{0}.{1}", ThisApp.ID, ID.ToString())
						If HasParentButton Then
							' Nothing is created if the parent's menu resolves to
							' mmDynamicMenuNone.
							If Not HasMenuButtons AndAlso ParentButton.Menu <> MmDynamicMenu.mmDynamicMenuNone Then
								m__MMCommandLocal = MMCommandAdd(s_Name)
								If m__MMCommandLocal IsNot Nothing Then
									m__MMCommandLocal.SetDynamicMenu(ParentButton.Menu, False)
									m__MMCommandLocal.Caption = CaptionWithShortcut()
									If HasImage Then CommandSetImage(m__MMCommandLocal, ImageResolved)
									If Me.HasTip Then m__MMCommandLocal.ToolTip = TipResolved
									m__MMCommandLocal.IsUndoable = IsUndoable
									If IsUndoable Then m__MMCommandLocal.UndoCaption = UndoCaptionResolved(False)
									m__MMCommandLocal.VisibleInDynamicMenu = True
								End If
							End If
						ElseIf Menu <> MmDynamicMenu.mmDynamicMenuNone Then
							If Not HasMenuButtons Then
								m__MMCommandLocal = MMCommandAdd(s_Name)
								If m__MMCommandLocal IsNot Nothing Then
									m__MMCommandLocal.SetDynamicMenu(Menu, False)
									m__MMCommandLocal.Caption = CaptionWithShortcut()
									If HasImage Then CommandSetImage(m__MMCommandLocal, ImageResolved)
									If Me.HasTip Then m__MMCommandLocal.ToolTip = TipResolved
									m__MMCommandLocal.IsUndoable = IsUndoable
									If IsUndoable Then m__MMCommandLocal.UndoCaption = UndoCaptionResolved(False)
									m__MMCommandLocal.VisibleInDynamicMenu = True
								End If
							End If
						End If
					End If
				Catch o_Exception As Exception
					Call ErrorFormShow(Reflection.MethodBase.GetCurrentMethod().Name, String.Format("Exception When creating menu button ""{0}""", CaptionResolved), o_Exception, InfoForm.EnumInfoFormType.ift_Error, True)
				End Try
			End If
			Return m__MMCommandLocal
		End Get
		Set(value As Command)
			' Detaches the command from its dynamic menu before removing it from the host.
			If m__MMCommandLocal IsNot Nothing Then
				m__MMCommandLocal.SetDynamicMenu(MmDynamicMenu.mmDynamicMenuNone, False) : MMCommandRemove(m__MMCommandLocal)
			End If
		End Set
	End Property
	''' <summary>
	''' WithEvents wires the host command's UpdateState and Click events to the handlers below.
	''' </summary>
	Protected WithEvents m__MMCommandLocal As Command = Nothing
	Protected m__MMCommandRemote As Command = Nothing
	Friend ReadOnly Property HasMMCommand As Boolean
		Get
			' Creates the command on demand only when the app adds commands to the menu
			' immediately; otherwise it just reports whether one exists.
			Return Me.MMCommand(ThisApp.AddToMenu = EnumAddToMenuType.atm_Immediate) IsNot Nothing
		End Get
	End Property
	''' <summary>
	''' Enabled state comes from UpdateEnabled; the check mark is always cleared here.
	''' </summary>
	Private Sub MMCommand_UpdateState(ByRef b_Enabled As Boolean, ByRef b_Checked As Boolean) Handles m__MMCommandLocal.UpdateState
		Call UpdateEnabled(Nothing, Nothing, b_Enabled)
		b_Checked = False
	End Sub
	''' <summary>
	''' A click runs the button's action with no document or object.
	''' </summary>
	Private Sub MMCommand_Click() Handles m__MMCommandLocal.Click
		Call Execute(Nothing, Nothing)
	End Sub
	' ----------------------------------------------------------------------
	Private b_DisposedValue As Boolean = False ' To detect redundant calls to dispose
	' This code added by Visual Basic to correctly implement the disposable pattern.
	Protected Overloads Overridable Sub Dispose(b_Disposing As Boolean)
		' Children are disposed recursively. For the command, only the reference is dropped;
		' removing it from the host is done through Unexport.
		If Not Me.b_DisposedValue Then
			If (b_Disposing) Then
				If o__MenuButtons IsNot Nothing Then
					For Each o_MenuButton As MenuButton In o__MenuButtons
						Call o_MenuButton.Dispose()
					Next o_MenuButton
					Call o__MenuButtons.Clear() : o__MenuButtons = Nothing
				End If
				If m__MMCommandLocal IsNot Nothing Then
					m__MMCommandLocal = Nothing
				End If
				o__ParentButton = Nothing
				o__ThisApp = Nothing
			End If
		End If
		Me.b_DisposedValue = True
	End Sub
	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
End Class
' ==================================================================================================
Friend Class AppEvents : Implements IDisposable
	Private o__ThisApp As App = Nothing
	Private o__AppEvents As List(Of AppEvent) = Nothing
	''' <summary>
	''' UseDefault means not yet computed; HasPeriodicEvents fills it in on first use.
	''' </summary>
	Private b__HasPeriodicEvents As TriState = TriState.UseDefault
	''' <summary>
	''' Marks whether e__EventTypes is up to date; Add and EventTypesReset clear it.
	''' </summary>
	Private b__EventTypes As Boolean = False
	''' <summary>
	''' Bitwise OR of the EventType of every event.
	''' </summary>
	Private e__EventTypes As Integer = 0
	Friend Sub New(ByVal o_ParentApp As App)
		o__ThisApp = o_ParentApp
	End Sub
	Friend ReadOnly Property AppEvents() As List(Of AppEvent)
		Get
			If o__AppEvents Is Nothing Then o__AppEvents = New List(Of AppEvent)
			Return o__AppEvents
		End Get
	End Property
	Friend Function Add(o_AppEvent As AppEvent) As AppEvent
		Me.AppEvents.Add(o_AppEvent)
		' Adding an event invalidates the event-type cache only; a periodic-event result already
		' computed is kept.
		Add = o_AppEvent : Call EventTypesReset()
	End Function
	''' <summary>
	''' True if any event is both enabled at the current level and periodic. The answer is computed
	''' once and reused.
	''' </summary>
	Friend ReadOnly Property HasPeriodicEvents As Boolean
		Get
			If (b__HasPeriodicEvents = TriState.UseDefault) Then
				b__HasPeriodicEvents = TriState.False
				For Each o_AppEvent As AppEvent In Me.AppEvents
					If o_AppEvent.CanEnableByLevel And o_AppEvent.IsPeriodicEvent Then
						b__HasPeriodicEvents = TriState.True : Exit For
					End If
				Next o_AppEvent
			End If
			Return TriStateToBoolean(b__HasPeriodicEvents)
		End Get
	End Property
	''' <summary>
	''' Rebuilds the combined mask if needed, then requires every bit of the requested type to be
	''' present. For example, events of types 1 and 4 give mask 5, so type 4 matches (5 And 4 = 4)
	''' and type 2 does not (5 And 2 = 0).
	''' </summary>
	Friend ReadOnly Property HasEvent(e_EventType As EnumEventType) As Boolean
		Get
			If Not b__EventTypes Then
				Call EventTypesReset() : HasEvent = False
				For Each o_AppEvent As AppEvent In Me.AppEvents
					e__EventTypes = e__EventTypes Or o_AppEvent.EventType
				Next o_AppEvent : b__EventTypes = True
			End If
			HasEvent = (e__EventTypes And e_EventType) = e_EventType
		End Get
	End Property
	''' <summary>
	''' Reading returns True if any event of the type is suspended; setting applies the value to
	''' every event of that type.
	''' </summary>
	Friend Property IsSuspended(e_EventType As EnumEventType) As Boolean
		Get
			IsSuspended = False
			For Each o_AppEvent As AppEvent In Me.AppEvents
				If (o_AppEvent.EventType = e_EventType) AndAlso o_AppEvent.IsSuspended() Then
					IsSuspended = True : Exit Property
				End If
			Next o_AppEvent
		End Get
		Set(b_IsSuspended As Boolean)
			For Each o_AppEvent As AppEvent In Me.AppEvents
				If (o_AppEvent.EventType = e_EventType) Then o_AppEvent.IsSuspended = b_IsSuspended
			Next o_AppEvent
		End Set
	End Property
	''' <summary>
	''' Only the first manual event is changed. A blank action leaves its action unchanged but still
	''' returns True, and a Nothing argument makes Trim throw.
	''' </summary>
	Friend Function SetManualEventAction(ByVal s_Action As String) As Boolean
		SetManualEventAction = False : s_Action = s_Action.Trim()
		If Me.HasEvent(EnumEventType.evt_Manual) Then
			For Each o_AppEvent As AppEvent In Me.AppEvents
				If (o_AppEvent.EventType = EnumEventType.evt_Manual) Then
					If Not String.IsNullOrEmpty(s_Action) Then o_AppEvent.Action = s_Action
					Return True
				End If
			Next o_AppEvent
		End If
	End Function
	Private Sub EventTypesReset()
		e__EventTypes = 0 : b__EventTypes = False
	End Sub
	''' <summary>
	''' Each event of the requested type is logged with a status that narrows as it passes each
	''' gate: not suspended, active according to the common event info, and then executed. Returns
	''' True if at least one event executed.
	''' </summary>
	Friend Function Execute(e_EventType As EnumEventType, m_Document As Document, m_Object As DocumentObject) As Boolean
		Dim s_Status As String = String.Empty
		Execute = False
		If HasEvent(e_EventType) Then
			For Each o_AppEvent As AppEvent In Me.AppEvents
				If (o_AppEvent.EventType = e_EventType) Then
					o__SessionLog.Push(3, String.Format("App Event {0}:{1}", o__ThisApp.CaptionResolved, o_AppEvent.EventType.ToString()))
					s_Status = "Suspended"
					If Not o_AppEvent.IsSuspended Then
						s_Status = "Dormant duplicate"
						If o__CommonEventInfos.EventIsActive(o__ThisApp, o_AppEvent) Then
							s_Status = "Did not execute"
							If o_AppEvent.Execute(m_Document, m_Object) Then
								s_Status = "Executed" : Execute = True
							End If
						End If
					End If
					' The pop is matched with the push above for every event of the type, whatever
					' its status.
					Call o__SessionLog.Pop(s_Status)
				End If
			Next o_AppEvent
		End If
	End Function
	' ----------------------------------------------------------------------
	Private b_DisposedValue As Boolean = False ' To detect redundant calls to dispose
	' This code added by Visual Basic to correctly implement the disposable pattern.
	Protected Overloads Overridable Sub Dispose(b_Disposing As Boolean)
		' Disposes every event, empties the list and clears the type cache so that no stale mask
		' survives.
		If Not Me.b_DisposedValue Then
			If (b_Disposing) Then
				If Me.o__AppEvents IsNot Nothing Then
					For Each o_AppEvent As AppEvent In Me.AppEvents
						Call o_AppEvent.Dispose()
					Next o_AppEvent
					Call Me.o__AppEvents.Clear() : Me.o__AppEvents = Nothing
				End If
				Call EventTypesReset()
				Me.o__ThisApp = Nothing
			End If
		End If
		Me.b_DisposedValue = True
	End Sub
	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
End Class
' ==================================================================================================
