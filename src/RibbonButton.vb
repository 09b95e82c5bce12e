Imports System.Text
Imports Microsoft.Office
Imports System.Xml
Imports System.Xml.XPath
Imports MindJetMindManagerAddInCallback
Imports System.Collections.Generic
Imports Mindjet.MindManager.Interop
Imports System.Web.HttpUtility

''' <summary>
''' A Ribbon Button instance
''' </summary>
''' <remarks>
''' Two levels only supported
''' </remarks>
Friend Class RibbonButton
    Inherits ButtonBase
    Implements IDisposable

    Private o__ParentGroup As RibbonGroup = Nothing
    Private b__IsDefault As Boolean = False
    Private o__ParentButton As RibbonButton = Nothing
    Private o__RibbonButtons As List(Of RibbonButton) = Nothing
    Private m__MMControlLocal As Control = Nothing
    Private m__MMControlRemote As Control = Nothing
    Private WithEvents m__MMCommandLocal As Command = Nothing
    Private m__MMCommandRemote As Command = Nothing
    Private b_DisposedValue As Boolean = False

    Friend Sub New(o_ParentApp As App, o_RibbonGroup As RibbonGroup, _
                   o_ParentButton As RibbonButton, Optional i_Index As Integer = 1)

        MyBase.New()
        Me.o__ThisApp = o_ParentApp
        Me.o__ParentGroup = o_RibbonGroup
        Me.o__ParentButton = o_ParentButton
        Me.e__ConfigElementType = Commons.EnumConfigElementType.cet_RibbonButton
        Me.Index = i_Index

    End Sub

    ''' <summary>
    ''' test that the ribbon button can be loaded
    ''' </summary>
    ''' <param name="s_Errors">updated with reasons for failure</param>
    ''' <param name="s_Warnings">updated with reasons for discompliance</param>
    ''' <returns>true if qualifies to be loaded</returns>
    ''' <remarks></remarks>
    Friend Overrides Function Validate(ByRef s_Errors As String, ByRef s_Warnings As String) As Boolean
        
        Dim o_RibbonButton As RibbonButton

        ' The base checks run first. A missing caption or image then marks this button invalid, so
        ' Export() skips it.
        MyBase.Validate(s_Errors, s_Warnings)

        If (Not Me.HasCaption) Then
            StringAppendLine(s_Warnings, String.Format("Unnamed ribbon button in Tab ""{0}"", Group ""{1}"" not loaded", _
                Me.ParentGroup.ParentTab.CaptionResolved, Me.ParentGroup.CaptionResolved))
            Me.IsValid = False
        End If

        If (Not Me.HasImage) Then
            StringAppendLine(s_Warnings, String.Format("Ribbon button ""{0}"" in Tab ""{1}"", Group ""{2}"" has no image and is not loaded", _
                Me.CaptionResolved, Me.ParentGroup.ParentTab.CaptionResolved, Me.ParentGroup.CaptionResolved))
            Me.IsValid = False
        End If

        ' Children are validated for their own messages and flags. Their result does not change
        ' this button's IsValid.
        For Each o_RibbonButton In Me.RibbonButtons
            o_RibbonButton.Validate(s_Errors, s_Warnings)
        Next

        Return Me.IsValid

    End Function

    ''' <summary>
    ''' return a string uniquely describing this object that can be used to detect "proper" changes
    ''' in configuration if so required.
    ''' Databound object will be added: if, for instance an XPath flag goes from True to False, data
    ''' will be restored that was cached previously
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property Hash() As String

        Get
            Dim s_Hash As String

            ' Levels and argument lists come first, then the child count as at least two digits.
            ' For example, levels 1 and 2 with no arguments and 3 children give "1203", followed
            ' by each child's hash.
            s_Hash = CInt(Me.DisplayLevel).ToString & _
                     CInt(Me.EnableLevel).ToString & _
                     Join(Me.EnabledArgs, ",") & _
                     Join(Me.CheckedArgs, ",") & _
                     Join(Me.ActionArgs, ",") & _
                     Me.RibbonButtons.Count.ToString("00")

            For Each o_RibbonButton As RibbonButton In Me.RibbonButtons
                ' Excluded children are still counted in the two-digit count but add no hash text.
                If (Not o_RibbonButton.ExcludeFromHash) Then
                    s_Hash &= o_RibbonButton.Hash
                End If
            Next

            Return s_Hash

        End Get
    End Property

    ''' <summary>
    ''' import from XML
    ''' </summary>
    ''' <param name="o_XMLReader"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Import(ByRef o_XMLReader As XmlReader) As Boolean

        Dim b_Parsed As Boolean = False

        Try
            Me.XMLAttributesRead(o_XMLReader)
            ' MoveToAttribute in XMLAttributesRead leaves the reader on an attribute.
            ' MoveToContent returns it to the element, which ReadSubtree needs.
            o_XMLReader.MoveToContent()

            ' The subtree reader cannot read past this element's end tag. A nested ribbonButton
            ' element therefore ends the child's Import exactly where this loop resumes.
            Using o_XMLReader_Child As XmlReader = o_XMLReader.ReadSubtree
                o_XMLReader_Child.MoveToContent()

                While o_XMLReader_Child.Read

                    Select Case o_XMLReader_Child.NodeType
                        Case XmlNodeType.Element
                            Select Case o_XMLReader_Child.Name
                                Case "ribbonButton"
                                    ' Children share this button's group, and their index is
                                    ' 1-based in read order.
                                    Me.RibbonButtons.Add(New RibbonButton(Me.ThisApp, Me.ParentGroup, _
                                                Me, Me.RibbonButtonCount + 1))
                                    ' A child's failed Import does not stop the loop or change
                                    ' this result.
                                    Me.RibbonButtons(Me.RibbonButtons.Count - 1).Import(o_XMLReader_Child)
                            End Select

                    End Select
                End While

                o_XMLReader_Child.Close()

                b_Parsed = True
            End Using

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "CustomTab.New()", ex, _
                InfoForm.EnumInfoFormType.ift_Error, True)
        End Try

        Return b_Parsed

    End Function

    ''' <summary>
    ''' iterates over the ribbon buttons and attempts to add them to the Ribbon. Does not save or force a redraw.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Export() As Boolean

        Dim o_RibbonButton As RibbonButton

        Export = True
        ' Zeroing the ID makes the next read rebuild it from the current parent and Guid. The log
        ' line below is the first such read.
        Me.ID = 0

        Commons.o__SessionLog.Push(2, String.Format("Load Ribbon Button {0} ""{1}""", _
            Me.ID.ToString, Me.CaptionResolved))

        ' Invalid or non-displayable buttons leave the result True. Only a displayable button
        ' whose control cannot be obtained, or a failing child, makes it False.
        If (Me.IsValid) Then

            If (Me.CanDisplay) Then
                ' if we can display, then...
                Export = False
                If (Me.MMControl(True) IsNot Nothing) Then
                    Export = True

                    If (Me.HasRibbonButtons) Then
                        ' Every child is attempted even after one fails; the result is False if
                        ' any failed.
                        For Each o_RibbonButton In Me.RibbonButtons
                            If (Not o_RibbonButton.Export) Then
                                Export = False
                            End If
                        Next
                    End If
                End If

            End If
        End If

        ' Pairs with the Push above. The function has no early exit, so the log levels stay
        ' balanced.
        Commons.o__SessionLog.Pop("")

    End Function

    ''' <summary>
    ''' remove control and command from MindManager
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Unexport()

        Dim o_RibbonButton As RibbonButton

        Commons.o__SessionLog.Push(2, String.Format("Unload Ribbon Button {0} ""{1}""", _
            Me.ID.ToString, Me.CaptionResolved))

        ' Children are unexported first because the control setter deletes a locally owned control
        ' only when it has no sub-controls left. A two-part button or popup menu that still held
        ' child controls would keep its ribbon entry and only lose this button's reference to it.
        If (Me.HasMMControl) Then
            If (Me.HasRibbonButtons) Then
                For Each o_RibbonButton In Me.RibbonButtons
                    o_RibbonButton.Unexport()
                Next
            End If

            ' The control is cleared before the command because deleting a local control reads
            ' MMCommand(False).RegisteredName. The command setter clears the control again anyway,
            ' so this order also holds when the command is cleared on its own.
            Me.MMControl(False) = Nothing
            Me.MMCommand(False) = Nothing
        End If

        Commons.o__SessionLog.Pop("")

    End Sub

    ''' <summary>
    ''' lists this ribbon button group and its constituent buttons
    ''' </summary>
    ''' <param name="s_StringBuilder"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Export(ByRef s_StringBuilder As StringBuilder) As Boolean

        Dim o_RibbonButton As RibbonButton

        Export = True

        Dim s_Display As String = String.Format("{0}{1} ""{2}""", Me.Indent, _
            ConfigElementTypeToString(Commons.EnumConfigElementType.cet_RibbonButton), _
            Me.CaptionResolved)

        If (Me.HasRibbonButtons) Then
            s_Display &= String.Format(" has {0} {1}(s)", Me.RibbonButtonCount.ToString, _
                ConfigElementTypeToString(Commons.EnumConfigElementType.cet_RibbonButton))
        End If
        s_StringBuilder.AppendLine(s_Display)

        If (Me.HasRibbonButtons) Then
            For Each o_RibbonButton In Me.RibbonButtons
                ' Listing stops at the first child that fails, unlike Export(), which tries every
                ' child.
                If (Not o_RibbonButton.Export(s_StringBuilder)) Then
                    Export = False
                    Exit Function
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' update relevant cached CheckedArgs and EnabledArgs
    ''' </summary>
    ''' <remarks></remarks>
    Friend Overrides Sub ResetCachedArgs()

        Dim o_RibbonButton As RibbonButton

        MyBase.ResetCachedArgs()

        If (Me.HasRibbonButtons) Then
            For Each o_RibbonButton In Me.RibbonButtons
                o_RibbonButton.ResetCachedArgs()
            Next
        End If

    End Sub

    ''' <summary>
    ''' add List of URIs
    ''' </summary>
    ''' <param name="s_StringBuilder"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ListURIs(ByRef s_StringBuilder As StringBuilder) As Boolean

        ListURIs = True

        ' A line is written for a button with a non-empty URI, then its children are listed. The
        ' result is always True.
        If (Me.URI.Length > 0) Then
            s_StringBuilder.AppendLine( _
                String.Format("{0} ""{1}"", {2} ""{3}"", {4} ""{5}"", {6} ""{7}"" URI: ""{8}""", _
                    Commons.ConfigElementTypeToString(Commons.EnumConfigElementType.cet_Application), Me.ThisApp.Caption, _
                    Commons.ConfigElementTypeToString(Commons.EnumConfigElementType.cet_RibbonTab), Me.ParentGroup.ParentTab.CaptionResolved, _
                    Commons.ConfigElementTypeToString(Commons.EnumConfigElementType.cet_RibbonGroup), Me.ParentGroup.CaptionResolved, _
                    Commons.ConfigElementTypeToString(Commons.EnumConfigElementType.cet_RibbonButton), Me.CaptionResolved, _
                    Me.URI))
        End If
        If (Me.HasRibbonButtons) Then
            For Each o_RibbonButton As RibbonButton In Me.RibbonButtons
                o_RibbonButton.ListURIs(s_StringBuilder)
            Next
        End If

    End Function


    ''' <summary>
    ''' ID of parent group and ribbon button
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Property ID() As Long

        ' in the range 200000 to 240000 and prefixed by
        ' parent button in the range 280000 to 300000

        Get
            Dim s_GUID As String

            ' Zero means not yet computed, so the ID is built once and cached. It is the parent
            ' button's ID, or failing that the parent group's ID, plus a hash of the Guid. For
            ' example, a parent ID of 1000 and a hash of 25 give 1025. A sum of exactly zero would
            ' be recomputed on every read.
            If (Me.i__ID = 0) Then
                If (Me.o__ParentButton IsNot Nothing) Then
                    Me.i__ID += Me.o__ParentButton.ID
                ElseIf (Me.o__ParentGroup IsNot Nothing) Then
                    Me.i__ID += Me.o__ParentGroup.ID
                End If

                s_GUID = Me.Guid
                Me.i__ID += Utilities.StringGetHash(s_GUID)
                Me.Guid = s_GUID

            End If

            Return Me.i__ID
        End Get
        Set( _
        ByVal value As Long)

            Me.i__ID = value

        End Set
    End Property

    ''' <summary>
    ''' build an indent from tabs and spaces
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Indent() As String

        Indent = String.Empty

        If (Me.ParentButton IsNot Nothing) Then
            ' Each nesting level adds two spaces to the parent's indent.
            Indent = Me.ParentButton.Indent & "  "
        ElseIf (Me.ParentGroup IsNot Nothing) Then
            Indent = Me.ParentGroup.Indent & "  "
        End If

    End Function

    ''' <summary>
    ''' return the names of all macros bound to this element.
    ''' The same macro may appear more than once.
    ''' </summary>
    ''' <param name="s_Macros"></param>
    ''' <remarks></remarks>
    Friend Overrides Sub GetMacros(ByRef s_Macros As List(Of String))

        Dim o_RibbonButton As RibbonButton

        ' The base macros come first, then each child's in order. Duplicates are kept.
        MyBase.GetMacros(s_Macros)

        If (Me.HasRibbonButtons) Then
            For Each o_RibbonButton In Me.RibbonButtons
                o_RibbonButton.GetMacros(s_Macros)
            Next
        End If

    End Sub

    ''' <summary>
    ''' recurse thru child buttons and return first matching
    ''' </summary>
    ''' <param name="s_URI"></param>
    ''' <param name="o_IgnoreButton">button to be excluded</param>
    ''' <returns></returns>
    Friend Function GetRibbonButtonByURI(ByVal s_URI As String, _
                                         ByVal o_IgnoreButton As RibbonButton) As RibbonButton

        Dim o_RibbonButton As RibbonButton

        GetRibbonButtonByURI = Nothing

        ' The ignored button excludes its whole subtree. An empty or all-blank URI always returns
        ' Nothing.
        If ((Me IsNot o_IgnoreButton) AndAlso s_URI.Trim.Length > 0) Then

            ' Matching trims both sides and ignores case. The search is depth-first, checking the
            ' button itself before its children.
            If (Me.HasURI AndAlso _
                (0 = String.Compare(Me.URI.Trim, s_URI.Trim, True))) Then ' set ignorecase true
                GetRibbonButtonByURI = Me
            End If

            If (GetRibbonButtonByURI Is Nothing AndAlso Me.HasRibbonButtons) Then
                For Each o_RibbonButton In Me.RibbonButtons
                    GetRibbonButtonByURI = o_RibbonButton.GetRibbonButtonByURI(s_URI, o_IgnoreButton)
                    If (GetRibbonButtonByURI IsNot Nothing) Then
                        Exit For
                    End If
                Next
            End If

        End If

    End Function

    ''' <summary>
    ''' recurse thru child buttons and return first matching
    ''' </summary>
    ''' <param name="s_CaptionResolved"></param>
    ''' <param name="o_IgnoreButton">button to be excluded</param>
    ''' <returns></returns>
    Friend Function GetRibbonButtonByCaption(ByVal s_CaptionResolved As String, _
                                             ByVal o_IgnoreButton As RibbonButton) As RibbonButton

        Dim o_RibbonButton As RibbonButton

        GetRibbonButtonByCaption = Nothing

        If ((Me IsNot o_IgnoreButton)) Then
            ' The lowered caption is passed down, and lowering it again in each child changes
            ' nothing. Blank captions always return Nothing.
            s_CaptionResolved = s_CaptionResolved.Trim.ToLower
            If (s_CaptionResolved.Length > 0) Then
                If (0 = String.Compare(Me.CaptionResolved.Trim.ToLower, s_CaptionResolved)) Then
                    GetRibbonButtonByCaption = Me
                End If

                If (GetRibbonButtonByCaption Is Nothing AndAlso Me.HasRibbonButtons) Then
                    For Each o_RibbonButton In Me.RibbonButtons
                        GetRibbonButtonByCaption = o_RibbonButton.GetRibbonButtonByCaption(s_CaptionResolved, o_IgnoreButton)
                        If (GetRibbonButtonByCaption IsNot Nothing) Then
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

    End Function


#Region " read write via a single point of contact"

    ''' <summary>
    ''' import topic from MindManager
    ''' </summary>
    ''' <param name="m_Topic"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Import(ByVal m_Topic As Topic) As Boolean

        Dim o_Topics As New System.Collections.Generic.List(Of Topic)

        Import = True

        ' Caption and Action are always overwritten. Every other property keeps its current value
        ' unless the topic carries that custom property.
        Me.Guid = m_Topic.Guid

        If (TopicHasCustomProperty(m_Topic, "displayLevel")) Then
            Me.DisplayLevel = IntegerToFeatureLevel( _
                TopicGetPropertyValueAsInteger(m_Topic, "displayLevel", 0))
        End If

        If (TopicHasCustomProperty(m_Topic, "enableLevel")) Then
            Me.EnableLevel = IntegerToFeatureLevel( _
                TopicGetPropertyValueAsInteger(m_Topic, "enableLevel", 0))
        End If

        Me.Caption = TopicGetConfigPropertyAsString(m_Topic, "caption")

        If (TopicHasCustomProperty(m_Topic, "tip")) Then
            Me.Tip = TopicGetConfigPropertyAsString(m_Topic, "tip")
        End If

        If (TopicHasCustomProperty(m_Topic, "image")) Then
            Me.Image = TopicGetConfigPropertyAsString(m_Topic, "image")
        End If

        If (TopicHasCustomProperty(m_Topic, "shortcut")) Then
            Me.Shortcut = TopicGetConfigPropertyAsString(m_Topic, "shortcut")
        End If

        If (TopicHasCustomProperty(m_Topic, "displayed")) Then
            Me.SetDisplayedArgs(TopicGetConfigPropertyAsString(m_Topic, "displayed"))
        End If

        If (TopicHasCustomProperty(m_Topic, "enabled")) Then
            Me.SetEnabledArgs(TopicGetConfigPropertyAsString(m_Topic, "enabled"))
        End If

        If (TopicHasCustomProperty(m_Topic, "checked")) Then
            Me.SetCheckedArgs(TopicGetConfigPropertyAsString(m_Topic, "checked"))
        End If

        If (TopicHasCustomProperty(m_Topic, "uri")) Then
            Me.URI = TopicGetConfigPropertyAsString(m_Topic, "uri")
        End If

        Me.Action = TopicGetConfigPropertyAsString(m_Topic, "action")

        ' isDefault is read only for child buttons, so a top-level button keeps its current flag.
        If (Me.ParentButton IsNot Nothing AndAlso _
            Utilities.TopicHasCustomProperty(m_Topic, "isDefault")) Then
            Me.IsDefault = Utilities.TopicGetPropertyValueAsBoolean(m_Topic, "isDefault", False)
        End If

        If (TopicHasCustomProperty(m_Topic, "isUndoable")) Then
            Me.b__IsUndoable = BooleanToTristate( _
                TopicGetPropertyValueAsBoolean(m_Topic, "isUndoable", False))
        End If
        If (TopicHasCustomProperty(m_Topic, "undoCaption")) Then
            Me.UndoCaption(True) = TopicGetConfigPropertyAsString(m_Topic, "undoCaption")
        End If

        If (Utilities.TopicFindConfigElements(o_Topics, m_Topic, _
            Commons.EnumConfigElementType.cet_RibbonButton, "", True, False)) Then

            ' ByVal lets the loop reuse m_Topic without changing the caller's topic. Children are
            ' indexed 1-based in the order found.
            For Each m_Topic In o_Topics
                Me.RibbonButtons.Add(New RibbonButton(Me.ThisApp, _
                                        Me.ParentGroup, Me, Me.RibbonButtonCount + 1))
                Me.RibbonButtons(Me.RibbonButtons.Count - 1).Import(m_Topic)
            Next
        End If

        o_Topics.Clear()
        o_Topics = Nothing

    End Function

    ''' <summary>
    ''' export control to MindManager
    ''' </summary>
    ''' <param name="m_ParentTopic"></param>
    ''' <param name="m_TargetTopic">parent topic in MindManager</param>
    ''' <param name="b_Select"></param>
    ''' <param name="b_Expand"></param>
    ''' <param name="b_SelectNew"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Export(ByVal m_ParentTopic As Topic, ByRef m_TargetTopic As Topic, _
                           Optional ByVal b_Select As Boolean = False, _
                           Optional ByVal b_Expand As Boolean = False, _
                           Optional ByVal b_SelectNew As Boolean = False) As Boolean

        Dim o_RibbonButton As RibbonButton
        Dim m_ChildTopic As Topic = Nothing

        Export = True
        Me.ID = 0

        Try
            ' add this topic
            m_TargetTopic = Me.ExportButtonTopic(m_ParentTopic, b_Expand, b_SelectNew)

            ' and create the children one by one
            If (Me.RibbonButtonCount > 0) Then
                For Each o_RibbonButton In Me.RibbonButtons
                    If (Not o_RibbonButton.Export(m_TargetTopic, m_ChildTopic, False, False, False)) Then
                        Export = False
                    End If
                Next
            End If

            If (b_Select) Then
                Commons.o__AdminActionQueue.Enqueue(Nothing, Nothing, _
                    Commons.EnumEventType.evt_None, _
                    Me.ThisApp, Commons.EnumActionTypes.act_AdminSelectTopic, _
                    "", New String() {"", m_TargetTopic.Guid})
            End If

        Catch ex As Exception
            ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Export = False
        Finally
            m_ChildTopic = Nothing
        End Try

    End Function

#End Region

#Region " XML"

    Friend Function Export(ByVal o_XMLTextWriter As XmlTextWriter) As Boolean

        Dim o_RibbonButton As RibbonButton

        Export = False

        Try
            With o_XMLTextWriter
                .WriteStartElement("ribbonButton")

                ' Children are written only when this button's attributes were written. Writing
                ' stops at the first child that fails.
                If (Me.XMLAttributesWrite(o_XMLTextWriter)) Then

                    If (Me.RibbonButtonCount > 0) Then
                        For Each o_RibbonButton In Me.RibbonButtons
                            If (Not o_RibbonButton.Export(o_XMLTextWriter)) Then
                                Exit For
                            End If
                        Next
                    End If

                End If

                ' The end element is written whether or not attributes or children succeeded. Only
                ' an exception makes the result False.
                .WriteEndElement()
            End With

            Export = True

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, _
          "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Export = False
        End Try

    End Function

    ''' <summary>
    ''' read attributes from disk. populate if missing
    ''' </summary>
    ''' <param name="o_XMLReader"></param>
    ''' <remarks></remarks>
    Friend Overrides Sub XMLAttributesRead(ByRef o_XMLReader As System.Xml.XmlReader)
        MyBase.XMLAttributesRead(o_XMLReader)

        If (o_XMLReader.MoveToAttribute("isDefault")) Then
            ' ReadContentAsBoolean accepts only XML boolean text ("true", "false", "1", "0") and
            ' throws on anything else.
            Me.b__IsDefault = o_XMLReader.ReadContentAsBoolean
        End If

        If (o_XMLReader.MoveToAttribute("enabled")) Then
            Me.SetEnabledArgs(o_XMLReader.ReadContentAsString)
        End If

        If (o_XMLReader.MoveToAttribute("displayed")) Then
            Me.SetDisplayedArgs(o_XMLReader.ReadContentAsString)
        End If

        If (o_XMLReader.MoveToAttribute("checked")) Then
            Me.SetCheckedArgs(o_XMLReader.ReadContentAsString)
        End If

        If (o_XMLReader.MoveToAttribute("action")) Then
            Me.Action = o_XMLReader.ReadContentAsString
        End If

    End Sub

#End Region

#Region " properties of a ribbon button instance"

    Friend ReadOnly Property ParentGroup() As RibbonGroup
        Get
            Return Me.o__ParentGroup
        End Get
    End Property

    ''' <summary>
    ''' take default action if action not specified
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property IsDefault() As Boolean
        Get
            Return Me.b__IsDefault
        End Get
        Set(ByVal value As Boolean)
            Me.b__IsDefault = value
        End Set
    End Property

    Friend Overrides Sub UpdateUnlicensed()

        Dim o_RibbonButton As RibbonButton

        MyBase.UpdateUnlicensed()

        For Each o_RibbonButton In Me.RibbonButtons
            o_RibbonButton.UpdateUnlicensed()
        Next

    End Sub

    ''' <summary>
    ''' all parents
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property ParentButton() As RibbonButton
        Get
            Return Me.o__ParentButton
        End Get
    End Property

    Friend ReadOnly Property HasParentButton() As Boolean
        Get
            Return Me.o__ParentButton IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' create the empty list of ribbon buttons on demand
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property RibbonButtons() As List(Of RibbonButton)
        Get
            ' The list is created on first access. RibbonButtonCount reads the field directly so
            ' that counting never creates it.
            If (Me.o__RibbonButtons Is Nothing) Then
                Me.o__RibbonButtons = New List(Of RibbonButton)
            End If
            Return Me.o__RibbonButtons
        End Get
    End Property

    Friend ReadOnly Property HasRibbonButtons() As Boolean
        Get
            Return Me.RibbonButtonCount > 0
        End Get
    End Property

    Friend ReadOnly Property RibbonButtonCount() As Integer
        Get
            Dim i_Return As Integer = 0

            If (Me.o__RibbonButtons IsNot Nothing) Then
                i_Return = Me.RibbonButtons.Count
            End If

            Return i_Return
        End Get
    End Property

#End Region

#Region " MindManager Control and associated properties"

    Default Friend Overloads Property MMControl(ByVal b_CreateOnDemand As Boolean) As Control
        Get
            Dim o_RibbonTab As RibbonTab = Nothing
            Dim o_RibbonButton As RibbonButton = Nothing

            MMControl = Nothing

            ' Lookup order is: a control this button owns, then one borrowed from another button,
            ' then creation if allowed. Passing False never creates anything and returns Nothing
            ' when neither reference is held.
            If (Me.m__MMControlLocal IsNot Nothing) Then
                ' we own the control
                MMControl = Me.m__MMControlLocal

            ElseIf (Me.m__MMControlRemote IsNot Nothing) Then
                ' someone else owns the control
                MMControl = Me.m__MMControlRemote

            ElseIf (b_CreateOnDemand) Then
                ' we dont hold a reference to the control and we can create on demand
                Try
                    ' maybe Me.URI has been defined and registered as being something else
                    If (Me.HasURI) Then
                        ' Another button with the same URI, this one excluded, supplies the
                        ' control. That button is asked with the same create flag, so its control
                        ' may be created by this call.
                        o_RibbonButton = Commons.o__BaseApp.GetRibbonButtonByURI(Me.URI, Nothing, Nothing, Me)
                        If (o_RibbonButton IsNot Nothing) Then
                            Me.m__MMControlRemote = o_RibbonButton.MMControl(b_CreateOnDemand)
                            MMControl = Me.m__MMControlRemote
                        End If
                    End If

                    If (MMControl Is Nothing) Then

                        ' maybe someone else owns a button with the same Me.CaptionResolved
                        o_RibbonTab = Commons.o__BaseApp.GetRibbonTabByMMTab(Me.ParentGroup.ParentTab.MMTab(False), Me.ParentGroup.ParentTab)
                        If (o_RibbonTab IsNot Nothing) Then
                            ' someone else owns the control - there must be only one
                            If (o_RibbonTab.HasRibbonButtonByCaption(Me.CaptionResolved, Nothing, Me)) Then
                                ' someone else owns the control
                                Me.m__MMControlRemote = _
                                    o_RibbonTab.GetRibbonButtonByCaption(Me.CaptionResolved, Nothing, Me).MMControl(b_CreateOnDemand)
                                MMControl = Me.m__MMControlRemote
                            End If
                            o_RibbonTab = Nothing
                        End If

                    End If

                    ' Evaluated only when no other button supplied a control. A command is created
                    ' or borrowed even on the popup-menu branch, which builds its control from the
                    ' caption instead.
                    If (MMControl Is Nothing AndAlso Me.MMCommand(True) IsNot Nothing) Then
                        ' no one else lays claim to the MMCommand so proceed
                        If (Not Me.HasParentButton) Then
                            If (Me.HasRibbonButtons) Then
                                ' determine if is a single part butten or popup menu
                                Me.m__MMControlLocal = _
                                    Me.ParentGroup.MMGroup(True).GroupControls.AddTwoPartButton _
                                        (Me.MMCommand(True), 0)
                                Throttle(3)
                            Else
                                Me.m__MMControlLocal = _
                                    Me.ParentGroup.MMGroup(True).GroupControls.AddButton(Me.MMCommand(True), 0)
                                Throttle(2)
                            End If
                        ElseIf (Me.HasRibbonButtons) Then
                            ' has parent but has RibbonButtons => menu
                            Me.m__MMControlLocal = _
                                Me.ParentButton.MMControl(True).Controls.AddPopupMenu(Me.CaptionResolved, 0)
                            Throttle(3)
                        Else
                            ' has parent and no RibbonButtons => button
                            Me.m__MMControlLocal = Me.ParentButton.MMControl(True).Controls.AddButton(Me.MMCommand(True), 0)
                            Throttle(2)
                        End If

                        MMControl = Me.m__MMControlLocal
                    End If

                    ' The URI is registered only when this button created the control itself.
                    ' Borrowed controls are registered by their owner.
                    If (Not String.IsNullOrEmpty(Me.URI)) Then
                        If (Me.m__MMControlLocal IsNot Nothing) Then
                            Commons.o__UriRegistry.RegisterURI(Me.URI)
                        End If
                    End If

                Catch ex As Exception
                    ' Errors are shown and the getter returns Nothing, so Export() reports False
                    ' for this button.
                    ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                 String.Format("Tab ""{0}"" / Group ""{1}"" / Button ""{2}""", _
                                                Me.ParentGroup.ParentTab.CaptionResolved, _
                                                Me.ParentGroup.CaptionResolved, _
                                                Me.CaptionResolved), ex, _
                                 InfoForm.EnumInfoFormType.ift_Error, True)
                Finally
                    o_RibbonTab = Nothing
                    o_RibbonButton = Nothing
                End Try

            End If

        End Get
        Set(ByVal Value As Control)

            ' Only Nothing is handled; assigning any other control is ignored.
            If (Value Is Nothing) Then
                ' set to Nothing to break all connections.

                If (Me.m__MMControlLocal IsNot Nothing) Then
                    If (Me.m__MMControlLocal.Controls.Count = 0) Then
                        Me.m__MMControlLocal.Delete()
                        Throttle(2)
                        H7861Workaround3(Me.MMCommand(False).RegisteredName)
                    End If
                    Me.m__MMControlLocal = Nothing
                End If

                ' A borrowed control is never deleted here; only the reference is dropped, and the
                ' owning button keeps it on the ribbon.
                If (Me.m__MMControlRemote IsNot Nothing) Then
                    Me.m__MMControlRemote = Nothing
                    Throttle(2)
                End If

            End If

        End Set
    End Property

    Friend ReadOnly Property HasMMControl() As Boolean
        Get
            ' Passing False checks without creating a control or command.
            Return Me.MMControl(False) IsNot Nothing
        End Get
    End Property

    Private Property MMCommand(ByVal b_CreateOnDemand As Boolean) As Command
        Get
            Dim o_RibbonTab As RibbonTab = Nothing

            MMCommand = Nothing

            ' Same lookup order as MMControl: a local command, then a borrowed one, then creation
            ' when allowed.
            If (Me.m__MMCommandLocal IsNot Nothing) Then
                ' command reference held here
                MMCommand = Me.m__MMCommandLocal

            ElseIf (Me.m__MMCommandRemote IsNot Nothing) Then
                ' command reference held elsewhere
                MMCommand = Me.m__MMCommandRemote

            ElseIf (b_CreateOnDemand) Then

                ' we don;t yet refer to an MMCommand instance and we can create on demand
                If (Me.HasURI) Then
                    ' maybe the URI is registered 
                    If (Commons.o__BaseApp.HasRibbonButtonByURI(Me.URI, Nothing, Nothing, Me)) Then
                        ' A command borrowed from another button raises its events on that button,
                        ' because only m__MMCommandLocal is declared WithEvents. Clicks and state
                        ' updates are therefore handled by the owner.
                        Me.m__MMCommandRemote = Commons.o__BaseApp.GetRibbonButtonByURI(Me.URI, Nothing, Nothing, Me).MMCommand(b_CreateOnDemand)
                        MMCommand = Me.m__MMCommandRemote
                    End If
                End If

                If (MMCommand Is Nothing) Then

                    ' or maybe some one else owns a button with the same Me.CaptionResolved
                    o_RibbonTab = Commons.o__BaseApp.GetRibbonTabByMMTab(Me.ParentGroup.ParentTab.MMTab(False), Me.ParentGroup.ParentTab)
                    If (o_RibbonTab IsNot Nothing) Then
                        If (o_RibbonTab.HasRibbonButtonByCaption(Me.CaptionResolved, Nothing, Me)) Then
                            ' yes, we should pick up a reference and return it
                            Me.m__MMCommandRemote = _
                                o_RibbonTab.GetRibbonButtonByCaption(Me.CaptionResolved, Nothing, Me).MMCommand(b_CreateOnDemand)
                            MMCommand = Me.m__MMCommandRemote
                        End If
                        o_RibbonTab = Nothing
                    End If
                End If

                If (MMCommand Is Nothing) Then

                    ' no one else lays claim to this command so let's create one here
                    Dim s_ShortName As String = String.Format("{0}.{1}", Me.ThisApp.ID, Me.ID.ToString)
                    ' Assigning the WithEvents field wires UpdateState and Click to this instance.
                    Me.m__MMCommandLocal = Utilities.MMCommandAdd(s_ShortName)
                    MMCommand = Me.m__MMCommandLocal

                    If (Me.m__MMCommandLocal IsNot Nothing) Then
                        With Me.m__MMCommandLocal
                            ' the order is important here

                            ' set Me.CaptionResolved first - it should contain no Links
                            .Caption = Me.CaptionWithShortcut

                            ' set Me.IsUndoable if True, set Me.UndoCaption
                            .IsUndoable = Me.IsUndoable
                            If (Me.IsUndoable) Then
                                .UndoCaption = Me.UndoCaptionResolved(False)
                            End If

                            ' tool tip is Me.TipResolved and Me.CaptionResolved
                            If (Me.HasTip) Then
                                ' The tooltip is the tip, a line feed, then the caption. For
                                ' example, tip "Opens a file" and caption "Open" give "Opens a
                                ' file" over "Open".
                                .ToolTip = String.Format("{0}{1}{2}", Me.TipResolved, vbLf, Me.CaptionResolved)
                            End If

                            ' image (once tip is set)
                            Me.CommandSetImage(Me.m__MMCommandLocal, Me.ImageResolved)
                        End With
                    End If

                End If

            End If

        End Get
        Set(ByVal m_Value As Command)

            ' if set to Nothing then kill the connection

            If (m_Value Is Nothing) Then

                ' break Me.MMControl link
                Me.MMControl(False) = Nothing

                If (Me.m__MMCommandLocal IsNot Nothing) Then
                    ' we've got the command reference

                    ' make sure that MM loses all references to this command
                    Me.m__MMCommandLocal.SetDynamicMenu(MmDynamicMenu.mmDynamicMenuNone, Not True)

                    ' remove the MMCommand from MindManager
                    Utilities.MMCommandRemove(Me.m__MMCommandLocal)

                End If

                If (Me.m__MMCommandRemote IsNot Nothing) Then
                    ' remove our reference to command
                    Me.m__MMCommandRemote = Nothing

                End If

            End If
        End Set
    End Property

    Friend Overrides Sub UpdateChecked(ByVal m_Document As Document, ByVal m_Object As DocumentObject, ByRef b_Checked As Boolean)

        ' if no children then defer to Action
        ' if Action - use it
        ' else all children that are IsDefault must agree.

        Dim o_RibbonButton As RibbonButton

        ' Reset first so that every path without an answer reports unchecked.
        b_Checked = False

        If (Not Me.HasRibbonButtons) Then
            MyBase.UpdateChecked(m_Document, m_Object, b_Checked)

        ElseIf (Me.HasAction) Then
            ' take explicit Action if any specified
            MyBase.UpdateChecked(m_Document, m_Object, b_Checked)

        Else
            ' Only the first child flagged IsDefault is consulted. With no such child the result
            ' stays False.
            For Each o_RibbonButton In Me.RibbonButtons
                If (o_RibbonButton.IsDefault) Then
                    o_RibbonButton.UpdateChecked(m_Document, m_Object, b_Checked)
                    Exit For
                End If
            Next
        End If

    End Sub

    Friend Overrides Sub UpdateEnabled(ByVal m_Document As Document, ByVal m_Object As DocumentObject, ByRef b_Enabled As Boolean)

        ' if no children then defer to Action
        ' if Action - use it
        ' else all children that are IsDefault must agree.

        Dim o_RibbonButton As RibbonButton

        ' Reset first so that every path without an answer reports disabled.
        b_Enabled = False

        If (Not Me.HasRibbonButtons) Then
            MyBase.UpdateEnabled(m_Document, m_Object, b_Enabled)

        ElseIf (Me.HasAction) Then
            ' take explicit Action if any specified
            MyBase.UpdateEnabled(m_Document, m_Object, b_Enabled)

        Else
            ' Only the first child flagged IsDefault is consulted. With no such child the result
            ' stays False.
            For Each o_RibbonButton In Me.RibbonButtons
                If (o_RibbonButton.IsDefault) Then
                    o_RibbonButton.UpdateEnabled(m_Document, m_Object, b_Enabled)
                    Exit For
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' if no children then defer to Action
    ''' if Action then use it
    ''' else execute what children say
    ''' </summary>
    ''' <param name="m_Document"></param>
    ''' <param name="m_Object"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Function Execute(ByVal m_Document As Document, ByVal m_Object As DocumentObject) As Boolean

        Dim o_RibbonButtonDefault As RibbonButton = Nothing

        Execute = False

        ' An explicit Action wins even when the button has children.
        If (Me.HasAction) Then
            ' take explicit Action if any specified
            Execute = MyBase.Execute(m_Document, m_Object)

        ElseIf (Me.HasRibbonButtons) Then
            ' identify default action as perceived by user

            For Each o_RibbonButton As RibbonButton In Me.RibbonButtons
                ' The chosen child is the first one that is IsDefault, licensed at its EnableLevel
                ' for this app's Upgrade, and has an ActionType other than act_None. Otherwise
                ' nothing runs and the result is False.
                If (o_RibbonButton.IsDefault AndAlso _
                    Commons.o__Licences.FeatureLevelCheck(Me.ThisApp.Upgrade, o_RibbonButton.EnableLevel) AndAlso _
                    o_RibbonButton.ActionType <> Commons.EnumActionTypes.act_None) Then
                    o_RibbonButtonDefault = o_RibbonButton
                    Exit For
                End If
            Next

            If (o_RibbonButtonDefault IsNot Nothing) Then
                With o_RibbonButtonDefault
                    Dim b_Enabled As Boolean = False

                    ' The enabled test uses this button's UpdateEnabled. That consults the first
                    ' IsDefault child, which need not be the child chosen above.
                    Me.UpdateEnabled(m_Document, m_Object, b_Enabled)
                    If (b_Enabled) Then

                        Execute = True
                        ' Basic actions are tried first, then admin actions. The result is False
                        ' and an error is shown only when both fail.
                        If (Not BasicActions.BasicActionExecute(.ThisApp, .ActionType, _
                            .CaptionResolved, .ActionArgsResolved, _
                            m_Document, m_Object)) Then

                            If (Not AdminActions.AdminActionExecute(.ThisApp, .ActionType, _
                                .CaptionResolved, .ActionArgsResolved, True, _
                                m_Document, m_Object)) Then

                                Execute = False
                                Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                      String.Format("Cannot find or execute {0} Action: {1}", _
                                                          .CaptionResolved, _
                                                          Utilities.ArgsSerialise(Me.ThisApp.WriteSchema(False), _
                                                                         .ActionArgsResolved)), _
                                                      Nothing, InfoForm.EnumInfoFormType.ift_Error, True)
                            End If

                        End If
                    End If
                End With
            End If
        End If

        o_RibbonButtonDefault = Nothing

    End Function

    ''' <summary>
    ''' add the shortcut string
    ''' Do NOT include ampersands in the TopicsProperties collection.
    ''' If Parent is present then retain existing buttonface
    ''' add ampersand to caption if filler as user will not see
    ''' a shortcut on a ribbon button - only a menu.
    ''' Otherwise display caption and shortcut in caption as you will not see shortcut in a menu
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Overrides Function CaptionWithShortcut() As String

        Dim i_Index As Integer
        Dim s_ShortcutChar As String

        CaptionWithShortcut = Me.CaptionResolved

        If (Me.HasShortcut) Then
            ' A top-level button shows the shortcut on a second line. For example, caption "Save"
            ' and shortcut "S" give "Save" over "S".
            If (Not Me.HasParentButton) Then
                ' no parent then caption should contain link in case of template located on CDRom say
                CaptionWithShortcut = String.Format("{0}{1}{2}", Me.CaptionResolved, vbLf, Me.Shortcut)
            Else
                ' child button
                s_ShortcutChar = Me.Shortcut.Substring(0, 1)
                If (Not CaptionWithShortcut.Contains("&") AndAlso _
                    CaptionWithShortcut.Contains(s_ShortcutChar)) Then
                    ' no ampersand in caption and shortcut intended explicitly so give it to user
                    i_Index = CaptionWithShortcut.IndexOf(s_ShortcutChar)
                    CaptionWithShortcut = CaptionWithShortcut.Substring(0, i_Index) & _
                        "&" & CaptionWithShortcut.Substring(i_Index, CaptionWithShortcut.Length - i_Index)

                    ' could just strip out shortcut for global prefix button but leave them to it
                End If
            End If
        End If

    End Function

    Private Sub MMCommand_UpdateState(ByRef b_Enabled As Boolean, ByRef b_Checked As Boolean) _
        Handles m__MMCommandLocal.UpdateState
        ' case of single button with MMCommand but no ribbon buttons
        If (Me.HasRibbonButtons) Then
            b_Enabled = True
        Else
            Me.UpdateEnabled(Nothing, Nothing, b_Enabled)
        End If
        Me.UpdateChecked(Nothing, Nothing, b_Checked)

    End Sub

    Private Sub MMCommand_Click() Handles m__MMCommandLocal.Click

        ' case of RibbonCustomAction with MMCommand but no child ribbon buttons
        Me.Execute(Nothing, Nothing)

    End Sub

#End Region

#Region " Native MindMangager IDisposable"

    ' To detect redundant calls
    Protected Overridable Overloads Sub Dispose(ByVal b_Disposing As Boolean)
        If Not Me.b_DisposedValue Then

            ' NB we are being disposed deliberately by the developer
            If (b_Disposing) Then

                ' release managed resources 

                If (Me.o__RibbonButtons IsNot Nothing) Then
                    ' Children are disposed recursively and references dropped. Host controls and
                    ' commands are not deleted here; Unexport does that.
                    For Each o_RibbonButton As RibbonButton In Me.o__RibbonButtons
                        o_RibbonButton.Dispose()
                    Next
                    Me.o__RibbonButtons.Clear()
                    Me.o__RibbonButtons = Nothing
                End If

                If (Me.m__MMControlLocal IsNot Nothing) Then
                    Me.m__MMControlLocal = Nothing
                End If

                If (Me.m__MMCommandLocal IsNot Nothing) Then
                    Me.m__MMCommandLocal = Nothing
                End If

                Me.o__ThisApp = Nothing
                Me.o__ParentButton = Nothing
                Me.o__ParentGroup = Nothing

            Else

                ' release unmanaged resources dont delete from MindManager they can get themselves
            End If

        End If
        Me.b_DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(ByVal b_Disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
