Friend MustInherit Class DisplayBase
	Inherits ElementBase
	' Base class for interface elements that can be displayed
	' -------------------------------------------------------

	' Derived classes should:
	' - DO NOT include constructors since this base class is abstract.

#Region "Display Properties and Variables"

	''' <summary>
	''' Until a condition is set, the mode is con_None with a single empty argument.
	''' </summary>
	Protected e__DisplayedMode As Commons.EnumConditionMode = Commons.EnumConditionMode.con_None

	'Conditional Display Type and Arguments
	Protected s__DisplayedArgs() As String = New String() {""}
	Protected s__DisplayedArgsResolved() As String = New String() {""}

#End Region

	''' <summary>
	''' New records start with the Always condition, which is set after the base defaults.
	''' </summary>
	Friend Overrides Sub SetDefaults()
		MyBase.SetDefaults()

		' Default to Always displayed
		SetDisplayedArgs("Always")
	End Sub

#Region "Display Functions"

	Friend Function DisplayedMode() As Commons.EnumConditionMode
		Return e__DisplayedMode
	End Function

	''' <summary>
	''' The stored array itself is returned, so a caller that changes its elements changes this
	''' element's condition.
	''' </summary>
	Friend ReadOnly Property DisplayedArgs() As String()
		Get
			Return s__DisplayedArgs
		End Get
	End Property

	Friend ReadOnly Property DisplayedArgsResolved() As String()
		Get
			Return s__DisplayedArgsResolved
		End Get
	End Property

	''' <summary>
	''' Sets the condition for displaying the Menu, a Ribbon Tab, Outline element, Legend or Action
	''' </summary>
	''' <remarks>Possible values include:
	''' "Always", "Never",
	''' "Topic", "DocObject", "TopicNotes"</remarks>
	Friend Sub SetDisplayedArgs(ByVal s_Displayed As String)
		SetConditionArgs(s_Displayed, e__DisplayedMode, s__DisplayedArgs, s__DisplayedArgsResolved)
	End Sub

	Friend Function CanDisplay() As Boolean
		' Remarks: Displayed by feature level + condition evaluation shared between Action, DisplayedBase, LegendItemDef
		Dim b_Displayed As Boolean = False

		' If the level check fails, the element is hidden and no condition is evaluated.
		If CanDisplayByLevel Then
			' The basic evaluator is tried first and the admin evaluator second. Each returns True
			' only when it handles the mode, and writes the outcome into b_Displayed.
			If BasicActions.BasicActionEvaluateCondition(Nothing, Nothing, ThisApp, Commons.EnumActionTypes.act_None, DisplayedMode, DisplayedArgsResolved, b_Displayed) Then
				' OK
			ElseIf AdminActions.AdminActionEvaluateCondition(Nothing, Nothing, ThisApp, Commons.EnumActionTypes.act_None, DisplayedMode, DisplayedArgsResolved, b_Displayed) Then
				' OK

			Else
				' A mode that neither evaluator handles leaves the element visible.
				b_Displayed = True

			End If
		End If

		Return b_Displayed
	End Function

	Protected Sub SetConditionArgs(ByVal s_Condition As String, ByRef e_ConditionMode As Commons.EnumConditionMode, ByRef s_ConditionArgs() As String, ByRef s_ConditionArgsResolved() As String)

		' An empty or Nothing condition gives the mode con_None and a single empty raw argument.
		If String.IsNullOrEmpty(s_Condition) Then
			ReDim s_ConditionArgs(0)
			s_ConditionArgs(0) = ""
			ReDim s_ConditionArgsResolved(0)
			s_ConditionArgsResolved(0) = ""
			e_ConditionMode = Commons.EnumConditionMode.con_None

			Exit Sub
		End If

		' Deserialise Args
		Utilities.ArgsDeserialise(ThisApp.ReadSchema, s_Condition, s_ConditionArgs)
		' The condition is deserialised twice, into separate arrays. Resolving tokens in the
		' second array then leaves the raw arguments unchanged for saving or editing.
		Utilities.ArgsDeserialise(ThisApp.ReadSchema, s_Condition, s_ConditionArgsResolved)

		' Set mode
		Dim s_KeyWord As String = Utilities.StringCleanKeyword(Utilities.StringCleanKeyword(s_ConditionArgs(0)))

		' Both sides pass through StringCleanKeyword, so matching follows whatever normalisation
		' it applies. A keyword that matches no branch leaves the mode as it was passed in.
		If s_KeyWord = Utilities.StringCleanKeyword("Always") Then
			' Remarks: Item is visible
			e_ConditionMode = Commons.EnumConditionMode.con_Always

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("Never") Then
			' Remarks: Item is not visible
			e_ConditionMode = Commons.EnumConditionMode.con_Never

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("MacrosEnabled") Then
			' Remarks: Macros must be enabled
			e_ConditionMode = Commons.EnumConditionMode.con_MacrosEnabled

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("Map") Then
			' Remarks: Map must be open
			e_ConditionMode = Commons.EnumConditionMode.con_Map

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("MapNoSelection") Then
			' Remarks: Map must be open and no selections
			e_ConditionMode = Commons.EnumConditionMode.con_MapNoSelection

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("SavedMap") Then
			' Remarks: Map must be open and saved
			e_ConditionMode = Commons.EnumConditionMode.con_SavedMap

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("Topics") Then
			' Remarks: Visible if one or more Topics are selected
			e_ConditionMode = Commons.EnumConditionMode.con_Topics

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("Topic") Then
			' Remarks: Visible if one Topic is selected
			e_ConditionMode = Commons.EnumConditionMode.con_Topic

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("2Topics") Then
			' Remarks: Visible if two Topics are selected
			e_ConditionMode = Commons.EnumConditionMode.con_2Topics

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("CentralTopic") Then
			' Remarks: Visible if Central Topic is selected
			e_ConditionMode = Commons.EnumConditionMode.con_CentralTopic

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("MainTopic") Then
			' Remarks: Visible if Main Topic is selected
			e_ConditionMode = Commons.EnumConditionMode.con_MainTopic

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("FloatingTopic") Then
			' Remarks: Visible if a Floating Topic is selected
			e_ConditionMode = Commons.EnumConditionMode.con_FloatingTopic

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("CalloutTopic") Then
			' Remarks: Visible if a Callout Topic is selected
			e_ConditionMode = Commons.EnumConditionMode.con_CalloutTopic

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("Relationship") Then
			' Remarks: Visible if Relationship is selected
			e_ConditionMode = Commons.EnumConditionMode.con_Relationship

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("DocObject") Then
			' Remarks: Visible if acceptable DocObject is selected
			e_ConditionMode = Commons.EnumConditionMode.con_DocObject

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("DocObjects") Then
			' Remarks: Visible if acceptable DocObjects are selected
			e_ConditionMode = Commons.EnumConditionMode.con_DocObjects

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("TopicNotes") Then
			' Remarks: Visible if acceptable TopicNotes are selected
			e_ConditionMode = Commons.EnumConditionMode.con_TopicNotes

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("MMAttribute") Then
			' Remarks: Visible if attribute is set to "True"
			e_ConditionMode = Commons.EnumConditionMode.con_MMAttribute

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("MapAttribute") Then
			' Remarks: Visible if attribute is set to "True"
			e_ConditionMode = Commons.EnumConditionMode.con_MapAttribute

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("ConfigurationMap") Then
			' Remarks: Visible if Map Type = "App Configuration"
			e_ConditionMode = Commons.EnumConditionMode.con_ConfigurationMap

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("InstallerMap") Then
			' Remarks: Visible if Map Type = "App Installation" + Installation mapid, expired, deprecated checks
			e_ConditionMode = Commons.EnumConditionMode.con_InstallerMap

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("InstallerMapNoBlock") Then
			' Remarks: Visible if Map Type = "App Installation" + Installation mapid, but no expired, deprecated checks
			e_ConditionMode = Commons.EnumConditionMode.con_InstallerMapNoBlock

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("TopicAttribute") Then
			' Remarks: Visible if attribute is set to "True"
			e_ConditionMode = Commons.EnumConditionMode.con_TopicAttribute

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("TreeAttribute") Then
			' Remarks: Visible if attribute is set to "True"
			e_ConditionMode = Commons.EnumConditionMode.con_TreeAttribute


		ElseIf s_KeyWord = Utilities.StringCleanKeyword("TopicProperty") Then
			' Remarks: Visible if Topic Property equals "True"
			e_ConditionMode = Commons.EnumConditionMode.con_TopicProperty

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("Token") Then
			' Remarks: Visible if token evaluates to "True"
			e_ConditionMode = Commons.EnumConditionMode.con_Token

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("AppToken") Then
			' Superceded by "Token"
			' Remarks: Visible if token evaluates to "True"
			e_ConditionMode = Commons.EnumConditionMode.con_AppToken

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("FeatureLevel") Then
			' Remarks: Visible if feature level is set to "True"
			e_ConditionMode = Commons.EnumConditionMode.con_FeatureLevel

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("AttachedMacro") Then
			' Remarks: Visible macro object is set
			e_ConditionMode = Commons.EnumConditionMode.con_AttachedMacro

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("CentralTopicMacro") Then
			' Remarks: Visible macro object is set
			e_ConditionMode = Commons.EnumConditionMode.con_CentralTopicMacro

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("SessionLogActive") Then
			' Remarks: Debugging session logging active  
			e_ConditionMode = Commons.EnumConditionMode.con_SessionLogActive

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("HasReadWriteApps") Then
			' Remarks: Visible if map has one or readwrite mapids
			e_ConditionMode = Commons.EnumConditionMode.con_ReadWriteApps

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("IsReadWriteApp") Then
			' Remarks: Visible if map has current readwrite mapid (but not both)
			e_ConditionMode = Commons.EnumConditionMode.con_ReadWriteApp

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("HasReadOnlyApps") Then
			' Remarks: Visible if map has one or more readonly mapids
			e_ConditionMode = Commons.EnumConditionMode.con_ReadOnlyApps

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("HasApp") Then
			' Remarks: Visible if map has a certain mapid
			e_ConditionMode = Commons.EnumConditionMode.con_HasApp

		ElseIf s_KeyWord = Utilities.StringCleanKeyword("AppLang") Then
			' Remarks: Visible if app language is the specifieid language
			e_ConditionMode = Commons.EnumConditionMode.con_AppLang
		End If

		' Resolve tokens and localise
		For i_Index As Integer = 0 To UBound(s_ConditionArgsResolved)
			' Every resolved argument is processed, including the keyword. Tokens are resolved
			' before localisation, the same order used for captions.
			ThisApp.TextTokens.StringResolve(s_ConditionArgsResolved(i_Index))
			ThisApp.Localiser.ResolveValue(s_ConditionArgsResolved(i_Index))
		Next
	End Sub

#End Region

End Class
