' Holds one application event belonging to a parent App: its name, event type, enable level,
' enabled and action argument lists, and a guid. The event can be loaded from XML attributes or
' from MindManager topic custom properties, and saved back to either form or to a one-line
' indented text summary. Only the XML import registers the event with Commons.o__CommonEventInfos,
' and Dispose unregisters it. Setting EventType also recomputes IsPeriodicEvent, and Description
' is built once on first read and then cached.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Windows.Forms

Imports Mindjet.MindManager.Interop

Partial Class AppEvent
    Inherits ActionBase
    Implements IDisposable

#Region "Member variables"
    Private s__Name As String = String.Empty
    Private b__IsSuspended As Boolean = False
    Private e__EventType As Commons.EnumEventType = Commons.EnumEventType.evt_None
    Private b__IsPeriodicEvent As Boolean = False
    ''' <summary>
    ''' Cached text for Description; an empty value means it has not been built yet.
    ''' </summary>
    Private s__Description As String = String.Empty
    Private b_DisposedValue As Boolean
#End Region

#Region "Public properties and methods"
    ''' <summary>
    ''' Stores the owning App and tags this element as cet_AppEvent so shared config code can tell
    ''' element kinds apart.
    ''' </summary>
    Friend Sub New(o_ParentApp As App)
        o__ThisApp = o_ParentApp
        e__ConfigElementType = Commons.EnumConfigElementType.cet_AppEvent
    End Sub

    Friend Property Name As String
        Get
            Return s__Name
        End Get
        Set(value As String)
            s__Name = value
        End Set
    End Property

    Friend Property IsSuspended As Boolean
        Get
            Return b__IsSuspended
        End Get
        Set(value As Boolean)
            b__IsSuspended = value
        End Set
    End Property

    ''' <summary>
    ''' Nests the event two spaces deeper than its parent in text exports; for example, a parent
    ''' indent of "  " gives "    ", and with no parent the indent is empty.
    ''' </summary>
    Friend Function Indent() As String
        Indent = String.Empty
        If Not ThisApp Is Nothing Then
            Indent = ThisApp.Indent() & "  "
        End If
    End Function

    Friend Property EventType As Commons.EnumEventType
        Get
            Return e__EventType
        End Get
        Set(value As Commons.EnumEventType)

            e__EventType = value

            ' Only the five fixed-interval types count as periodic, and any other value, including
            ' evt_None, clears the flag. Writing e__EventType directly would leave the flag stale.
            Select Case value
                Case Commons.EnumEventType.evt_30Seconds, _
                     Commons.EnumEventType.evt_1Minute, _
                     Commons.EnumEventType.evt_2Minutes, _
                     Commons.EnumEventType.evt_5Minutes, _
                     Commons.EnumEventType.evt_10Minutes
                    b__IsPeriodicEvent = True
                Case Else
                    b__IsPeriodicEvent = False
            End Select

        End Set
    End Property

    Friend ReadOnly Property IsPeriodicEvent As Boolean
        Get
            Return b__IsPeriodicEvent
        End Get
    End Property
    ''' <summary>
    ''' Joins the event type name, the enable level as an integer and both comma-joined argument
    ''' lists with no separator between the parts. Events with the same values therefore give the
    ''' same string.
    ''' </summary>
    Friend ReadOnly Property Hash As String
        Get
            Hash = EventType.ToString
            Hash &= CInt(EnableLevel).ToString
            Hash &= Join(EnabledArgs, ",")
            Hash &= Join(ActionArgs, ",")
        End Get
    End Property


    ''' <summary>
    ''' Reads only the attributes that are present, so missing ones keep their current values. If
    ''' any read throws, for example a non-integer enableLevel under ReadContentAsInt, the error
    ''' form is shown, False is returned, and the values set before the failure remain.
    ''' </summary>
    Friend Function Import(ByRef o_XMLReader As XmlReader) As Boolean

        Import = True

        Try

            If o_XMLReader.MoveToAttribute("name") Then
                Name = o_XMLReader.ReadContentAsString
            End If


            If o_XMLReader.MoveToAttribute("eventType") Then
                EventType = Commons.StringToEventType(o_XMLReader.ReadContentAsString())
            End If


            If o_XMLReader.MoveToAttribute("enableLevel") Then
                EnableLevel = Utilities.IntegerToFeatureLevel(o_XMLReader.ReadContentAsInt())
            End If


            If o_XMLReader.MoveToAttribute("enabled") Then
                SetEnabledArgs(o_XMLReader.ReadContentAsString)
            End If


            If o_XMLReader.MoveToAttribute("action") Then
                Action = o_XMLReader.ReadContentAsString
            End If


            If o_XMLReader.MoveToAttribute("guid") Then
                ' The guid is trimmed so stray whitespace from the file does not stop it matching
                ' topic guids.
                Guid = o_XMLReader.ReadContentAsString.Trim
            End If


            ' Registration runs only after every attribute has been read, so the registry sees the
            ' final values. A failed import never reaches this line and so is never registered.
            Commons.o__CommonEventInfos.Register(o__ThisApp, Me)


        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Import = False
        End Try
    End Function

    ''' <summary>
    ''' Guid and name are always taken from the topic. eventType, enableLevel and enabled are
    ''' applied only when the topic has that property, while action is always read. This overload
    ''' has no error handling, so exceptions reach the caller, and it always returns True without
    ''' registering the event.
    ''' </summary>
    Friend Function Import(m_Topic As Topic) As Boolean
        Import = True

        Guid = m_Topic.Guid
        Name = Utilities.TopicGetText(m_Topic)


        If Utilities.TopicHasCustomProperty(m_Topic, "eventType") Then
            EventType = Commons.StringToEventType(Utilities.TopicGetConfigPropertyAsString(m_Topic, "eventType"))
        End If

        If Utilities.TopicHasCustomProperty(m_Topic, "enableLevel") Then
            ' The 0 is the fallback passed to the integer property reader for this lookup.
            EnableLevel = Utilities.IntegerToFeatureLevel(Utilities.TopicGetPropertyValueAsInteger(m_Topic, "enableLevel", 0))
        End If

        If Utilities.TopicHasCustomProperty(m_Topic, "enabled") Then
            SetEnabledArgs(Utilities.TopicGetConfigPropertyAsString(m_Topic, "enabled"))
        End If

        Action = Utilities.TopicGetConfigPropertyAsString(m_Topic, "action")
    End Function

    ''' <summary>
    ''' Finds or creates the config topic under m_ParentTopic by guid and name, writes the event's
    ''' properties to it, and hands the topic back through m_TargetTopic. Any exception shows the
    ''' error form and makes the method return False.
    ''' </summary>
    Friend Function Export(m_ParentTopic As Topic, _
                                ByRef m_TargetTopic As Topic, _
                                Optional b_Select As Boolean = False, _
                                Optional b_Expand As Boolean = False, _
                                Optional b_SelectNew As Boolean = False) As Boolean

        Dim s_Text As String = String.Empty

        Export = True

        Try

            m_TargetTopic = Utilities.TopicGetConfigElementTopic(m_ParentTopic, Guid, Name, Commons.EnumConfigElementType.cet_AppEvent, b_SelectNew)

            Utilities.TopicAssertCustomProperty(m_TargetTopic, "eventType", Commons.EventTypeToString(e__EventType), False, False, True)
            Utilities.TopicAssertCustomProperty(m_TargetTopic, "enableLevel", CInt(EnableLevel), False, False, True)

            ' Both argument lists are serialised with the parent App's write schema, so this and
            ' the XML export produce the same argument text.
            Utilities.TopicSetConfigPropertyAsString(m_TargetTopic, "enabled", _
                                          Utilities.ArgsSerialise(ThisApp.WriteSchema(False), _
                                                                           EnabledArgs), False, False)

            Utilities.TopicSetConfigPropertyAsString(m_TargetTopic, "action", _
                                          Utilities.ArgsSerialise(ThisApp.WriteSchema(False), _
                                                                           ActionArgs), False, False)

            Utilities.TopicUnblock(m_TargetTopic)
            Utilities.TopicShowCustomProperties(m_TargetTopic, b_Expand)

            ' Selecting the topic is not done here but queued as an admin action, with the target
            ' topic's guid as the second argument.
            If b_Select Then
                Commons.o__AdminActionQueue.Enqueue(Nothing, Nothing, Commons.EnumEventType.evt_None, ThisApp, _
                                                              Commons.EnumActionTypes.act_AdminSelectTopic, String.Empty, _
                                                              New String() {String.Empty, m_TargetTopic.Guid})
            End If

        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                    "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Export = False
        End Try
    End Function

    ''' <summary>
    ''' Writes one "appEvent" element whose attribute names match those read by the XML Import. The
    ''' result stays False unless the closing element is written without an exception.
    ''' </summary>
    Friend Function Export(o_XMLTextWriter As XmlTextWriter) As Boolean
        Export = False

        Try


            With o_XMLTextWriter
                .WriteStartElement("appEvent")
                .WriteAttributeString("name", Name)
                .WriteAttributeString("eventType", Commons.EventTypeToString(e__EventType))
                .WriteAttributeString("enableLevel", CType(EnableLevel, Integer).ToString)
                .WriteAttributeString("enabled", _
                                          Utilities.ArgsSerialise(ThisApp.WriteSchema(False), _
                                                                           EnabledArgs))
                .WriteAttributeString("action", _
                                          Utilities.ArgsSerialise(ThisApp.WriteSchema(False), _
                                                                           ActionArgs))


                ' The guid attribute is omitted when there is no guid, and the XML import then
                ' leaves Guid unchanged.
                If HasGuid Then
                    .WriteAttributeString("guid", Guid)
                End If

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
    ''' Appends a single line made of the indent, the element type string, the name in quotes and
    ''' the event type string, separated by spaces. Argument lists are not included.
    ''' </summary>
    Friend Function Export(ByRef s_StringBuilder As StringBuilder) As Boolean
        Export = True
        Dim s_Text As String = String.Format("{0}{1} ""{2}"" {3}", _
                                              {Indent(), _
                                               Commons.ConfigElementTypeToString(Commons.EnumConfigElementType.cet_AppEvent), _
                                               Name, _
                                               Commons.EventTypeToString(e__EventType)})

        s_StringBuilder.AppendLine(s_Text)
    End Function
    Friend Function Export() As Boolean
        Export = True
    End Function

    Friend Function Unexport() As Boolean
        Unexport = True
    End Function

#End Region

#Region "Private functions"
    ''' <summary>
    ''' The text is built only on first access and kept afterwards, so later changes to EventType or
    ''' to the arguments do not change it. The result has the form "eventType:T; CanEnableByLevel:1;
    ''' enabled:a0 a1, a2; action:b0 b1".
    ''' </summary>
    Friend Overloads ReadOnly Property Description As String
        Get
            If String.IsNullOrEmpty(s__Description) Then
                s__Description = String.Format("{0}:{1}", _
                                                "eventType", _
                                                Commons.EventTypeToString(EventType))

                ' The level check is written as 1 or 0 rather than True or False.
                s__Description &= String.Format("; CanEnableByLevel:{0}", _
                                                IIf(CanEnableByLevel, _
                                                   "1", _
                                                   "0"))
                Dim i As Integer

                s__Description &= String.Format("; {0}:", _
                                                "enabled")

                For i = 0 To EnabledArgsResolved.Length - 1
                    s__Description &= GetCleanArg(EnabledArgsResolved, i)
                Next

                s__Description &= String.Format("; {0}:", _
                                                "action")

                For i = 0 To ActionArgsResolved.Length - 1
                    s__Description &= GetCleanArg(ActionArgsResolved, i)
                Next

            End If
            Return s__Description
        End Get
    End Property
    ''' <summary>
    ''' Formats one resolved argument for Description. Index 0 is returned trimmed and unprefixed.
    ''' Later arguments that contain a backslash and name an existing file are cut to the file name.
    ''' Index 1 gets a leading space and higher indexes get ", ". For example, {"open",
    ''' "C:\d\x.txt", "y"} gives "open x.txt, y" when the file exists.
    ''' </summary>
    Private Function GetCleanArg(s_Args() As String, i_Index As Integer) As String
        Dim s_Arg As String = s_Args(i_Index).Trim
        Dim s_CleanArg As String

        If i_Index = 0 Then
            s_CleanArg = s_Arg
        Else
            If s_Arg.Contains("\") Then
                If File.Exists(s_Arg) Then
                    s_Arg = Path.GetFileName(s_Arg)
                End If
            End If

            If i_Index = 1 Then
                s_CleanArg = " " & s_Arg
            Else
                s_CleanArg = ", " & s_Arg
            End If
        End If

        Return s_CleanArg
    End Function

#End Region

#Region "Destructor"
    ' IDisposable
    Protected Overridable Sub Dispose(b_Disposing As Boolean)
        ' Unregisters only on the first call and only while the shared registry exists. The
        ' disposed flag is set either way, so later calls do nothing.
        If Not Me.b_DisposedValue AndAlso Not Commons.o__CommonEventInfos Is Nothing Then
            Commons.o__CommonEventInfos.Unregister(o__ThisApp, Me)

            If b_Disposing Then
                ' Free other state (managed objects).
                o__ThisApp = Nothing

            End If

        End If
        Me.b_DisposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Once disposed explicitly, the object is taken off the finalization queue.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
