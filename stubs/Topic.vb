' Stand-in for the host program: topics and what hangs on them (notes, attachments, hyperlinks,
' icons, text labels, custom properties, formatting values).
Imports System.Globalization
Imports System.Linq

Namespace Mindjet.MindManager.Interop

    Public Class DocumentObject
        Inherits AttributeOwner
        Public Overridable ReadOnly Property Type As MmDocumentObjectType
        Public ReadOnly Property Document As Document
        Friend Sub New(doc As Document)
            Document = doc
        End Sub
        Friend Overrides Sub Touch()
            Document.Touch()
        End Sub
        ''' <summary>Makes this object the only selected one.</summary>
        Public Sub SelectOnly()
            Document.Selection.SetTo(Me)
        End Sub
    End Class

    Public Class Topics
        Inherits HostList(Of Topic)
        Private ReadOnly Owner As Topic
        Friend Sub New(owner As Topic, items As IEnumerable(Of Topic))
            Me.Owner = owner
            List.AddRange(items)
        End Sub
        Public Function Add(text As String) As Topic
            Return Owner.AddSubTopic(text)
        End Function
    End Class

    Public Class Topic
        Inherits DocumentObject
        Friend GuidValue As String = System.Guid.NewGuid().ToString()
        Private TextValue As String = ""
        Friend ReadOnly Children As New List(Of Topic)
        Friend IsFloating As Boolean

        Friend Sub New(doc As Document, parent As Topic, text As String)
            MyBase.New(doc)
            ParentTopic = parent : TextValue = text
            Notes = New Notes(Me) : Attachments = New Attachments(Me) : Hyperlinks = New Hyperlinks(Me)
            Icons = New Icons(Me) : TextLabels = New TextLabels(Me) : DataContainer = New DataContainer(Me)
        End Sub

        Public Overrides ReadOnly Property Type As MmDocumentObjectType = MmDocumentObjectType.mmDocumentObjectTypeTopic
        Public ReadOnly Property Guid As String
            Get
                Return GuidValue
            End Get
        End Property
        Public Property Text As String
            Get
                Return TextValue
            End Get
            Set(value As String)
                TextValue = If(value, "") : Touch()
            End Set
        End Property
        Public ReadOnly Property ParentTopic As Topic
        Public ReadOnly Property Notes As Notes
        Public ReadOnly Property Attachments As Attachments
        Public ReadOnly Property Hyperlinks As Hyperlinks
        Public ReadOnly Property Icons As Icons
        Public ReadOnly Property TextLabels As TextLabels
        Public ReadOnly Property DataContainer As DataContainer
        Public ReadOnly Property Shape As New TopicShape
        Public ReadOnly Property FillColor As New TopicColor
        Public ReadOnly Property LineColor As New TopicColor
        Public ReadOnly Property TextColor As New TopicColor
        Public ReadOnly Property Image As New TopicImage
        Public ReadOnly Property HasImage As Boolean
            Get
                Return Image.FileName <> ""
            End Get
        End Property
        Public ReadOnly Property Boundary As TopicBoundary = Nothing
        Public ReadOnly Property HasBoundary As Boolean = False
        Public ReadOnly Property ParentBoundary As TopicBoundary = Nothing
        Public ReadOnly Property ParentRelationship As Relationship = Nothing
        Public ReadOnly Property AllCalloutTopics As Topics
            Get
                Return New Topics(Me, {})
            End Get
        End Property
        Public ReadOnly Property CalloutTopics As Topics
            Get
                Return AllCalloutTopics
            End Get
        End Property
        Public ReadOnly Property AllRelationships As New HostList(Of Relationship)
        Public ReadOnly Property Relationships As HostList(Of Relationship)
            Get
                Return AllRelationships
            End Get
        End Property
        Public Property Filtered As Boolean
        Public Property Faded As Boolean
        Public ReadOnly Property LevelOfDetail As Integer = -1

        ''' <summary>Direct subtopics, filtered ones included.</summary>
        Public ReadOnly Property AllSubTopics As Topics
            Get
                Return New Topics(Me, Children)
            End Get
        End Property
        ''' <summary>Direct subtopics; filtered ones only when includeFiltered.</summary>
        Public ReadOnly Property SubTopics(Optional includeFiltered As Boolean = False) As Topics
            Get
                Return New Topics(Me, Children.Where(Function(c) includeFiltered OrElse Not c.Filtered))
            End Get
        End Property
        Public ReadOnly Property IsCentralTopic As Boolean
            Get
                Return Document.CentralTopic Is Me
            End Get
        End Property
        Public ReadOnly Property IsMainTopic As Boolean
            Get
                Return ParentTopic IsNot Nothing AndAlso ParentTopic.IsCentralTopic
            End Get
        End Property
        Public ReadOnly Property IsFloatingTopic As Boolean
            Get
                Return IsFloating
            End Get
        End Property
        Public ReadOnly Property IsCalloutTopic As Boolean = False
        Public ReadOnly Property IsSelected As Boolean
            Get
                Return Document.Selection.List.Contains(Me)
            End Get
        End Property

        Public Function AddSubTopic(text As String) As Topic
            Dim t As New Topic(Document, Me, text)
            Children.Add(t) : Touch() : t.Inserted()
            Return t
        End Function
        Friend Sub Inserted()
            If Not Document.Loading Then Document.App.FireEvents(True, 1, MmEventTime.mmEventTimeAfter, Me)
        End Sub
        Public Sub Delete()
            If IsCentralTopic Then Throw New InvalidOperationException("The central topic cannot be deleted.")
            If ParentTopic Is Nothing Then Document.Floating.Remove(Me) Else ParentTopic.Children.Remove(Me)
            Dim gone As New List(Of Topic)
            Collect(gone, True)
            Document.Selection.List.RemoveAll(Function(o) gone.Contains(TryCast(o, Topic)))
            Touch()
        End Sub
        Friend Sub Collect(into As List(Of Topic), includeFiltered As Boolean)
            If Filtered AndAlso Not includeFiltered Then Return
            into.Add(Me)
            For Each c As Topic In Children
                c.Collect(into, includeFiltered)
            Next
        End Sub
        Public Sub CreateImage(fileName As String)
            Image.FileName = fileName : Touch()
        End Sub
        Public Sub SetLevelOfDetail(level As Integer)
            _LevelOfDetail = level
        End Sub
        Public Sub Focus()
        End Sub
        Public Sub SnapIntoView()
        End Sub
        Public Sub CenterInView()
        End Sub
    End Class

    Public Class Notes
        Private ReadOnly Owner As Topic
        Private TextValue As String = ""
        Friend Sub New(owner As Topic)
            Me.Owner = owner
        End Sub
        Public Property Visible As Boolean
        Public Property Text As String
            Get
                Return TextValue
            End Get
            Set(value As String)
                TextValue = If(value, "") : Owner.Touch()
            End Set
        End Property
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return TextValue = ""
            End Get
        End Property
        Public ReadOnly Property IsPlainTextOnly As Boolean = True
        ''' <summary>The plain text as a minimal RTF document.</summary>
        Public ReadOnly Property TextRTF As String
            Get
                Dim sb As New Text.StringBuilder("{\rtf1\ansi\deff0 ")
                For Each ch As Char In TextValue.Replace(vbCrLf, vbLf)
                    Select Case ch
                        Case "\"c, "{"c, "}"c : sb.Append("\"c).Append(ch)
                        Case ChrW(10) : sb.Append("\par ")
                        Case Else : If AscW(ch) > 127 Then sb.Append("\u" & AscW(ch).ToString() & "?") Else sb.Append(ch)
                    End Select
                Next
                Return sb.Append("}").ToString()
            End Get
        End Property
        Public Sub Commit()
        End Sub
    End Class

    Public Class Attachments
        Inherits HostList(Of Attachment)
        Private ReadOnly Owner As Topic
        Friend Sub New(owner As Topic)
            Me.Owner = owner
        End Sub
        ''' <summary>Attaches a copy of the file's bytes.</summary>
        Public Function Add(fileName As String) As Attachment
            Dim a As New Attachment(IO.Path.GetFileName(fileName), IO.File.ReadAllBytes(fileName),
                                    IO.File.GetCreationTime(fileName), IO.File.GetLastWriteTime(fileName))
            List.Add(a) : Owner.Touch()
            Return a
        End Function
        Public Sub Remove(index As Integer)
            List.RemoveAt(index - 1) : Owner.Touch()
        End Sub
    End Class

    Public Class Attachment
        Friend GuidValue As String = System.Guid.NewGuid().ToString()
        Friend ReadOnly Data As Byte()
        Friend Sub New(name As String, data As Byte(), created As Date, modified As Date)
            FileName = name : Me.Data = data : TimeCreated = created : TimeModified = modified
        End Sub
        ''' <summary>File name only (no folder).</summary>
        Public ReadOnly Property FileName As String
        Public ReadOnly Property TimeCreated As Date
        Public ReadOnly Property TimeModified As Date
        Public ReadOnly Property Guid As String
            Get
                Return GuidValue
            End Get
        End Property
        Public ReadOnly Property FileSize As Long
            Get
                Return Data.LongLength
            End Get
        End Property
        Public Sub SaveAs(fileName As String)
            IO.File.WriteAllBytes(fileName, Data)
        End Sub
    End Class

    Public Class Hyperlinks
        Inherits HostList(Of Hyperlink)
        Private ReadOnly Owner As Topic
        Friend Sub New(owner As Topic)
            Me.Owner = owner
        End Sub
        Public Function AddHyperlink(address As String) As Hyperlink
            Dim h As New Hyperlink(Owner, address)
            List.Add(h) : Owner.Touch()
            Return h
        End Function
        Public Sub Remove(index As Integer)
            List.RemoveAt(index - 1) : Owner.Touch()
        End Sub
    End Class

    Public Class Hyperlink
        Private ReadOnly Owner As Topic
        Friend Sub New(owner As Topic, address As String)
            Me.Owner = owner : Me.Address = If(address, "")
        End Sub
        Public ReadOnly Property Address As String
        Public Property Title As String = ""
        ''' <summary>The address; a relative file path is resolved against the map's folder.</summary>
        Public ReadOnly Property FullAddress As String
            Get
                Dim folder As String = Owner.Document.Path
                If Address.Contains("://") OrElse Address.StartsWith("mailto:") OrElse folder = "" OrElse IO.Path.IsPathRooted(Address) Then Return Address
                Return IO.Path.GetFullPath(IO.Path.Combine(folder, Address))
            End Get
        End Property
    End Class

    Public Class Icons
        Private ReadOnly Owner As Topic
        Public ReadOnly Stock As New List(Of MmStockIcon)
        Public ReadOnly Custom As New List(Of String)
        Friend Sub New(owner As Topic)
            Me.Owner = owner
        End Sub
        Public Function HasStockIcon(icon As MmStockIcon) As Boolean
            Return Stock.Contains(icon)
        End Function
        Public Function ContainsStockIcon(icon As MmStockIcon) As Boolean
            Return Stock.Contains(icon)
        End Function
        Public Function ContainsCustomIcon(signature As String) As Boolean
            Return Custom.Contains(signature)
        End Function
        Public Sub AddStockIcon(icon As MmStockIcon, flag As Boolean)
            If Not Stock.Contains(icon) Then Stock.Add(icon) : Owner.Touch()
        End Sub
        Public Sub RemoveStockIcon(icon As MmStockIcon)
            If Stock.Remove(icon) Then Owner.Touch()
        End Sub
    End Class

    Public Class TextLabels
        Private ReadOnly Owner As Topic
        Public ReadOnly Labels As New List(Of String)
        Friend Sub New(owner As Topic)
            Me.Owner = owner
        End Sub
        Public Function ContainsTextLabel(label As String) As Boolean
            Return Labels.Contains(label)
        End Function
        Public Sub AddTextLabel(label As String, flag As Boolean)
            If Not Labels.Contains(label) Then Labels.Add(label) : Owner.Touch()
        End Sub
        Public Sub RemoveTextLabel(label As String)
            If Labels.Remove(label) Then Owner.Touch()
        End Sub
    End Class

    Public Class DataContainer
        Friend ReadOnly Owner As Topic
        Friend Sub New(owner As Topic)
            Me.Owner = owner
            CustomProperties = New CustomProperties With {.CustomPropertyCollection = New CustomPropertyCollection(owner)}
        End Sub
        Public ReadOnly Property DataContainerType As MmDataContainerType
        Public Property Visible As Boolean = True
        Public ReadOnly Property CustomProperties As CustomProperties
        Public Sub InsertCustomProperties()
            _DataContainerType = MmDataContainerType.mmDataContainerTypeCustomProperties
        End Sub
    End Class

    Public Class CustomProperties
        Public Property CustomPropertyCollection As CustomPropertyCollection
    End Class

    Public Class CustomPropertyCollection
        Inherits HostList(Of CustomProperty)
        Private ReadOnly Owner As Topic
        Friend Sub New(owner As Topic)
            Me.Owner = owner
        End Sub
        Public Function AddCustomProperty(uri As String, name As String, format As MmCustomPropertyFormatType) As CustomProperty
            If Owner.DataContainer.DataContainerType <> MmDataContainerType.mmDataContainerTypeCustomProperties Then
                Throw New InvalidOperationException("The topic holds no custom properties.")
            End If
            RemoveCustomProperty(uri)
            Dim p As New CustomProperty(Owner, uri, name, format)
            List.Add(p) : Owner.Touch()
            Return p
        End Function
        Public Sub RemoveCustomProperty(uri As String)
            If List.RemoveAll(Function(p) p.Uri = uri) > 0 Then Owner.Touch()
        End Sub
    End Class

    Public Class CustomProperty
        Private ReadOnly Owner As Topic
        Private ValueObject As Object = ""
        Friend Sub New(owner As Topic, uri As String, name As String, format As MmCustomPropertyFormatType)
            Me.Owner = owner : Me.Uri = uri : CustomPropertyName = name
            CustomPropertyFormat = New PropertyFormat With {.FormatType = format}
            Value = If(format = MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText, "", CObj(0))
        End Sub
        Public ReadOnly Property Uri As String
        Public ReadOnly Property CustomPropertyName As String
        Public ReadOnly Property CustomPropertyFormat As PropertyFormat
        Public Property Basic As Boolean = True
        Public Property [ReadOnly] As Boolean
        ''' <summary>Stored converted to the format: String, Integer, Boolean, Date or Double.</summary>
        Public Property Value As Object
            Get
                Return ValueObject
            End Get
            Set(v As Object)
                Select Case CustomPropertyFormat.FormatType
                    Case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText : ValueObject = CStr(v)
                    Case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeInteger : ValueObject = CInt(v)
                    Case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean : ValueObject = CBool(v)
                    Case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeDateAndTime, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeDate,
                         MmCustomPropertyFormatType.mmCustomPropertyFormatTypeTime
                        ValueObject = If(TypeOf v Is Date, CDate(v), If(IsNumeric(v), Date.FromOADate(CDbl(v)), CDate(v)))
                    Case Else : ValueObject = CDbl(v)
                End Select
                Owner.Touch()
            End Set
        End Property
        ''' <summary>The value as shown: text, number, True/False, or the date/time in the current culture.</summary>
        Public ReadOnly Property DisplayValue As String
            Get
                Dim d As Date
                Select Case CustomPropertyFormat.FormatType
                    Case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeDate : d = CDate(ValueObject) : Return d.ToShortDateString()
                    Case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeTime : d = CDate(ValueObject) : Return d.ToShortTimeString()
                    Case MmCustomPropertyFormatType.mmCustomPropertyFormatTypePercentage : Return (CDbl(ValueObject) * 100).ToString(CultureInfo.CurrentCulture) & "%"
                    Case Else : Return Convert.ToString(ValueObject, CultureInfo.CurrentCulture)
                End Select
            End Get
        End Property
    End Class

    Public Class PropertyFormat
        Public Property FormatType As MmCustomPropertyFormatType
    End Class

    Public Class TopicShape
        Public Property Standard As MmStandardTopicShape
        Public Property Floating As MmFloatingTopicShape
        Public Property Callout As MmCalloutTopicShape
        Public Sub SetTypes(standard As MmStandardTopicShape, floating As MmFloatingTopicShape, callout As MmCalloutTopicShape)
            Me.Standard = standard : Me.Floating = floating : Me.Callout = callout
        End Sub
    End Class

    ''' <summary>A topic colour (ARGB).</summary>
    Public Class TopicColor
        Public Property Value As Integer
    End Class

    Public Class TopicImage
        Public Property FileName As String = ""
        Public Property Height As Single
        Public Property Width As Single
        Public Sub Delete()
            FileName = ""
        End Sub
    End Class

    Public Class TopicBoundary
        Public ReadOnly Property HasSummaryTopic As Boolean
        Public ReadOnly Property SummaryTopic As Topic
    End Class

    Public Class Relationship
        Public ReadOnly Property AllCalloutTopics As New Topics(Nothing, {})
        Public Function GetTopics(flag As Boolean) As Topics
            Return New Topics(Nothing, {})
        End Function
    End Class

End Namespace
