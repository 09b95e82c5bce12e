''' <summary>
''' Picks the current language's entry out of token values that hold one entry per language, for a
''' single App. AppLang comes from the App's "this.app.lang" token, or from the base app's "mm.lang"
''' when that is empty. CanResolveValues reads "this.app.langs" and works out its delimiter and the
''' position of AppLang in that list. ResolveValue, AppLangs and AppLangIndex all depend on that
''' result. Every derived value is cached until Reset runs, which the AppLang setter calls after it
''' changes the token.
''' </summary>
Friend Class Localiser
    Implements IDisposable

#Region "Member Variabes"

    Private o__App As App

    ''' <summary>
    ''' Found by CanResolveValues from the "this.app.langs" text. It is a space until then, and
    ''' ResolveValue splits values with it.
    ''' </summary>
    Private c__Delimiter As Char

    Private s__AppLang As String = String.Empty
    ''' <summary>
    ''' UseDefault means not yet computed. Both TriState caches are computed once and then kept
    ''' until Reset.
    ''' </summary>
    Private b__IsDefault As TriState = TriState.UseDefault
    Private b__CanResolveValues As TriState = TriState.UseDefault
    Private s__AppLangs As String()
    ''' <summary>
    ''' Position of AppLang within s__AppLangs, or -1 while no match has been found.
    ''' </summary>
    Private i__AppLangIndex As Integer = -1

    Private b_DisposedValue As Boolean

#End Region

#Region "Constructors"

    Friend Sub New(ByVal o_App As App)
        o__App = o_App
    End Sub

#End Region

    ''' <summary>
    ''' Returns every cache to its "not computed" state, so the next read recomputes it from the
    ''' current tokens.
    ''' </summary>
    Friend Sub Reset()
        c__Delimiter = " "c
        s__AppLang = String.Empty
        b__IsDefault = TriState.UseDefault
        b__CanResolveValues = TriState.UseDefault
        s__AppLangs = Nothing
        i__AppLangIndex = -1
    End Sub

#Region "Detect Content Values"

    Friend ReadOnly Property DefaultAppLang As String
        Get
            Return o__BaseApp.TextTokens.TokenResolveThis("mm.lang", False)
        End Get
    End Property

#End Region

#Region "AppLang"

    Friend Property AppLang As String
        ' NOTE: A Null String means "AppLang = DefaultAppLang"
        Get
            ' An empty cache means not yet resolved. Once resolved it holds a non-empty value, so
            ' the tokens are read only once per Reset.
            If String.IsNullOrEmpty(s__AppLang) Then
                ' Get the value
                If o__App.TextTokens.HasToken("this.app.lang") Then s__AppLang = o__App.TextTokens.TokenResolveThis("this.app.lang", False)
                If String.IsNullOrEmpty(s__AppLang) Then s__AppLang = DefaultAppLang
            End If
            Return s__AppLang
        End Get
        Set(ByVal value As String)
            ' Storing an empty token for the default language lets the getter fall back to
            ' whatever "mm.lang" currently resolves to.
            If value = DefaultAppLang Then value = String.Empty
            o__App.TextTokens.SetToken("this.app.lang", value)
            ' The delimiter, the index and IsDefault all depend on AppLang, so they must be
            ' recomputed.
            Reset()
        End Set
    End Property

    Friend ReadOnly Property IsDefault As Boolean
        Get
            If b__IsDefault = TriState.UseDefault Then
                If AppLang = DefaultAppLang Then
                    b__IsDefault = TriState.True
                Else
                    b__IsDefault = TriState.False
                End If
            End If
            Return TriStateToBoolean(b__IsDefault)
        End Get
    End Property

#End Region

#Region "Resolve Values"

    ''' <summary>
    ''' Example: langs "en-US|de-DE" with AppLang "de-DE" gives delimiter "|" and index 1, so
    ''' "Hello|Hallo" becomes "Hallo". A value without the delimiter is left untouched, line breaks
    ''' included.
    ''' </summary>
    Friend Sub ResolveValue(ByRef s_TokenValue As String, Optional ByVal b_Multiline As TriState = TriState.UseDefault)
        If Not String.IsNullOrEmpty(s_TokenValue) AndAlso CanResolveValues() Then
            If s_TokenValue.Contains(CStr(c__Delimiter)) Then
                ' Split
                Dim a_Values As String() = s_TokenValue.Split(c__Delimiter)
                ' Return the required Value
                If a_Values.GetUpperBound(0) >= i__AppLangIndex Then
                    s_TokenValue = a_Values(i__AppLangIndex)
                Else
                    s_TokenValue = a_Values(0)
                End If
                ' Only an explicit False removes every CRLF. UseDefault and True keep inner line
                ' breaks and trim only the leading and trailing ones.
                If b_Multiline = TriState.False Then
                    s_TokenValue = s_TokenValue.Replace(vbCrLf, "")
                Else
                    If s_TokenValue.Contains(vbCrLf) Then
                        ' Remove extra line endings
                        While s_TokenValue.StartsWith(vbCrLf)
                            s_TokenValue = Right(s_TokenValue, Len(s_TokenValue) - Len(vbCrLf))
                        End While
                        While s_TokenValue.EndsWith(vbCrLf)
                            s_TokenValue = Left(s_TokenValue, Len(s_TokenValue) - Len(vbCrLf))
                        End While
                    End If
                End If
            End If
        End If
    End Sub

    Friend Sub ResolveTokenName(ByRef s_TokenName As String)
        ' TokenNames need to be in Lower Case
        s_TokenName = StringCleanTokenName(s_TokenName)
        ' Both sides go through StringCleanTokenName so they compare in the same cleaned form. The
        ' placeholder is replaced by the lower-cased AppLang.
        If s_TokenName.Contains(StringCleanTokenName("ie-TF")) Then
            ' The TokenName may contain AppLang
            Dim s_LangTokenName As String = s_TokenName.Replace(StringCleanTokenName("ie-TF"), AppLang.ToLower())
            If Not o__App.TextTokens.HasToken(s_LangTokenName) Then
                ' Default
                s_LangTokenName = s_TokenName.Replace(StringCleanTokenName("ie-TF"), "en-US".ToLower())
            End If
            s_TokenName = s_LangTokenName
        End If
    End Sub

    Friend ReadOnly Property AppLangs As String()
        Get
            ' Reading this triggers the lazy computation. It returns an empty array when values
            ' cannot be resolved.
            If CanResolveValues() Then
                Return s__AppLangs
            Else
                Return New String() {}
            End If
        End Get
    End Property

    Friend ReadOnly Property AppLangIndex As Integer
        Get
            If CanResolveValues() Then
                Return i__AppLangIndex
            Else
                Return -1
            End If
        End Get
    End Property

    Friend Function CanResolveValues() As Boolean
        ' Set to False first, so any path that finds no delimiter or no match leaves the result
        ' False.
        If b__CanResolveValues = TriState.UseDefault Then
            b__CanResolveValues = TriState.False
            Dim s_Langs As String = ""
            Try
                s__AppLangs = Nothing
                If o__App.TextTokens.HasToken("this.app.langs") Then
                    s_Langs = o__App.TextTokens.TokenResolveThis("this.app.langs", False)
                    If Not String.IsNullOrEmpty(s_Langs) Then
                        ' Determine the required Delimiter
                        c__Delimiter = " "c
                        ' Find the first Delimiter character
                        For i As Integer = 1 To s_Langs.Length - 1
                            ' The scan starts at the second character. The first character that is
                            ' not a letter or hyphen becomes the delimiter, so "en-US;de-DE" gives
                            ' ";". If every character passes, the delimiter stays a space.
                            If Not s_Langs.Substring(i, 1) Like "[-a-zA-Z]" Then
                                c__Delimiter = CChar(s_Langs.Substring(i, 1))
                                Exit For
                            End If
                        Next
                        Select Case c__Delimiter
                            ' This empty Case leaves resolution False for line breaks, spaces and
                            ' braces. A single language such as "en-US" also ends here, because
                            ' its delimiter stays a space.
                            Case ControlChars.Lf, ControlChars.Cr, " "c, "{"c, "}"c
                            Case Else
                                s__AppLangs = Split(s_Langs, c__Delimiter)
                                ' Find the index of the AppLang
                                For i As Integer = 0 To s__AppLangs.GetUpperBound(0)
                                    ' Matched without regard to case. If AppLang is not in the
                                    ' list, the result stays False and the index stays -1.
                                    If s__AppLangs(i).ToLower() = AppLang.ToLower() Then
                                        i__AppLangIndex = i
                                        b__CanResolveValues = TriState.True
                                        Exit For
                                    End If
                                Next
                        End Select
                    End If
                End If
            Catch ex As Exception
                ' Any exception during parsing leaves the Localiser unable to resolve values until
                ' the next Reset.
                b__CanResolveValues = TriState.False
                i__AppLangIndex = -1
            End Try
        End If
        Return TriStateToBoolean(b__CanResolveValues)
    End Function

#End Region

#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal b_Disposing As Boolean)
        If Not Me.b_DisposedValue Then
            If b_Disposing Then
                ' Only the App reference is released. The Localiser holds no other resources.
                o__App = Nothing
            End If
        End If
        Me.b_DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal b_Disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
