''' <summary>
''' Keeps a dictionary of Licence objects keyed by FLA. LoadFromSettings fills it from a
''' pipe-separated user setting, SaveToSettings writes it back, and Flush empties the setting before
''' reloading. Level queries go through the default FeatureLevel property, which counts a licence
''' only when its status is valid, and FeatureLevelCheck compares those levels with a target.
''' PwEncode turns an eight-character string into a magic-prefixed 31-character string of letters
''' and digits. PwDecode reverses it by wrapping its input in T_PwEncode markers and passing it to
''' PwEncode, which picks its direction from that wrapping.
''' </summary>
Friend Class Licences
	Implements System.IDisposable
	Public Const T_PwEncode As String = "??"
	Public Const T_PwMagic As String = "j8Hw"
	Friend Const N_PwEncode As Integer = 8
	Friend Const N_PwEncoded As Integer = 27
	Private e__FeatureLevelClamp As Licence.enumFeatureLevel = Licence.enumFeatureLevel.flv_None
	Private o__Licences As Dictionary(Of String, Licence)
	Private b_DisposedValue As Boolean

#Region "Property Getters"

	''' <summary>
	''' Creates the dictionary on first use, so it never returns Nothing, even after Dispose has
	''' released it.
	''' </summary>
	Friend ReadOnly Property LicenceItems As Dictionary(Of String, Licence)
		Get
			If o__Licences Is Nothing Then o__Licences = New Dictionary(Of String, Licence)()
			Return o__Licences
		End Get
	End Property

#End Region

#Region "Methods"

	Friend Function HasLicences() As Boolean

		Return LicenceItems.Count > 0

	End Function

	''' <summary>
	''' With b_HasLValue False any stored entry counts; with True the entry must also carry a
	''' non-empty LValue, so the empty M126 placeholder then fails.
	''' </summary>
	Friend Function HasLicence(s_FLA As String, Optional b_HasLValue As Boolean = False) As Boolean

		Dim b As Boolean = False
		If LicenceItems.ContainsKey(s_FLA) Then

			b = Not b_HasLValue Or (LicenceItems(s_FLA).LValue.Length > 0)

		End If

		Return b

	End Function

	''' <summary>
	''' This is the default property, so Me("M126") reads here; a missing entry and an entry whose
	''' status is not valid both give flv_Unlicensed.
	''' </summary>
	Friend Default ReadOnly Property FeatureLevel(s_FLA As String) As Licence.enumFeatureLevel
		Get
			Dim e As Licence.enumFeatureLevel = Licence.enumFeatureLevel.flv_Unlicensed
			If HasLicence(s_FLA) AndAlso LicenceItems(s_FLA).Status = Licence.EnumLStatus.lst_Valid Then e = LicenceItems(s_FLA).LFeatureLevel
			Return e
		End Get
	End Property

	Friend Function FeatureLevelCheck(s_FLA As String, e_TargetFeatureLevel As Licence.enumFeatureLevel) As Boolean

		'M126(Save) Clamp:
		If CInt(e_TargetFeatureLevel) >= 5 Then
			Return CInt(Me("M126")) >= CInt(e_TargetFeatureLevel)
		End If

		Return CInt(Me(s_FLA)) >= CInt(e_TargetFeatureLevel)

	End Function

	''' <summary>
	''' Level check of an element: the level is checked under s_FLA and, when s_DualLevelChar is
	''' given, also under the FLA it names in place of the first character.
	''' </summary>
	Friend Function FeatureLevelCheck(s_DualLevelChar As String, s_FLA As String, e_TargetFeatureLevel As Licence.enumFeatureLevel) As Boolean

		If Not FeatureLevelCheck(s_FLA, e_TargetFeatureLevel) Then Return False
		' For example, s_DualLevelChar "X" with s_FLA "M126" also checks the FLA that
		' StringCleanFLA makes of "X126", and both checks must pass.
		Return String.IsNullOrEmpty(s_DualLevelChar) OrElse FeatureLevelCheck(Utilities.StringCleanFLA(s_DualLevelChar & s_FLA.Substring(1)), e_TargetFeatureLevel)

	End Function

	Friend Sub Flush()

		'Similar to LoadFromSettings, but also clears settings:
		e__FeatureLevelClamp = Licence.enumFeatureLevel.flv_None
		' Clearing and saving the setting first means the reload finds nothing and keeps only the
		' M126 placeholder.
		My.Settings.Licence = String.Empty

		My.Settings.Save()

		LoadFromSettings()

	End Sub

	Friend Sub LoadFromSettings()

		'SaveToSettings is done by each Licence-change.
		'This is just the Initial load, or re-load.

		e__FeatureLevelClamp = Licence.enumFeatureLevel.flv_None

		Dim o_TempLicence As Licence

		' Any exception ends the load silently, keeping whatever entries were added so far.
		Try

			If HasLicences() Then LicenceItems.Clear() 'Called also from Flush, from scratch after flush

			Dim s_FLA As String

			' Segments are trimmed and empty ones skipped, so the empty LValue saved for the
			' placeholder does not come back as an entry.
			For Each s_LValue As String In Split(My.Settings.Licence, "|")
				s_LValue = s_LValue.Trim()

				If s_LValue.Length > 0 Then

					o_TempLicence = New Licence(Utilities.s__EmptyFLA, Utilities.MindManagerUserEmail(True), 0, 0)
					o_TempLicence.LValue = s_LValue

					' The key is read after LValue is assigned; when two stored values give the
					' same FLA, the first one wins.
					s_FLA = o_TempLicence.LFLA
					If Not LicenceItems.ContainsKey(s_FLA) Then LicenceItems.Add(s_FLA, o_TempLicence)

				End If

			Next

			' Ensures an M126 entry exists after a load that did not fail, so the redirect in
			' FeatureLevelCheck always finds an entry.
			If Not HasLicence("M126") Then
				'Add dummy log for Save with an Empty licence (not a licence at all):
				LicenceItems.Add("M126", New Licence("M126", Utilities.MindManagerUserEmail(True), 0, 0))
				LicenceItems("M126").LValue = String.Empty 'Empty value, so no registered settings exist yet, and no trial countdown started either,..
			End If

		Catch ex As Exception

		Finally

			o_TempLicence = Nothing

		End Try

	End Sub

	Friend Sub SaveToSettings()
		Dim s_NewLicences As String = String.Empty

		' Values are joined with "|" in dictionary order, which is the separator LoadFromSettings
		' splits on.
		For Each kvp_Licence As KeyValuePair(Of String, Licence) In LicenceItems
			If s_NewLicences.Length > 0 Then s_NewLicences &= "|"
			s_NewLicences &= kvp_Licence.Value.LValue
		Next
		My.Settings.Licence = s_NewLicences

		My.Settings.Save()
	End Sub

	Friend Function PwDecode(ByRef s_Input As String) As Boolean
		Dim b_Decoded As Boolean = False
		' Accepts only T_PwMagic followed by exactly N_PwEncoded characters; on success s_Input is
		' replaced by the decoded text, otherwise it is left unchanged.
		If s_Input.StartsWith(T_PwMagic) And s_Input.Length = T_PwMagic.Length + N_PwEncoded Then
			s_Input = PwEncode(String.Format("{0}{1}{0}", T_PwEncode, s_Input))
			b_Decoded = True
		End If
		Return b_Decoded
	End Function

	Friend Function PwEncode(s_Input As String) As String

		Dim s_CharLexicon As List(Of String) = New List(Of String)()
		Dim s_PwOutput As List(Of String) = New List(Of String)()

		' Positions in the N_PwEncoded-character body that hold the eight input characters, in
		' order.
		Dim a_i_ListFromPassword As Integer() = {6, 11, 25, 18, 13, 21, 9, 3}

		Dim i As Integer, s_EncodedChar As String

		Dim o_Random As System.Random = New Random()
		Dim b_DoDecode As Boolean = False

		Dim s_Output As String = String.Empty

		Try

			'Create list usable for encoding:
			For i = Asc("A") To Asc("Z")
				s_CharLexicon.Add(Chr(i))
			Next
			For i = Asc("a") To Asc("z")
				s_CharLexicon.Add(Chr(i))
			Next
			For i = Asc("0") To Asc("9")
				s_CharLexicon.Add(Chr(i))
			Next

			'Check for left and right codes:
			If s_Input.StartsWith(T_PwEncode) And s_Input.EndsWith(T_PwEncode) And s_Input.Length = N_PwEncoded + T_PwMagic.Length + 2 * T_PwEncode.Length Then
				s_Input = s_Input.Substring(T_PwEncode.Length, N_PwEncoded + T_PwMagic.Length)
				If s_Input.StartsWith(T_PwMagic) Then
					s_Input = s_Input.Substring(T_PwMagic.Length, N_PwEncoded)
					b_DoDecode = True
				End If
			End If

			'Check that all input is valid:
			For i = 0 To s_Input.Length - 1
				If Not s_CharLexicon.Contains(s_Input.Substring(i, 1)) Then
					s_Input = String.Empty
					Exit For
				End If
			Next

			If b_DoDecode Then

				For i = 0 To a_i_ListFromPassword.Length - 1
					s_EncodedChar = s_Input.Substring(a_i_ListFromPassword(i), 1)
					' Shifts forward by the character code of the lexicon entry one before the
					' position, undoing the backward shift used when encoding.
					s_EncodedChar = PTranslate(s_EncodedChar, s_CharLexicon, Asc(s_CharLexicon(a_i_ListFromPassword(i) - 1)))
					s_PwOutput.Add(s_EncodedChar)
				Next

			ElseIf s_Input.Length = a_i_ListFromPassword.Length Then

				'Init with random, but valid, content:
				For i = 1 To N_PwEncoded
					' Random filler keeps the positions not written below filled with letters or
					' digits.
					s_PwOutput.Add(s_CharLexicon(o_Random.Next(0, s_CharLexicon.Count - 1)))
				Next

				For i = 0 To s_Input.Length - 1
					s_EncodedChar = s_Input.Substring(i, 1)
					s_EncodedChar = PTranslate(s_EncodedChar, s_CharLexicon, -1 * Asc(s_CharLexicon(a_i_ListFromPassword(i) - 1)))
					s_PwOutput(a_i_ListFromPassword(i)) = s_EncodedChar
				Next

				s_Output = T_PwMagic

			Else
				'Input length mismatch

			End If

		Catch ex As Exception
			s_PwOutput.Clear()
		End Try
		' Decoding returns only the eight recovered characters, because s_Output stays empty;
		' encoding puts T_PwMagic before the body.
		Return s_Output & Join(s_PwOutput.ToArray(), "")

	End Function

	''' <summary>
	''' Moves s_Input i_Translate places around the lexicon and wraps in either direction; with 62
	''' entries, index 60 plus 5 gives 65, which becomes 3. It returns "?" unless s_Input is a
	''' single character.
	''' </summary>
	Private Function PTranslate(s_Input As String, ByRef s_Lexicon As List(Of String), i_Translate As Integer) As String
		Dim s_Output As String = "?"
		Try
			If s_Input.Length = 1 Then
				Dim i As Integer = s_Lexicon.IndexOf(s_Input) + i_Translate
				If i_Translate > 0 Then
					While i >= s_Lexicon.Count
						i -= s_Lexicon.Count
					End While
				ElseIf (i_Translate < 0) Then
					While i < 0
						i += s_Lexicon.Count
					End While
				End If
				s_Output = s_Lexicon(i)
			End If
		Catch ex As Exception

		End Try
		Return s_Output
	End Function

	Friend Sub New()
	End Sub

	Protected Overridable Sub Dispose(b_Disposing As Boolean)
		' Guards against repeated calls; the flag is set even when b_Disposing is False and
		' nothing is released.
		If Not Me.b_DisposedValue Then
			If b_Disposing Then

				'Dispose managed state (managed objects).
				If Me.o__Licences IsNot Nothing Then
					Me.o__Licences.Clear()
					Me.o__Licences = Nothing
				End If

			End If

		End If
		Me.b_DisposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Me.Dispose(True)
		' Tell GC that Finalizer is no longer necessary.
		GC.SuppressFinalize(Me)
	End Sub

#End Region

End Class
