' Defines the shared behaviour of configurable buttons: it reads their attributes from XML, writes
' them back, exports them to a map topic, lazily resolves tip and undo-caption text, and evaluates
' the checked condition. XMLAttributesRead, XMLAttributesWrite and ExportButtonTopic all work from
' the same fields, and the argument arrays in both outputs are serialised with
' ThisApp.WriteSchema. Resolved text is cached in fields that start as Nothing, and the Tip setter
' and the resolved setters reset those caches. Menu and ribbon specifics are reached by
' DirectCast, chosen by ConfigElementType, so that type must match the concrete subclass.
Imports System.Xml
Imports Mindjet.MindManager.Interop

Friend MustInherit Class ButtonBase
	Inherits ActionBase

	#Region "Construction & Destruction"

	#End Region 'Construction & Destruction


	#Region "Methods - Internal - Overridable"

	''' <summary>
	''' The base attributes are read first. Each optional attribute is assigned only if it is
	''' present, so an absent one keeps its earlier value, normally the one set by SetDefaults.
	''' </summary>
	Friend Overrides Sub XMLAttributesRead(ByRef o_XMLReader As XmlReader)
		MyBase.XMLAttributesRead(o_XMLReader)
		If o_XMLReader.MoveToAttribute("displayLevel") Then _
			DisplayLevel = Utilities.IntegerToFeatureLevel(o_XMLReader.ReadContentAsInt)
		If o_XMLReader.MoveToAttribute("enableLevel") Then _
			EnableLevel = Utilities.IntegerToFeatureLevel(o_XMLReader.ReadContentAsInt)
		If o_XMLReader.MoveToAttribute("tip") Then _
			Tip = o_XMLReader.ReadContentAsString.Trim
		If o_XMLReader.MoveToAttribute("isUndoable") Then _
			b__IsUndoable = Utilities.BooleanToTristate(o_XMLReader.ReadContentAsBoolean)
		If o_XMLReader.MoveToAttribute("undoCaption") Then _
			UndoCaption(True) = o_XMLReader.ReadContentAsString.Trim
		If o_XMLReader.MoveToAttribute("guid") Then _
			Guid = o_XMLReader.ReadContentAsString.Trim
		If o_XMLReader.MoveToAttribute("uri") Then _
			URI = o_XMLReader.ReadContentAsString.Trim
	End Sub
	Friend Overrides Sub SetDefaults()
		MyBase.SetDefaults()
		' Sets an explicit False in place of the field's initial UseDefault, so a button is not
		' undoable unless its XML says so.
		b__IsUndoable = Utilities.BooleanToTristate(False)
	End Sub

	#End Region 'Methods - Internal - Overridable


	#Region "Methods - Internal"

	''' <summary>
	''' Gets or creates the child topic matched by Guid, caption and element type, then writes every
	''' property onto it. If any step throws, the error form is shown and Nothing is returned.
	''' </summary>
	Friend Function ExportButtonTopic(ByVal m_ParentTopic As Topic, ByVal b_Expand As Boolean, _
		Optional ByVal b_SelectNew As Boolean = False) As Topic
		ExportButtonTopic = Nothing
		Try
			ExportButtonTopic = _
				Utilities.TopicGetConfigElementTopic(m_ParentTopic, Guid, Caption, ConfigElementType, b_SelectNew)

			Utilities.TopicSetConfigPropertyAsString(ExportButtonTopic, "caption", Caption)
			Utilities.TopicSetConfigPropertyAsString(ExportButtonTopic, "tip", Tip)
			If ConfigElementType = Commons.EnumConfigElementType.cet_RibbonButton Then
				Utilities.TopicAssertCustomProperty(ExportButtonTopic, "shortcut", Shortcut)
			ElseIf ConfigElementType = Commons.EnumConfigElementType.cet_MenuButton Then
				' Menu buttons store the enum's ToString here, while XMLAttributesWrite uses
				' Commons.MenuCodeToString for the same value.
				Utilities.TopicAssertCustomProperty(ExportButtonTopic, "menu", DirectCast(Me, MenuButton).Menu.ToString)
			End If
			Utilities.TopicAssertImage(ExportButtonTopic, ImageResolved, ThisApp)
			Utilities.TopicAssertCustomProperty(ExportButtonTopic, "image", Image)

			Utilities.TopicAssertCustomProperty(ExportButtonTopic, "displayLevel", DisplayLevel)
			Utilities.TopicAssertCustomProperty(ExportButtonTopic, "enableLevel", EnableLevel)
			Utilities.TopicSetConfigPropertyAsString(ExportButtonTopic, "enabled", _
				Utilities.ArgsSerialise(ThisApp.WriteSchema(), EnabledArgs))
			Utilities.TopicSetConfigPropertyAsString(ExportButtonTopic, "displayed", _
				Utilities.ArgsSerialise(ThisApp.WriteSchema(), DisplayedArgs))
			Utilities.TopicSetConfigPropertyAsString(ExportButtonTopic, "checked", _
				Utilities.ArgsSerialise(ThisApp.WriteSchema(), CheckedArgs))
			Utilities.TopicSetConfigPropertyAsString(ExportButtonTopic, "action", _
				Utilities.ArgsSerialise(ThisApp.WriteSchema(), ActionArgs))
			Utilities.TopicAssertCustomProperty(ExportButtonTopic, "uri", URI)
			Utilities.TopicAssertCustomProperty(ExportButtonTopic, "id", ID.ToString, , True)
			' Existing links are cleared first, so a topic exported again after its action changed
			' keeps no stale link. Only the file and link actions below add one back.
			Utilities.TopicRemoveLinks(ExportButtonTopic)

			Select Case ActionType
				Case Commons.EnumActionTypes.act_OpenFile, _
						Commons.EnumActionTypes.act_OpenFolder, _
						Commons.EnumActionTypes.act_BrowseFiles, _
						Commons.EnumActionTypes.act_AddFile, _
						Commons.EnumActionTypes.act_NewFromFiles, _
						Commons.EnumActionTypes.act_ViewFile, _
						Commons.EnumActionTypes.act_ArchiveFile, _
						Commons.EnumActionTypes.act_RunMacro, _
						Commons.EnumActionTypes.act_RunFile
					' Element 1 of the resolved arguments becomes the link. The check on
					' ActionArgs length means an action with only one argument gets no link.
					If ActionArgs.Length > 1 Then Utilities.TopicAssertLink(ExportButtonTopic, ActionArgsResolved(1))
				Case Commons.EnumActionTypes.act_OpenLink
					If ActionArgs.Length > 1 Then Utilities.TopicAssertLink(ExportButtonTopic, ActionArgsResolved(1))
			End Select

			If ConfigElementType = Commons.EnumConfigElementType.cet_RibbonButton Then _
				Utilities.TopicAssertCustomProperty(ExportButtonTopic, "isDefault", _
					DirectCast(Me, RibbonButton).IsDefault)
			Utilities.TopicAssertCustomProperty(ExportButtonTopic, "isUndoable", IsUndoable)
			Utilities.TopicSetConfigPropertyAsString(ExportButtonTopic, "undoCaption", UndoCaption(True))

			Utilities.TopicUnblock(ExportButtonTopic)

			Utilities.TopicShowCustomProperties(ExportButtonTopic, b_Expand)
		Catch ex As Exception
			Utilities.ErrorFormShow(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Exception", ex)
		End Try
	End Function
	''' <summary>
	''' Writes attributes onto the element the writer is currently on. It returns True only after
	''' every write succeeds. On an exception it returns False, and attributes already written stay
	''' in the output.
	''' </summary>
	Friend Function XMLAttributesWrite(ByVal o_XMLTextWriter As XmlTextWriter) As Boolean
		XMLAttributesWrite = False
		Try
			With o_XMLTextWriter
				.WriteAttributeString("caption", Caption)
				.WriteAttributeString("image", Image)
				.WriteAttributeString("tip", Tip)
				If ConfigElementType = Commons.EnumConfigElementType.cet_RibbonButton Then
					.WriteAttributeString("shortcut", Shortcut)
				ElseIf ConfigElementType = Commons.EnumConfigElementType.cet_MenuButton Then
					.WriteAttributeString("menu", Commons.MenuCodeToString(DirectCast(Me, MenuButton).Menu))
				End If
				.WriteAttributeString("displayLevel", CInt(DisplayLevel).ToString)
				.WriteAttributeString("enableLevel", CInt(EnableLevel).ToString)
				.WriteAttributeString("checked", Utilities.ArgsSerialise(ThisApp.WriteSchema, CheckedArgs))
				.WriteAttributeString("enabled", Utilities.ArgsSerialise(ThisApp.WriteSchema, EnabledArgs))
				.WriteAttributeString("displayed", Utilities.ArgsSerialise(ThisApp.WriteSchema, DisplayedArgs))
				.WriteAttributeString("action", Utilities.ArgsSerialise(ThisApp.WriteSchema, ActionArgs))
				If ConfigElementType = Commons.EnumConfigElementType.cet_RibbonButton Then _
					.WriteAttributeString("isDefault", _
						Utilities.BooleanToXMLString(DirectCast(Me, RibbonButton).IsDefault))
				.WriteAttributeString("isUndoable", Utilities.BooleanToXMLString(IsUndoable))
				.WriteAttributeString("undoCaption", UndoCaption(True))
				' guid and uri are left out when empty. Reading the XML back then leaves them at
				' their defaults, because XMLAttributesRead skips absent attributes.
				If HasGuid Then .WriteAttributeString("guid", Guid)
				If HasURI Then .WriteAttributeString("uri", URI)
			End With
			XMLAttributesWrite = True
		Catch ex As Exception
			Utilities.ErrorFormShow(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Exception", ex)
			XMLAttributesWrite = False
		End Try
	End Function

	#End Region 'Methods - Internal


	#Region "Properties - Internal"

	Friend Property URI() As String
		Get
			URI = s__URI
		End Get
		Set(value As String)
			' The value is trimmed on assignment, so assigning Nothing throws.
			s__URI = value.Trim
		End Set
	End Property
	Friend ReadOnly Property HasURI() As Boolean
		Get
			HasURI = Not String.IsNullOrEmpty(URI.Trim)
		End Get
	End Property


	Friend Property Tip() As String
		Get
			Tip = s__Tip
		End Get
		Set(value As String)
			s__Tip = value
			' Clears the cache so that the next read of TipResolved resolves the new tip.
			TipResolved = Nothing
		End Set
	End Property
	Friend ReadOnly Property HasTip() As Boolean
		Get
			HasTip = Not String.IsNullOrEmpty(s__Tip.Trim)
		End Get
	End Property
	''' <summary>
	''' Resolved lazily: the tip is copied, its text tokens are replaced, and then it is localised.
	''' The result is cached until Tip is set. Assigning any value to this property only clears the
	''' cache and does not store that value.
	''' </summary>
	Friend Property TipResolved() As String
		Get
			If s__TipResolved Is Nothing Then
				s__TipResolved = Tip
				ThisApp.TextTokens.StringResolve(s__TipResolved)
				ThisApp.Localiser.ResolveValue(s__TipResolved, TriState.True)
			End If
			TipResolved = s__TipResolved
		End Get
		Set(value As String)
			s__TipResolved = Nothing
		End Set
	End Property
	Friend Overridable Sub UpdateUnlicensed()
		' A button that its level does not allow to be enabled has its action replaced by
		' "EditLicence".
		If Not CanEnableByLevel Then Action = "EditLicence"
	End Sub

	Friend ReadOnly Property IsUndoable() As Boolean
		Get
			Return Utilities.TriStateToBoolean(b__IsUndoable)
		End Get
	End Property
	''' <summary>
	''' With b_Raw True you get the trimmed stored caption. With b_Raw False, an empty caption on an
	''' undoable button falls back to CaptionResolved. For example, with a stored "" and IsUndoable
	''' True, UndoCaption(False) returns CaptionResolved while UndoCaption(True) returns "". The
	''' setter stores the value untrimmed, and only when b_Raw is True.
	''' </summary>
	Friend Property UndoCaption(ByVal b_Raw As Boolean) As String
		Get
			UndoCaption = s__UndoCaption.Trim
			If (Not b_Raw _
			 And (String.IsNullOrEmpty(UndoCaption) _
			 And IsUndoable)) Then UndoCaption = CaptionResolved
		End Get
		Set(value As String)
			If b_Raw Then s__UndoCaption = value
		End Set
	End Property
	''' <summary>
	''' The cache is filled on first read using whichever b_Raw was passed then. Later reads return
	''' that cache whatever b_Raw is, until the setter clears it. Unlike the tip, this text is
	''' localised with TriState.False.
	''' </summary>
	Friend Property UndoCaptionResolved(ByVal b_Raw As Boolean) As String
		Get
			If s__UndoCaptionResolved Is Nothing Then
				s__UndoCaptionResolved = UndoCaption(b_Raw)
				ThisApp.TextTokens.StringResolve(s__UndoCaptionResolved)
				ThisApp.Localiser.ResolveValue(s__UndoCaptionResolved, TriState.False)
			End If
			UndoCaptionResolved = s__UndoCaptionResolved
		End Get
		Set(s_Nothing As String)
			s__UndoCaptionResolved = Nothing
		End Set
	End Property

	Friend Function CheckedMode() As Commons.EnumConditionMode
		CheckedMode = e__CheckedMode
	End Function
	Friend ReadOnly Property CheckedArgs() As String()
		Get
			CheckedArgs = s__CheckedArgs
		End Get
	End Property
	Friend ReadOnly Property CheckedArgsResolved() As String()
		Get
			CheckedArgsResolved = s__CheckedArgsResolved
		End Get
	End Property
	Friend Sub SetCheckedArgs(ByVal s_Checked As String)
		' The mode, the raw array and the resolved array are all filled by reference in one call,
		' so they stay consistent.
		SetConditionArgs(s_Checked, e__CheckedMode, s__CheckedArgs, s__CheckedArgsResolved)
	End Sub
	Friend Overridable Sub UpdateChecked(ByVal m_Document As Document, ByVal m_Object As DocumentObject, _
		ByRef b_Checked As Boolean)
		' The basic evaluator is asked first, and the admin evaluator only if the basic one
		' returns False. If neither returns True, b_Checked is forced to False.
		If Not BasicActions.BasicActionEvaluateCondition(m_Document, m_Object, ThisApp, _
			Commons.EnumActionTypes.act_None, CheckedMode, CheckedArgsResolved, b_Checked) AndAlso _
		 Not AdminActions.AdminActionEvaluateCondition(m_Document, m_Object, ThisApp, _
			Commons.EnumActionTypes.act_None, CheckedMode, CheckedArgsResolved, b_Checked) Then _
				b_Checked = False
	End Sub

	Friend Sub CommandSetImage(ByRef m_Command As Command, ByVal s_ImageResolved As String)
		' Nothing is set unless the path is non-empty and the file exists.
		If Not String.IsNullOrEmpty(s_ImageResolved) AndAlso IO.File.Exists(s_ImageResolved) Then
			Dim s_File As String = IO.Path.GetFileName(s_ImageResolved)
			Dim s_Dir As String = IO.Path.GetDirectoryName(s_ImageResolved)
			If Not s_File.StartsWith(My.Resources.T_LargeImage) Then
				' Images don't come in pairs. Assume they're small icons.
				m_Command.ImagePath = s_ImageResolved
			Else
				' Common image filename scheme. Assume that both sizes exist.
				m_Command.LargeImagePath = s_ImageResolved
				' The small-image path is built by replacing the large-image token in the file
				' name, and it is used only if FileResolve succeeds. Without that, the command
				' keeps only its large image.
				s_ImageResolved = _
					IO.Path.Combine(s_Dir, s_File.Replace(My.Resources.T_LargeImage, My.Resources.T_SmallImage))
				If Utilities.FileResolve(s_ImageResolved, ThisApp.AppInfo) Then _
					m_Command.ImagePath = s_ImageResolved
			End If
		End If
	End Sub

	#End Region 'Properties - Internal


	#Region "Fields - Private"

	Private s__URI As String = String.Empty

	Protected s__Tip As String = String.Empty
	Private s__TipResolved As String = Nothing
	''' <summary>
	''' Stays UseDefault until the XML is read or SetDefaults runs. IsUndoable turns it into a
	''' Boolean.
	''' </summary>
	Protected b__IsUndoable As TriState = TriState.UseDefault
	Private s__UndoCaption As String = String.Empty
	''' <summary>
	''' Nothing means "not resolved yet". An empty string is a valid cached result.
	''' </summary>
	Private s__UndoCaptionResolved As String = Nothing

	Private e__CheckedMode As Commons.EnumConditionMode = Commons.EnumConditionMode.con_None
	''' <summary>
	''' Starts as empty arrays, so serialising and evaluating work before SetCheckedArgs is ever
	''' called.
	''' </summary>
	Private s__CheckedArgs() As String = {}
	Private s__CheckedArgsResolved() As String = {}

	#End Region 'Fields - Private

End Class
