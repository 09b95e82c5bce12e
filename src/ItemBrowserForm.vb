' Shows a dialog that lists tokens, macro files or any files of one app, and copies the chosen
' entry's text to the clipboard. The constructor first settles which App and AppInfo to use. The
' browse type then sets the title and fills lstItems, through ReloadTokens (map tokens, then app
' tokens) or through ReloadFiles. Each entry is a BrowseItem whose ToString is both the copied
' text and the key used to skip duplicates. A selection change shows the entry's name and tip, and
' RefreshButtons sets which buttons are visible or enabled. Copy and Close both call DisposeLocal
' before closing.
Imports System.IO
Imports Mindjet.MindManager.Interop

Friend Class ItemBrowserForm

#Region "- enumerations -"
    ''' <summary>
    ''' The form-level value picks the title, the loader and the group-box label; a BrowseItem's own
    ''' value only decides how its ToString renders.
    ''' </summary>
    Friend Enum EnumBrowseItemType As Integer
        bit_Token
        bit_Macro
        bit_File
    End Enum
#End Region

#Region "- fields -"
    ''' <summary>
    ''' Only created by the constructor, when neither an App nor an AppInfo is passed and there is
    ''' an active document name; DisposeLocal disposes it.
    ''' </summary>
    Private o__AppInfos As AppInfos = Nothing
    Private e__BrowseItemType As EnumBrowseItemType
    Private o__ActiveApp As App = Nothing
    Private o__ActiveAppInfo As AppInfo = Nothing
#End Region

#Region "- init -"
    ''' <summary>
    ''' Fallback order: a missing App becomes the BaseApp and a missing AppInfo becomes the
    ''' BaseAppInfo, unless the active document's folder matches a known app. When an App is passed
    ''' but no AppInfo, the App's own AppInfo is used.
    ''' </summary>
    Friend Sub New(o_ActiveAppInfo As AppInfo, o_ActiveApp As App, e_BrowseItemType As EnumBrowseItemType)

        ' This call is required by the designer.
        InitializeComponent()

        'set ActiveApp
        If o_ActiveApp Is Nothing Then
            'this can happen when Making\MacroConsole is first loaded by the user
            'use the BaseApp as the default
            o_ActiveApp = Commons.o__BaseApp
            'check if the user is editing documents in a object folder
            Dim s_DocFullName As String = FolderGetActiveDocument("")

            'set ActiveAppInfo
            If o_ActiveAppInfo Is Nothing Then
                'frmMini can happen when directly calling the Object Console directly, outside the proper folders

                'use the BaseAppInfo as the default
                o_ActiveAppInfo = Commons.o__CommonAppInfos.BaseAppInfo

                ' The folder lookup runs only when both arguments were Nothing, because an AppInfo
                ' is only looked up when none was passed.
                If s_DocFullName.Length > 0 Then
                    'the active document is contained in an App's document folder
                    o__AppInfos = New AppInfos

                    ' AppInfo and App are matched separately: the AppInfo comes from a fresh
                    ' AppInfos and the App from the BaseApp's Apps. So an AppInfo can be found
                    ' while the App stays the BaseApp.
                    If o__AppInfos.HasItemByFolder(s_DocFullName) Then
                        o_ActiveAppInfo = o__AppInfos.ItemByFolder(s_DocFullName)
                        If Commons.o__BaseApp.Apps.HasItemByFolder(s_DocFullName) Then o_ActiveApp = Commons.o__BaseApp.Apps.ItemByFolder(s_DocFullName)
                    End If

                End If
            End If
        Else
            ' An AppInfo passed in explicitly wins over the App's own one.
            If o_ActiveAppInfo Is Nothing Then o_ActiveAppInfo = o_ActiveApp.AppInfo
        End If

        o__ActiveAppInfo = o_ActiveAppInfo
        o__ActiveApp = o_ActiveApp

        'set (and check) BrowseItemType
        e__BrowseItemType = e_BrowseItemType
        ' BrowseItemType reads the field, so the assignment above must come first.
        Select Case BrowseItemType
            Case EnumBrowseItemType.bit_Token
                Me.Text = "Token Browser"


                'add Map and App tokens to the list of available ones
                ReloadTokens()

            Case EnumBrowseItemType.bit_Macro
                Me.Text = "Macro Browser"
                ReloadFiles()

            Case EnumBrowseItemType.bit_File
                Me.Text = "File Browser"
                ReloadFiles()

        End Select

        'set MinimumSize
        Me.MinimumSize = New Size(btnRefresh.Width + btnCopy.Width + btnClose.Width + 50, grpBrowseItem.Height + btnClose.Height + 100)

        'select the first item
        If lstItems.Items.Count > 0 Then
            ' Setting the index raises SelectedIndexChanged, which fills the group box and tip
            ' label before the form is shown. RefreshButtons runs after this so btnCopy reflects
            ' the selection.
            lstItems.SelectedIndex = 0
        Else
            lstItems.SelectedIndex = -1
        End If

        'set Buttons status
        RefreshButtons()

    End Sub
#End Region

#Region "- method : BrowseItemType -"
    Friend ReadOnly Property BrowseItemType As EnumBrowseItemType
        Get
            Return e__BrowseItemType
        End Get
    End Property
#End Region


#Region "- ReloadTokens -"
    ''' <summary>
    ''' Reload order matters: map tokens are added before app tokens, and ListItemAdd skips any
    ''' entry whose ToString already exists ignoring case. So a map token hides an app token of the
    ''' same name.
    ''' </summary>
    Private Sub ReloadTokens()
        'keep the current selection for a while
        Dim s_Name As String = String.Empty
        If Me.lstItems.SelectedItem IsNot Nothing Then
            s_Name = DirectCast(lstItems.SelectedItem, BrowseItem).Name
        End If

        'clear the listbox
        lstItems.Items.Clear()

        'add visible Map and App tokens to the listbox
        LoadMapTokens()
        ' App tokens pass b_ResolveValue True, so their tips show the value resolved by the active
        ' App rather than the stored one.
        LoadAppTokens()

        'restore selection
        For Each o_Item As Object In lstItems.Items
            ' The selection is restored by Name. If the old entry is gone, nothing is re-selected,
            ' and RefreshButtons is not called here.
            If DirectCast(o_Item, BrowseItem).Name = s_Name Then
                lstItems.SelectedItem = o_Item
                Exit For
            End If
        Next
    End Sub
#End Region

#Region "- LoadAppTokens -"
    Private Sub LoadAppTokens()
        Dim col_TextTokens As New List(Of TextToken)

        'get system and custom App tokens
        ActiveApp.TextTokens.GetTokenList(col_TextTokens, True)

        For Each o_Token As TextToken In col_TextTokens
            ' Tokens flagged NonBrowsable are left out of the list but stay in col_TextTokens.
            If Not o_Token.NonBrowsable Then ListItemAdd(lstItems, o_Token, True, ActiveApp)

        Next

        'add "this.^" tokens at the end of the list!
        ListItemAdd(lstItems, "this.text", My.Resources.T_TokenTipThisText, EnumBrowseItemType.bit_Token, True)
        ' These two are added after every other token, so they sit at the end unless a token with
        ' the same ToString was already added.
        ListItemAdd(lstItems, "this.notes", My.Resources.T_TokenTipThisNotes, EnumBrowseItemType.bit_Token, True)
        col_TextTokens.Clear()
        col_TextTokens = Nothing
    End Sub
#End Region

#Region "- method : ActiveApp -"
    Friend ReadOnly Property ActiveApp() As App
        Get
            Return o__ActiveApp
        End Get
    End Property
#End Region

#Region "- method : ActiveAppInfo -"
    Friend ReadOnly Property ActiveAppInfo() As AppInfo
        Get
            Return o__ActiveAppInfo
        End Get
    End Property
#End Region

#Region "- LoadMapTokens -"
    Private Sub LoadMapTokens()
        ' Without an active document there are no map tokens; RefreshButtons hides btnRefresh in
        ' this case.
        If m__MindManager.ActiveDocument Is Nothing Then Exit Sub

        Dim o_Range As Range = m__MindManager.ActiveDocument.Range(MmRange.mmRangeAllTopics, False)
        Dim o_Token As TextToken = Nothing

        For Each o_Topic As Topic In o_Range
            'process only tokens
            If TopicGetConfigElementType(o_Topic) = EnumConfigElementType.cet_TextToken Then


                ' Each config topic becomes a non-system token owned by the active AppInfo's
                ' caption. Its display and enable levels default to 0 when the topic lacks them.
                o_Token = New TextToken(o__ActiveAppInfo.Caption, _
                                        TopicGetConfigPropertyAsString(o_Topic, "name"), _
                                        TopicGetConfigPropertyAsString(o_Topic, "caption"), _
                                        TopicGetConfigPropertyAsString(o_Topic, "tip"), _
                                        TopicGetConfigPropertyAsString(o_Topic, "value"), _
                                        TopicGetPropertyValueAsBoolean(o_Topic, "nonvolatile", False), _
                                        StringToTokenEditFormat(TopicGetPropertyValueAsString(o_Topic, "editFormat", "")), _
                                        False, _
                                        TopicGetPropertyValueAsInteger(o_Topic, "displayLevel", 0), _
                                        TopicGetPropertyValueAsInteger(o_Topic, "enableLevel", 0))

                'skip nonTokens, "no name" tokens and nonBrowsable tokens
                If Not String.IsNullOrEmpty(o_Token.Name.Trim) Then

                    ' The browsability flag is read straight from the topic; the token's
                    ' NonBrowsable property is never set here.
                    If Not TopicGetPropertyValueAsBoolean(o_Topic, "nonBrowsable", False) Then
                        ' b_ResolveValue False: the tip shows the topic's raw value as stored,
                        ' unresolved.
                        Me.ListItemAdd(lstItems, o_Token, False, ActiveApp)
                    End If
                End If
            End If
        Next

        o_Range = Nothing
        o_Token = Nothing
    End Sub
#End Region

#Region "- ReloadFiles -"
    ''' <summary>
    ''' In token mode neither case matches, so col_FileNames stays empty and the list is cleared.
    ''' </summary>
    Private Sub ReloadFiles()
        Dim col_FileNames As New List(Of String)
        lstItems.Items.Clear()

        Select Case BrowseItemType
            Case EnumBrowseItemType.bit_Macro
                ' Macro mode lists only the two macro extensions; file mode passes "*" for every
                ' file.
                col_FileNames = ActiveAppInfo.GetFileList({"mmbas", "bas"}, True)
            Case EnumBrowseItemType.bit_File
                col_FileNames = ActiveAppInfo.GetFileList({"*"}, True)
        End Select

        Dim s_Name As String
        Dim s_Tip As String
        For Each s_FileName As String In col_FileNames
            ' Only the file name is kept as Name, so two files with the same name in different
            ' subfolders collapse into one entry because duplicates are skipped.
            s_Name = Path.GetFileName(s_FileName)

            'add the file
            If BrowseItemType = EnumBrowseItemType.bit_Macro Then
                'get macro Note to use as Tip of the ListBox Item
                s_Tip = String.Format("{1}{0}{0}({2})", vbNewLine, FileGetMacroAbout(s_FileName), s_FileName)
            Else
                ' For plain files the tip is just the full path.
                s_Tip = String.Format("{0}", s_FileName)
            End If
            ' Every entry is tagged bit_File, even in macro mode, so ToString returns the bare
            ' file name and that is what gets copied.
            lstItems.Items.Add(New BrowseItem(s_Name, s_Tip, EnumBrowseItemType.bit_File, False))
        Next
    End Sub
#End Region

#Region "- RefreshButtons -"
    Private Sub RefreshButtons()
        Select Case BrowseItemType
            Case EnumBrowseItemType.bit_Token
                ' Refreshing only reloads tokens, and map tokens need an active document, so the
                ' button shows only in token mode with a document open.
                btnRefresh.Visible = (m__MindManager.ActiveDocument IsNot Nothing)

            Case EnumBrowseItemType.bit_Macro, EnumBrowseItemType.bit_File
                btnRefresh.Visible = False

        End Select
        ' Nothing can be copied until an entry is selected.
        btnCopy.Enabled = (lstItems.SelectedItem IsNot Nothing)
    End Sub
#End Region

#Region "- lstItems.SelectedIndexChanged -"
    Private Sub lstItems_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lstItems.SelectedIndexChanged
        ' This branch also runs when the list is cleared during a reload.
        If lstItems.SelectedItem Is Nothing Then
            grpBrowseItem.Text = String.Empty
            lblBrowseItem.Text = String.Empty

        Else
            ' The label is chosen by the form's browse type, not the item's stored type. That is
            ' why macro entries tagged bit_File still read "Macro".
            Select Case BrowseItemType
                Case EnumBrowseItemType.bit_Token
                    If DirectCast(lstItems.SelectedItem, BrowseItem).IsSystemToken Then
                        grpBrowseItem.Text = String.Format(" System Token: {0} ", DirectCast(lstItems.SelectedItem, BrowseItem).Name)
                    Else
                        grpBrowseItem.Text = String.Format(" Custom Token: {0} ", DirectCast(lstItems.SelectedItem, BrowseItem).Name)
                    End If

                Case EnumBrowseItemType.bit_Macro
                    grpBrowseItem.Text = String.Format(" Macro: {0} ", DirectCast(lstItems.SelectedItem, BrowseItem).Name)

                Case EnumBrowseItemType.bit_File
                    grpBrowseItem.Text = String.Format(" File: {0} ", DirectCast(lstItems.SelectedItem, BrowseItem).Name)

            End Select

            ' Tips already had double backslashes turned into line breaks by the BrowseItem
            ' constructor.
            lblBrowseItem.Text = DirectCast(lstItems.SelectedItem, BrowseItem).Tip
        End If

    End Sub
#End Region

#Region "- btnRefresh.Click -"
    Private Sub btnRefresh_Click(sender As System.Object, e As System.EventArgs) Handles btnRefresh.Click
        ReloadTokens()
    End Sub
#End Region

#Region "- btnBrowse.Click -"
    Private Sub btnBrowse_Click(sender As System.Object, e As System.EventArgs)

    End Sub
#End Region

#Region "- btnCopy.Click -"
    Private Sub btnCopy_Click(sender As System.Object, e As System.EventArgs) Handles btnCopy.Click
        If lstItems.SelectedItem IsNot Nothing Then
            ' The clipboard receives the token wrapped by StringWrapToken, or the bare file name.
            ' This path closes without setting DialogResult.
            Clipboard.SetText(DirectCast(lstItems.SelectedItem, BrowseItem).ToString.Trim)
            ' After DisposeLocal, ActiveApp is Nothing, so no reload may run once this point is
            ' reached.
            DisposeLocal()
            Me.Close()
        End If
    End Sub
#End Region

#Region "- btnClose.Click -"
    Private Sub btnClose_Click(sender As System.Object, e As System.EventArgs) Handles btnClose.Click
        ' DisposeLocal runs before Close, so the references are dropped even if a caller keeps the
        ' form instance.
        DialogResult = DialogResult.OK
        DisposeLocal()
        Me.Close()
    End Sub
#End Region

#Region "- DisposeLocal -"
    Private Sub DisposeLocal()
        ' The App and AppInfo may be the shared BaseApp or BaseAppInfo from Commons, so they are
        ' only dereferenced, never disposed. Only the AppInfos this form created is disposed.
        If o__ActiveApp IsNot Nothing Then o__ActiveApp = Nothing
        o__ActiveAppInfo = Nothing
        If Not o__AppInfos Is Nothing Then
            o__AppInfos.Dispose()
            o__AppInfos = Nothing
        End If
    End Sub
#End Region

#Region "- ListItemAdd -"
    ''' <summary>
    ''' Duplicates are found by a case-insensitive linear scan on ToString. For example, tokens
    ''' named "Date" and "date" yield the same wrapped text, so only the first one added survives.
    ''' </summary>
    Private Sub ListItemAdd(o_ListBox As ListBox, s_Name As String, s_Tip As String, e_BrowseItemType As EnumBrowseItemType, b_IsSystemToken As Boolean)
        Dim o_ListItem As New BrowseItem(s_Name, s_Tip, e_BrowseItemType, b_IsSystemToken)
        Dim b_Found As Boolean = False
        For Each o_Item As BrowseItem In o_ListBox.Items
            If String.Compare(o_Item.ToString(), o_ListItem.ToString(), True) = 0 Then
                b_Found = True
                Exit For
            End If
        Next
        If Not b_Found Then o_ListBox.Items.Add(o_ListItem)
        o_ListItem = Nothing
    End Sub

    ''' <summary>
    ''' Builds the tip from the token's tip and value. For a system token with tip "User" and value
    ''' "x", the tip is "User", a line break, then "(x on this system)". A custom token gets "(x)"
    ''' instead.
    ''' </summary>
    Private Sub ListItemAdd(o_ListBox As ListBox, o_Token As TextToken, b_ResolveValue As Boolean, Optional o_App As App = Nothing)
        ' Without an App, values resolve against the BaseApp.
        If o_App Is Nothing Then o_App = Commons.o__BaseApp
        Dim s_TipFormat As String = ""
        Dim s_Value As String

        If b_ResolveValue Then
            ' The name is wrapped as a token and run through the App's resolver, so the value is
            ' what the token would expand to right now.
            s_Value = o_App.TextTokens.StringResolveThis(StringWrapToken(o_Token.Name, False), False, False)
        Else
            'string is Expanded
            s_Value = o_Token.Value(enumTokenDataSource.tds_Default)
        End If

        If o_Token.IsSystemToken Then
            s_TipFormat = "{1}{0}({2} on this system)"
        Else
            s_TipFormat = "{1}{0}({2})"
        End If

        ListItemAdd(o_ListBox, o_Token.Name, String.Format(s_TipFormat, vbNewLine, o_Token.Tip, s_Value), EnumBrowseItemType.bit_Token, o_Token.IsSystemToken)
    End Sub
#End Region

End Class

Friend Class BrowseItem

#Region "- fields -"
    Private s__Name As String = String.Empty
    Private s__Tip As String = String.Empty
    Private e__BrowseItemType As ItemBrowserForm.EnumBrowseItemType = ItemBrowserForm.EnumBrowseItemType.bit_Token
    Private b__IsSystemToken As Boolean = False

#End Region

#Region "- init -"
    Friend Sub New(s_Name As String, s_Tip As String, e_BrowseItemType As ItemBrowserForm.EnumBrowseItemType, b_IsSystemToken As Boolean)
        s__Name = s_Name
        ' A doubled backslash in the stored tip becomes a line break; for example, "a\\b" shows as
        ' "a" and "b" on two lines. s_Tip must not be Nothing.
        s__Tip = s_Tip.Replace("\\", vbNewLine)
        e__BrowseItemType = e_BrowseItemType
        b__IsSystemToken = b_IsSystemToken
    End Sub
#End Region

#Region "- method : Name -"
    Friend ReadOnly Property Name() As String
        Get
            Return s__Name
        End Get
    End Property
#End Region

#Region "- method : Tip -"
    Friend ReadOnly Property Tip() As String
        Get
            Return s__Tip
        End Get
    End Property
#End Region

#Region "- method : BrowseItemType -"
    Friend ReadOnly Property BrowseItemType() As ItemBrowserForm.EnumBrowseItemType
        Get
            Return e__BrowseItemType
        End Get
    End Property
#End Region

#Region "- method : IsSystemToken -"
    Friend ReadOnly Property IsSystemToken() As Boolean
        Get
            Return b__IsSystemToken
        End Get
    End Property
#End Region

#Region "- method : ToString -"
    ''' <summary>
    ''' The result is both the text the ListBox shows and the text copied to the clipboard, and
    ''' ListItemAdd compares it to find duplicates.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim s_Out As String = String.Empty

        Select Case BrowseItemType
            Case ItemBrowserForm.EnumBrowseItemType.bit_Token
                ' Tokens are shown and copied in their wrapped form, not by bare name.
                s_Out = StringWrapToken(s__Name, False)

            Case ItemBrowserForm.EnumBrowseItemType.bit_Macro, ItemBrowserForm.EnumBrowseItemType.bit_File
                s_Out = s__Name

        End Select

        Return s_Out
    End Function
#End Region

End Class
