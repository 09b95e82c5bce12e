' Lets the user view, add, rename, remove and edit the custom attributes stored on either a whole
' map document or a single topic, and writes the result back on save. The set of attributes is
' tracked through a special AttributesManifest attribute that holds comma-separated namespace and
' name pairs. The constructor reads that manifest and each listed value into a snapshot pair of
' lists and a working pair of lists. All edits go to the working lists, which stay index-aligned
' with the combo box items, with i__LastSelectedIndex naming the row that the value text box
' writes into. On closing, IsModified compares working against snapshot to decide whether to ask
' before discarding, while SaveAll deletes dropped attributes, writes the rest and rewrites the
' manifest.
Option Explicit On
Option Strict On

Imports System.Collections.Generic

Partial Friend Class AttributesEditorForm
    Inherits Form

#Region "Declaration"

    ''' <summary>
    ''' Separates namespace from name in display names (shown as "ns, name") and also separates
    ''' every item of the flat manifest string, so neither a namespace nor a name may contain it.
    ''' </summary>
    Private Const T_AttrSep As String = ","
    ''' <summary>
    ''' Base for the names offered by Add; a numeric suffix is appended when working names already
    ''' start with it.
    ''' </summary>
    Private Const T_NewAttrName As String = "new_attribute"

    ''' <summary>
    ''' Snapshot of the names and cleaned values as loaded, left unchanged so IsModified and SaveAll
    ''' can compare against it; names and values share indexes.
    ''' </summary>
    Private o__ManifestAttrNames As New List(Of String)
    Private o__ManifestAttrValues As New List(Of String)
    ''' <summary>
    ''' Edited copies, index-aligned with each other and with the combo box items; every add, rename
    ''' and remove must update all three together.
    ''' </summary>
    Private o__WorkingAttrNames As New List(Of String)
    Private o__WorkingAttrValues As New List(Of String)
    ''' <summary>
    ''' Row that value edits are written into, with -1 meaning none; set by the combo box selection
    ''' handler and cleared before item removals.
    ''' </summary>
    Private i__LastSelectedIndex As Integer = -1

    Private m__Document As Mindjet.MindManager.Interop.Document = Nothing
    Private m__Topic As Mindjet.MindManager.Interop.Topic = Nothing

    ''' <summary>
    ''' Starts True so the constructor's final CanSave = False differs from it and the setter, which
    ''' acts only on a change, really disables the Save button.
    ''' </summary>
    Private b__CanSave As Boolean = True

#End Region 'Declaration

#Region "Construction"

    ''' <summary>
    ''' Chooses map or topic mode: a document is used only when no topic is given, so passing both
    ''' edits the topic. An empty caption keeps the designer title.
    ''' </summary>
    Friend Sub New(ByVal s_Caption As String, _
                    ByVal m_Document As Mindjet.MindManager.Interop.Document, _
                    ByVal m_Topic As Mindjet.MindManager.Interop.Topic)
        MyBase.New()
        InitializeComponent()

        If s_Caption.Length > 0 Then
            Me.Text = s_Caption
        End If

        If m_Document IsNot Nothing And m_Topic Is Nothing Then
            Me.Document = m_Document
            lblObject.Text = String.Format("MAP: ""{0}""", Me.Document.Name)
        ElseIf m_Topic IsNot Nothing Then
            Me.Topic = m_Topic
            lblObject.Text = String.Format("TOPIC: ""{0}""", Utilities.TopicGetText(Me.Topic))
        End If

        lblNamespace.Text = String.Format("Default namespace: ""{0}""", Commons.T_AttrNameSpace)
        lblAttr.Text = "[Namespace, ] Attribute:"

        Dim s_AttrManifest As String = String.Empty
        ' The manifest lists attributes as flat pairs, namespace then name, so the loop steps by
        ' two and ignores a trailing unpaired item. For example ",color,ns1,size" gives the names
        ' "color" and "ns1, size"; an empty namespace leaves the bare name.
        If AttributeGetValue("", "AttributesManifest", s_AttrManifest) Then
            Dim as_AttrItems() As String = Strings.Split(s_AttrManifest, T_AttrSep)
            For i As Integer = 0 To as_AttrItems.Length - 2 Step 2
                Dim s_AttrName As String
                If as_AttrItems(i).Length = 0 Then
                    s_AttrName = as_AttrItems(i + 1)
                Else
                    s_AttrName = String.Format("{0}{1} {2}", as_AttrItems(i), T_AttrSep, as_AttrItems(i + 1))
                End If
                o__ManifestAttrNames.Add(s_AttrName)
                o__WorkingAttrNames.Add(s_AttrName)
            Next

            For Each s_AttrName As String In o__ManifestAttrNames
                ' Reset before each read so that an attribute listed in the manifest but missing
                ' on the object gets an empty value rather than the previous one.
                s_AttrManifest = ""
                AttributeGetValue(AttributeNamespaceSplit(s_AttrName), AttributeNameSplit(s_AttrName), s_AttrManifest)
                s_AttrManifest = AttributeCleanValue(s_AttrManifest)
                o__ManifestAttrValues.Add(s_AttrManifest)
                o__WorkingAttrValues.Add(s_AttrManifest)
            Next
        End If

        Me.cboAttrName.Items.Clear()
        For Each s_AttrName As String In o__WorkingAttrNames
            Me.cboAttrName.Items.Add(s_AttrName)
        Next

        If o__WorkingAttrNames.Count > 0 Then
            cboAttrName.Enabled = True
            txtAttrValue.Enabled = True

            ' Selecting row 0 fires SelectedIndexChanged, which fills the text box and, through
            ' TextChanged, marks the form as changed.
            cboAttrName.SelectedIndex = 0
            btnRemove.Enabled = True
        Else
            cboAttrName.SelectedIndex = -1
            cboAttrName.Enabled = False
            txtAttrValue.Enabled = False
            btnRemove.Enabled = False
        End If

        ' Must come last: the selection above has already set CanSave through TextChanged, and the
        ' form should open with Save disabled.
        Me.CanSave = False

    End Sub

#End Region 'Construction

#Region "Properties"

    Private Property Document() As Mindjet.MindManager.Interop.Document
        Get
            Return m__Document
        End Get
        Set(ByVal Value As Mindjet.MindManager.Interop.Document)
            m__Document = Value
        End Set
    End Property

    Private ReadOnly Property HasDocument() As Boolean
        Get
            Return Document IsNot Nothing
        End Get
    End Property

    Private Property Topic() As Mindjet.MindManager.Interop.Topic
        Get
            Return m__Topic
        End Get
        Set(ByVal Value As Mindjet.MindManager.Interop.Topic)
            m__Topic = Value
        End Set
    End Property

    Friend ReadOnly Property HasTopic() As Boolean
        Get
            Return Topic IsNot Nothing
        End Get
    End Property

#End Region 'Properties

#Region "Methods - Attributes"

    ''' <summary>
    ''' Reads from the document when one is set, otherwise from the topic; returns False when
    ''' neither is set, leaving s_AttrValue untouched.
    ''' </summary>
    Private Function AttributeGetValue(ByVal s_Namespace As String, _
                                        ByVal s_AttrName As String, _
                                        ByRef s_AttrValue As String) As Boolean
        Dim b_Return As Boolean = False

        If HasDocument Then
            b_Return = Utilities.DocumentGetAttribute(Me.Document, s_Namespace, s_AttrName, s_AttrValue, "")
        ElseIf HasTopic Then
            b_Return = Utilities.TopicGetAttribute(Me.Topic, s_Namespace, s_AttrName, s_AttrValue)
        End If

        Return b_Return

    End Function

    Private Sub AttributeSetValue(ByVal s_Namespace As String, _
                                    ByVal s_AttrName As String, _
                                    ByVal s_AttrValue As String)
        If HasDocument Then
            Utilities.DocumentSetAttribute(Me.Document, s_Namespace, s_AttrName, s_AttrValue)
        ElseIf HasTopic Then
            Utilities.TopicSetAttribute(Me.Topic, s_Namespace, s_AttrName, s_AttrValue)
        End If
    End Sub

    ''' <summary>
    ''' Only "true" or "false", in any case and with surrounding spaces, are replaced by the
    ''' helper's XML boolean text; any other value is returned unchanged, spaces included.
    ''' </summary>
    Private Function AttributeCleanValue(ByVal s_Value As String) As String
        Select Case s_Value.Trim.ToLower
            Case "true"
                Return Utilities.BooleanToXMLString(True)
            Case "false"
                Return Utilities.BooleanToXMLString(False)
            Case Else
                Return s_Value
        End Select
    End Function

    Private Function AttributeDelete(ByVal s_Namespace As String, _
                                        ByVal s_AttrName As String) As Boolean
        Dim b_Return As Boolean = False

        If HasDocument Then
            b_Return = Utilities.DocumentDeleteAttribute(Document, s_Namespace, s_AttrName)
        ElseIf HasTopic Then
            b_Return = Utilities.TopicDeleteAttribute(Topic, s_Namespace, s_AttrName)
        End If

        Return b_Return

    End Function

    ''' <summary>
    ''' Takes the trimmed part after the first separator, or the whole trimmed text when there is
    ''' none: "ns1, size" gives "size", "color" gives "color", and empty gives empty. Paired with
    ''' AttributeNamespaceSplit to turn a display name into helper arguments.
    ''' </summary>
    Private Function AttributeNameSplit(ByVal s_AttrName As String) As String
        Dim s_SplitName As String = String.Empty
        s_AttrName = s_AttrName.Trim
        If s_AttrName.Length > 0 Then
            Dim arrSplitName() As String = Strings.Split(s_AttrName, T_AttrSep)
            If arrSplitName.Length = 1 Then
                s_SplitName = arrSplitName(0).Trim
            ElseIf arrSplitName.Length > 1 Then
                s_SplitName = arrSplitName(1).Trim
            End If
        End If
        Return s_SplitName
    End Function

    ''' <summary>
    ''' Returns the trimmed part before the first separator, or an empty string when there is no
    ''' separator, so "color" lands in the empty namespace.
    ''' </summary>
    Private Function AttributeNamespaceSplit(ByVal s_AttrName As String) As String
        Dim s_SplitName As String = String.Empty
        s_AttrName = s_AttrName.Trim
        If s_AttrName.Length > 0 Then
            Dim arrSplitName() As String = Strings.Split(s_AttrName, T_AttrSep)
            If arrSplitName.Length > 1 Then
                s_SplitName = arrSplitName(0).Trim
            End If
        End If
        Return s_SplitName
    End Function

#End Region 'Methods - Attributes

#Region "Methods"

    ''' <summary>
    ''' Records the chosen row and shows its working value. Assigning Text raises TextChanged, which
    ''' writes the same value back. With no selection the box is cleared but i__LastSelectedIndex
    ''' keeps its old value.
    ''' </summary>
    Private Sub cboAttrName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboAttrName.SelectedIndexChanged
        Dim s_Return As String = String.Empty

        If o__WorkingAttrNames.Count > 0 And Me.cboAttrName.SelectedIndex >= 0 Then
            Me.i__LastSelectedIndex = Me.cboAttrName.SelectedIndex
            s_Return = o__WorkingAttrValues.Item(Me.i__LastSelectedIndex)
        End If

        Me.txtAttrValue.Text = s_Return

    End Sub

    ''' <summary>
    ''' Copies every keystroke into the working value of the recorded row, so switching rows needs
    ''' no separate commit step.
    ''' </summary>
    Private Sub txtAttrValue_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtAttrValue.TextChanged
        If Me.i__LastSelectedIndex >= 0 Then
            o__WorkingAttrValues(Me.i__LastSelectedIndex) = txtAttrValue.Text
            Me.CanSave = True
        End If
    End Sub

    ''' <summary>
    ''' Keeps btnSave.Enabled in step with the flag.
    ''' </summary>
    Private Property CanSave() As Boolean
        Get
            Return b__CanSave
        End Get
        Set(ByVal b_Value As Boolean)
            If b_Value <> b__CanSave Then
                btnSave.Enabled = b_Value
                b__CanSave = b_Value
            End If
        End Set
    End Property

    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        ' Proposes a default name: with "new_attribute" and "new_attribute_1" already present the
        ' count is 2, giving "new_attribute_2". The prompt still rejects duplicates.
        Dim s_AttrName As String = T_NewAttrName
        Dim s_AttrValue As String = String.Empty

        Dim i_Count As Integer = 0
        For Each s_Tmp As String In o__WorkingAttrNames
            If s_Tmp.StartsWith(T_NewAttrName) Then i_Count += 1
        Next
        If i_Count > 0 Then
            s_AttrName &= String.Format("_{0}", i_Count.ToString)
        End If

        ' One variable is passed both ByVal and ByRef; the ByVal copy is taken before the prompt
        ' overwrites it. An empty or cancelled input returns False and nothing is added.
        If AttributePromptForName(s_AttrName, s_AttrName, False) Then
            o__WorkingAttrNames.Add(s_AttrName)
            ' If the object already holds an attribute under this name that the manifest did not
            ' list, that stored value is picked up; otherwise the value starts empty.
            AttributeGetValue(AttributeNamespaceSplit(s_AttrName), AttributeNameSplit(s_AttrName), s_AttrValue)
            o__WorkingAttrValues.Add(s_AttrValue)
            Me.cboAttrName.Items.Add(s_AttrName)
            cboAttrName.Enabled = True
            txtAttrValue.Enabled = True
            ' Selecting the new row loads its value into the text box through SelectedIndexChanged
            ' before focus moves there.
            cboAttrName.SelectedIndex = o__WorkingAttrNames.IndexOf(s_AttrName)
            cboAttrName.Select()
            Me.CanSave = True
            btnRemove.Enabled = True
            txtAttrValue.Select()
        End If
    End Sub

    Private Sub btnRename_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRename.Click
        Dim s_AttrNameNew As String = String.Empty
        Dim s_AttrValue As String = String.Empty

        ' Nothing changes unless a row is selected; the current name is the prompt's default. The
        ' old manifest name drops out of the working list, so SaveAll later deletes it from the
        ' object.
        If AttributePromptForName(Me.cboAttrName.Text, s_AttrNameNew, True) Then
            If Me.i__LastSelectedIndex >= 0 Then
                Dim i_Index As Integer = Me.i__LastSelectedIndex
                o__WorkingAttrNames(i_Index) = s_AttrNameNew
                With Me.cboAttrName
                    ' Cleared first: under Mono, removing the selected item raises
                    ' SelectedIndexChanged, and TextChanged would write its empty text into the row.
                    Me.i__LastSelectedIndex = -1
                    .Items.RemoveAt(i_Index)
                    .Items.Insert(i_Index, s_AttrNameNew)

                    ' Going through -1 forces SelectedIndexChanged even though the index ends
                    ' where it was, so i__LastSelectedIndex is restored and the row's value is
                    ' reloaded.
                    .SelectedIndex = -1
                    .SelectedIndex = i_Index

                    ' A value already stored on the object under the new name replaces the
                    ' carried-over value; otherwise the value held for the old name moves to the
                    ' new one.
                    If AttributeGetValue(AttributeNamespaceSplit(s_AttrNameNew), AttributeNameSplit(s_AttrNameNew), s_AttrValue) Then
                        o__WorkingAttrValues(Me.i__LastSelectedIndex) = s_AttrValue
                        Me.txtAttrValue.Text = s_AttrValue
                    End If
                End With
                Me.CanSave = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Loops on an input box until the user gives an acceptable name or an empty one, which Cancel
    ''' also returns. TriState serves as a decision: UseDefault means still checking, False means
    ''' rejected and asked again with the reason as the prompt and the rejected text as default, and
    ''' True means stop. Returns True only when a name was accepted.
    ''' </summary>
    Private Function AttributePromptForName(ByVal s_AttrNameOld As String, _
                                            ByRef s_AttrNameNew As String, _
                                            ByVal b_Rename As Boolean) As Boolean
        Dim b_Return As Boolean = False

        Dim s_Prompt As String
        If b_Rename Then
            s_Prompt = String.Format("Rename ""{0}""", s_AttrNameOld)
        Else
            s_Prompt = "New attribute"
        End If

        Dim i_Result As TriState

        s_AttrNameNew = s_AttrNameOld
        Do
            s_AttrNameNew = InputBox(s_Prompt, Me.Text, s_AttrNameNew).Trim

            i_Result = TriState.UseDefault

            If s_AttrNameNew.Length = 0 Then
                i_Result = TriState.True
            End If

            If i_Result = TriState.UseDefault Then
                ' A rename that only changes letter case is accepted at once, since the duplicate
                ' check below would otherwise match the attribute's own name.
                If b_Rename Then
                    If s_AttrNameNew.Trim.Length > 0 AndAlso _
                        String.Compare(s_AttrNameOld, s_AttrNameNew, True) = 0 Then
                        b_Return = True
                        i_Result = TriState.True
                    End If
                End If
            End If

            If i_Result = TriState.UseDefault Then
                ' Duplicates compare case-insensitively with spaces removed, so "ns,size" matches
                ' an existing "ns, size".
                For Each s_AttrName As String In o__WorkingAttrNames
                    If String.Compare(s_AttrName.Replace(" ", ""), s_AttrNameNew.Replace(" ", ""), True) = 0 Then
                        s_Prompt = String.Format("Attribute ""{0}"" already exists", s_AttrName)
                        i_Result = TriState.False
                        Exit For
                    End If
                Next
            End If

            If i_Result = TriState.UseDefault Then
                ' The manifest's own name is reserved in every namespace and in any letter case.
                If (String.Compare(AttributeNameSplit(s_AttrNameNew), "AttributesManifest", True) = 0) Then
                    s_Prompt = String.Format("Attribute ""{0}"" is reserved", s_AttrNameNew)
                    i_Result = TriState.False
                End If
            End If

            If i_Result = TriState.UseDefault Then
                ' More than two parts means a second separator; for example "a,b,c" splits into
                ' three.
                If Strings.Split(s_AttrNameNew, T_AttrSep).Length > 2 Then
                    s_Prompt = String.Format("Namespace and Attribute Name cannot contain separator character ""{0}""", T_AttrSep)
                    i_Result = TriState.False
                End If
            End If

            If i_Result = TriState.UseDefault Then
                ' Parts are trimmed before this check, so "ns, size" passes but "my ns, size" is
                ' rejected.
                If AttributeNamespaceSplit(s_AttrNameNew).Contains(" ") Then
                    s_Prompt = "Namespace cannot contain space characters"
                    i_Result = TriState.False
                End If
            End If

            If i_Result = TriState.UseDefault Then
                If AttributeNameSplit(s_AttrNameNew).Contains(" ") Then
                    s_Prompt = "Attribute Name cannot contain space characters"
                    i_Result = TriState.False
                End If
            End If

            If i_Result = TriState.UseDefault Then
                b_Return = True
                i_Result = TriState.True
            End If

        Loop Until i_Result = TriState.True

        Return b_Return

    End Function

    Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        If Me.cboAttrName.SelectedIndex >= 0 AndAlso o__WorkingAttrNames.Count > 0 Then
            Dim i_Index As Integer = Me.cboAttrName.SelectedIndex
            ' Whether the last row is being removed is decided before removal. Afterwards the
            ' selection moves to the row that slid into the freed slot, or to the new last row.
            ' With three rows, removing index 2 selects index 1, and removing index 0 selects the
            ' former row 1, now at index 0.
            Dim b_Last As Boolean = i_Index = o__WorkingAttrNames.Count - 1
            o__WorkingAttrNames.RemoveAt(i_Index)
            o__WorkingAttrValues.RemoveAt(i_Index)
            ' Cleared before the selection changes, which under Mono the removal of the selected
            ' item already does. The new selection sets the text and raises TextChanged, which
            ' would otherwise write into an index that now belongs to another row.
            Me.i__LastSelectedIndex = -1
            Me.cboAttrName.Items.RemoveAt(i_Index)

            ' With nothing left, the value box is cleared and editing stays disabled until Add
            ' enables it again.
            If o__WorkingAttrNames.Count = 0 Then
                Me.cboAttrName.SelectedIndex = -1
                Me.cboAttrName.Text = String.Empty
                Me.txtAttrValue.Text = String.Empty
                cboAttrName.Enabled = False
                txtAttrValue.Enabled = False
                btnRemove.Enabled = False
            Else
                If b_Last Then
                    Me.cboAttrName.SelectedIndex = o__WorkingAttrNames.Count - 1
                Else
                    Me.cboAttrName.SelectedIndex = i_Index
                End If
            End If
            Me.CanSave = True
        End If
    End Sub

    ''' <summary>
    ''' A different count, a name present in one list and not the other, or a changed value for any
    ''' snapshot name counts as modified. Names compare exactly, including case and spaces.
    ''' </summary>
    Private Function IsModified() As Boolean
        If o__ManifestAttrNames.Count <> o__WorkingAttrNames.Count Then
            Return True
        Else
            For Each s_manifestName As String In o__ManifestAttrNames
                If Not o__WorkingAttrNames.Contains(s_manifestName) Then
                    Return True
                End If
            Next

            For Each s_workingName As String In o__WorkingAttrNames
                If Not o__ManifestAttrNames.Contains(s_workingName) Then
                    Return True
                End If
            Next

            ' Reached only when both name sets match, so IndexOf finds each snapshot name in the
            ' working list.
            For Each s_manifestName As String In o__ManifestAttrNames
                If o__WorkingAttrValues(o__WorkingAttrNames.IndexOf(s_manifestName)) <> o__ManifestAttrValues(o__ManifestAttrNames.IndexOf(s_manifestName)) Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Deletes snapshot attributes no longer in the working list first, then writes every working
    ''' attribute with its cleaned value, then rewrites the manifest. Names are split back into
    ''' namespace and name, so display spacing never reaches the object.
    ''' </summary>
    Private Sub SaveAll()
        For Each s_manifestName As String In o__ManifestAttrNames
            If Not o__WorkingAttrNames.Contains(s_manifestName) Then
                'Delete the removed attributes.
                If HasDocument Then
                    Utilities.DocumentDeleteAttribute(Me.Document, _
                                                      AttributeNamespaceSplit(s_manifestName), _
                                                      AttributeNameSplit(s_manifestName))
                ElseIf HasTopic Then
                    Utilities.TopicDeleteAttribute(Me.Topic, _
                                                   AttributeNamespaceSplit(s_manifestName), _
                                                   AttributeNameSplit(s_manifestName))
                End If
            End If
        Next

        Dim i_Index As Integer

        'Save the remaining attributes
        For i_Index = 0 To o__WorkingAttrNames.Count - 1
            AttributeSetValue(AttributeNamespaceSplit(o__WorkingAttrNames.Item(i_Index)), AttributeNameSplit(o__WorkingAttrNames.Item(i_Index)), AttributeCleanValue(o__WorkingAttrValues.Item(i_Index)))
        Next

        ' The manifest is rebuilt in the format the constructor reads: ["color", "ns1, size"]
        ' gives ",color,ns1,size", with the empty namespace leaving a leading separator. With no
        ' attributes the manifest is deleted instead of being written empty.
        If o__WorkingAttrNames.Count > 0 Then
            Dim s_AttrManifest As String = String.Empty
            For Each s_AttrName As String In o__WorkingAttrNames
                If s_AttrManifest.Length > 0 Then
                    s_AttrManifest &= T_AttrSep
                End If
                s_AttrManifest &= AttributeNamespaceSplit(s_AttrName) & T_AttrSep & AttributeNameSplit(s_AttrName)
            Next
            AttributeSetValue("", "AttributesManifest", s_AttrManifest)
        Else
            AttributeDelete("", "AttributesManifest")
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' The button's own DialogResult (Cancel) closes the form; setting it again here would,
        ' under Mono, ask a declined "Discard your changes?" a second time.
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        SaveAll()
        ' Setting OK before closing keeps FormClosing from offering to discard the changes.
        Me.DialogResult = DialogResult.OK
        MyBase.Close()
    End Sub

    ''' <summary>
    ''' Releases the interop references and empties the lists. Afterwards the lists are Nothing, so
    ''' this must run only once closing is certain.
    ''' </summary>
    Private Sub DisposePointers()
        Document = Nothing
        Topic = Nothing

        o__ManifestAttrNames.Clear()
        o__ManifestAttrNames = Nothing
        o__ManifestAttrValues.Clear()
        o__ManifestAttrValues = Nothing

        o__WorkingAttrNames.Clear()
        o__WorkingAttrNames = Nothing
        o__WorkingAttrValues.Clear()
        o__WorkingAttrValues = Nothing
    End Sub

    ''' <summary>
    ''' The user is asked only when DialogResult is Cancel and there are changes, and any answer but
    ''' OK keeps the form open. Short-circuiting skips IsModified and the question in every other
    ''' case.
    ''' </summary>
    Private Sub AttributesEditorFormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If (Me.DialogResult = DialogResult.Cancel AndAlso IsModified()) AndAlso Utilities.MessageBox("Discard your changes?", MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, "") <> MsgBoxResult.Ok Then
            e.Cancel = True
        End If

        If Not e.Cancel Then
            DisposePointers()
        End If
    End Sub

#End Region 'Methods

End Class
