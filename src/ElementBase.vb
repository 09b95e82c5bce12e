Imports System.Xml

Friend MustInherit Class ElementBase
	' Base class for hidden Element definitions
	' -----------------------------------------

	' Derived classes should:
	' - DO NOT include constructors since this base class is abstract.

#Region "Properties and Variables - ID"

	Protected i__ID As Long = 0 ' ID (eg 13)
	''' <summary>
	''' Element ID
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Overridable Property ID As Long
		Get
			Return i__ID
		End Get
		Set(ByVal l_ID As Long)
			i__ID = l_ID
		End Set
	End Property

	Friend Overridable Sub SetDefaults()
		' Invoked if a new record was created by clicking the Add button
	End Sub

	Protected i__Index As Integer = 1 ' Sequential number representing order in collection, also used when hashing. Must be unique within each collection.
	''' <summary>
	''' Element Sequencing Index
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Property Index As Integer
		Get
			Return i__Index
		End Get
		Set(ByVal i_Index As Integer)
			i__Index = i_Index
		End Set
	End Property

	Private b__ExcludeFromHash As Boolean = False
	''' <summary>
	''' Exclude Element from XML Hash
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Property ExcludeFromHash As Boolean
		Get
			Return b__ExcludeFromHash
		End Get
		Set(ByVal b_Exclude As Boolean)
			b__ExcludeFromHash = b_Exclude
		End Set
	End Property

#End Region

#Region "Export and Import Functions"

	''' <summary>
	''' Read the common set of Element XML attributes that apply to all writeable Elements.
	''' </summary>
	''' <param name="o_XMLReader"></param>
	''' <remarks>Attributes: DisplayLevel, EnableLevel, Caption, Shortcut, Image, Guid</remarks>
	Friend Overridable Sub XMLAttributesRead(ByRef o_XMLReader As XmlReader)

		' Remarks: This should be overriden in child classes to include any other attributes

		If o_XMLReader.MoveToAttribute("displayLevel") Then
			' ReadContentAsInt throws when the attribute is not an integer. Attributes that are
			' missing leave the current values as they are.
			DisplayLevel = Utilities.IntegerToFeatureLevel(o_XMLReader.ReadContentAsInt)
		End If

		If o_XMLReader.MoveToAttribute("enableLevel") Then
			EnableLevel = Utilities.IntegerToFeatureLevel(o_XMLReader.ReadContentAsInt)
		End If

		If o_XMLReader.MoveToAttribute("caption") Then
			' Caption and shortcut are written to their fields, not through the properties, so
			' reading XML neither resets ID nor clears the cached resolved caption.
			s__Caption = o_XMLReader.ReadContentAsString
		End If

		If o_XMLReader.MoveToAttribute("shortcut") Then
			s__Shortcut = o_XMLReader.ReadContentAsString
		End If

		If o_XMLReader.MoveToAttribute("image") Then
			Image = o_XMLReader.ReadContentAsString
		End If

		If o_XMLReader.MoveToAttribute("guid") Then
			Guid = o_XMLReader.ReadContentAsString
		End If

	End Sub

#End Region

#Region "GUID"

	Private s__Guid As String = String.Empty
	Friend Property Guid As String
		Get
			Return s__Guid
		End Get
		Set(value As String)
			s__Guid = value
		End Set
	End Property

	Friend ReadOnly Property HasGuid As Boolean
		Get
			Return Not String.IsNullOrEmpty(Guid)
		End Get
	End Property

#End Region

#Region "Properties and Variables - Related App"

	Protected o__ThisApp As App = Nothing

	''' <summary>
	''' Object reference to the App that this Element belongs to
	''' </summary>
	''' <returns>App</returns>
	''' <remarks></remarks>
	Friend ReadOnly Property ThisApp() As App
		Get
			Return o__ThisApp
		End Get
	End Property

#End Region

#Region "Validation"

	Protected b__IsValid As Boolean = False
	Friend Property IsValid As Boolean
		Get
			Return b__IsValid
		End Get
		Set(ByVal b_IsValid As Boolean)
			b__IsValid = b_IsValid
		End Set
	End Property

	Friend Overridable Function Validate(ByRef s_Errors As String, ByRef s_Warnings As String) As Boolean
		' Validates the Element definition

		' Remarks: This has been given the same visibility as parent Class and included in base class to avoid problems with AppValidate recursion
		IsValid = True

		Return IsValid
	End Function

#End Region

#Region "Properties and Variables - Caption"

	' Caption label that will be displayed in Outline, Dialog, Menu. May be localised.
	Protected s__Caption As String = "Caption"

	Friend Property Caption() As String
		Get
			Return s__Caption
		End Get
		Set(ByVal s_Caption As String)
			' Remarks: Token string
			s__Caption = s_Caption
			s__CaptionResolved = Nothing

			' An element with no App keeps its ID when the caption changes.
			If Not ThisApp Is Nothing Then
				If ThisApp.IsBaseApp Then
					' Obsolete Action definitions are detected by the lack of valid ID
					' Setting to zero prevents old Actions from masking corresponding new Actions when saving base definitions
					ID = 0
				End If
			End If
		End Set
	End Property

	Friend ReadOnly Property HasCaption() As Boolean
		Get
			Return Not String.IsNullOrEmpty(Caption.Trim)
		End Get
	End Property

	Private s__CaptionResolved As String = Nothing
	Friend ReadOnly Property CaptionResolved() As String
		Get
			' The resolved caption is cached and recomputed only while it is empty. The Caption
			' setter clears it so a new caption is resolved again.
			If String.IsNullOrEmpty(s__CaptionResolved) Then
				s__CaptionResolved = Caption
				If Not ThisApp Is Nothing Then
					' Tokens are resolved before localisation. Without an App, the raw caption is
					' returned as it is.
					ThisApp.TextTokens.StringResolve(s__CaptionResolved, False, False)
					ThisApp.Localiser.ResolveValue(s__CaptionResolved, TriState.False)
				End If
			End If

			Return s__CaptionResolved
		End Get
	End Property

	Protected s__Shortcut As String = String.Empty
	Friend Property Shortcut() As String
		Get
			Return s__Shortcut.Trim
		End Get
		Set(ByVal s_Shortcut As String)
			s__Shortcut = s_Shortcut
		End Set
	End Property

	Friend ReadOnly Property HasShortcut() As Boolean
		Get
			Return Not String.IsNullOrEmpty(s__Shortcut.Trim)
		End Get
	End Property

	''' <summary>
	''' Generates display Caption with Shortcut for Menus etc
	''' </summary>
	''' <returns></returns>
	Friend Overridable Function CaptionWithShortcut() As String
		' Remarks: Appends shortcut to caption, if feasible
		Dim s_Caption As String = CaptionResolved

		If HasShortcut Then
			' Only the first character of the trimmed shortcut is used as the key.
			Dim s_Key As String = Shortcut.Substring(0, 1)
			' A caption that already holds an ampersand keeps its own marker. The match is
			' case-sensitive, so shortcut "m" does not mark "Map".
			If Not s_Caption.Contains("&") AndAlso s_Caption.Contains(s_Key) Then
				' Add Shortcut indicator with first match
				Dim i_Index As Integer = s_Caption.IndexOf(s_Key)
				' Example: with caption "Open Map" and shortcut "M", IndexOf returns 5, so the
				' result is "Open &Map". Only the first occurrence is marked.
				s_Caption = s_Caption.Substring(0, i_Index) & "&" & s_Caption.Substring(i_Index, s_Caption.Length - i_Index)
			End If
		End If

		Return s_Caption
	End Function

#End Region

#Region "Properties and Variables - Image"

	Protected s__Image As String = String.Empty ' Path to Image file
	Friend Property Image() As String
		Get
			Dim s_Image As String = s__Image
			' An unset image falls back to the placeholder name, so callers always get a file
			' name.
			If String.IsNullOrEmpty(s_Image) Then s_Image = "_16_None.png"
			Return s_Image
		End Get
		Set(ByVal s_Image As String)
			s__Image = s_Image
		End Set
	End Property

	Friend ReadOnly Property HasImage() As Boolean
		Get
			Return Not String.IsNullOrEmpty(Image)
		End Get
	End Property

	Protected s__ImageResolved As String = String.Empty
	Friend ReadOnly Property ImageResolved() As String
		Get
			If String.IsNullOrEmpty(s__ImageResolved) Then
				' The result is reused while non-empty. If the file cannot be resolved, the
				' placeholder image is resolved instead.
				s__ImageResolved = ThisApp.TextTokens.StringResolveThis(Image, False, False)

				If Not Utilities.FileResolve(s__ImageResolved, ThisApp) Then
					s__ImageResolved = "_16_None.png"
					Utilities.FileResolve(s__ImageResolved, ThisApp)
				End If
			End If

			Return s__ImageResolved
		End Get
	End Property

#End Region

#Region "Properties and Variables - EnableLevel and DisplayLevel"

	Private e__EnableLevel As Licence.enumFeatureLevel = Licence.enumFeatureLevel.flv_Unlicensed
	Friend Property EnableLevel As Licence.enumFeatureLevel
		Get
			Return e__EnableLevel
		End Get
		Set(value As Licence.enumFeatureLevel)
			e__EnableLevel = value
		End Set
	End Property

	Friend Overridable ReadOnly Property CanEnableByLevel As Boolean
		Get
			Dim b_Ok As Boolean = True
			' Any EnableLevel above zero requires a licence check, as DisplayLevel does.
			If EnableLevel > 0 Then
				b_Ok = Commons.o__Licences.FeatureLevelCheck(ThisApp.DualLevelChar, ThisApp.FLA(True), EnableLevel)
			End If

			Return b_Ok
		End Get
	End Property

	Private e__DisplayLevel As Licence.enumFeatureLevel = Licence.enumFeatureLevel.flv_Unlicensed
	Friend Property DisplayLevel As Licence.enumFeatureLevel
		Get
			Return e__DisplayLevel
		End Get
		Set(value As Licence.enumFeatureLevel)
			e__DisplayLevel = value
		End Set
	End Property

	Friend Overridable ReadOnly Property CanDisplayByLevel As Boolean
		Get
			Dim b_Ok As Boolean = True
			' Any DisplayLevel above zero requires a licence check. Zero or below displays without
			' one.
			If DisplayLevel > 0 Then
				b_Ok = Commons.o__Licences.FeatureLevelCheck(ThisApp.DualLevelChar, ThisApp.FLA(True), DisplayLevel)
			End If

			Return b_Ok
		End Get
	End Property

#End Region

End Class
