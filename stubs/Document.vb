' Stand-in for the host program: documents (maps), their selection, ranges, transactions and the
' plain XML file a map is saved to and opened from.
'
' Map file format (UTF-8 XML; every element and attribute is optional unless stated):
'   <map guid="G" password="P">                  password: Open with another password throws
'     <properties author="" email="" company="" comments="" subject="" category="" manager="" version="0"/>
'     <attributes ns="URI"><attribute name="N" value="V"/>...</attributes>     map attributes, any number of namespaces
'     <markers name="Group" type="Icon|SingleIcon|TextLabel|SingleTextLabel">   map marker groups
'       <marker label="Done" icon="5"/>  <marker label="Mine" custom="SIGNATURE"/>  <marker label="Text label"/>
'     </markers>
'     <topic guid="G" text="Central topic">       the central topic (required, exactly one)
'       <notes>plain text</notes>
'       <attributes ns="URI"><attribute name="N" value="V"/></attributes>
'       <property uri="U (default: N)" name="N" format="Text|Integer|Boolean|DateAndTime|Date|Time|Currency|Percentage|Real"
'                 value="V" basic="True" readonly="False"/>        custom properties (values invariant, dates yyyy-MM-ddTHH:mm:ss)
'       <hyperlink address="A" title="T"/>
'       <attachment name="file.ext" guid="G" created="DATE" modified="DATE">BASE64 OF THE FILE'S BYTES</attachment>
'       <icon stock="5"/>  <icon custom="SIGNATURE"/>
'       <label text="L"/>
'       <topic ...>...</topic>                    subtopics, same shape, any depth
'     </topic>
'     <floating guid="G" text="T">...</floating>  floating topics, same shape as <topic>
'   </map>
' Topics, documents and attachments without a guid get a new one.
Imports System.Globalization
Imports System.Linq
Imports System.Xml

Namespace Mindjet.MindManager.Interop

    Public Class Documents
        Inherits HostList(Of Document)
        Private ReadOnly App As Application
        Friend Sub New(app As Application, visibleOnly As Boolean)
            Me.App = app
            List.AddRange(app.Docs.FindAll(Function(d) d.Visible OrElse Not visibleOnly))
        End Sub
        ''' <summary>A new empty map, shown and activated.</summary>
        Public Function Add(flag As Boolean) As Document
            Return Added(New Document(App), 8, True)
        End Function
        ''' <summary>A new unsaved map holding a copy of the template's content (new guids).</summary>
        Public Function AddFromTemplate(templatePath As String, password As String, flag As Boolean) As Document
            Dim d As New Document(App)
            d.Load(templatePath, password, True)
            Return Added(d, 8, True)
        End Function
        ''' <summary>Opens a map file (or returns it when already open).</summary>
        Public Function Open(path As String, password As String, visible As Boolean) As Document
            Dim full As String = IO.Path.GetFullPath(path)
            Dim d As Document = App.Docs.Find(Function(x) String.Equals(x.FullName, full, StringComparison.OrdinalIgnoreCase))
            If d Is Nothing Then
                d = New Document(App)
                d.Load(full, password, False)
                d.FileName = full
                Return Added(d, 16, visible)
            End If
            If visible Then d.Activate()
            Return d
        End Function
        Private Function Added(d As Document, eventBit As Integer, visible As Boolean) As Document
            d.SetModified(False)
            d.Visible = visible   ' a shown map is among the visible documents when its open event fires
            App.Docs.Add(d)
            App.FireEvents(True, eventBit, MmEventTime.mmEventTimeAfter, d)
            If visible Then d.Activate()
            Return d
        End Function
    End Class

    Public Class Document
        Inherits AttributeOwner
        Friend ReadOnly App As Application
        Friend Visible As Boolean
        Friend Password As String = ""
        Friend Loading As Boolean
        Friend FileName As String = ""
        Private ReadOnly NewName As String
        Friend ReadOnly Floating As New List(Of Topic)

        Friend Sub New(app As Application)
            Me.App = app
            app.MapCounter += 1
            NewName = "Map" & app.MapCounter.ToString(CultureInfo.InvariantCulture)
            CentralTopic = New Topic(Me, Nothing, "Central Topic")
        End Sub

        Public ReadOnly Property Guid As String = System.Guid.NewGuid().ToString()
        Public ReadOnly Property IsModified As Boolean
        Public ReadOnly Property Type As MmDocumentType = MmDocumentType.mmDocumentTypeMap
        Public ReadOnly Property CentralTopic As Topic
        Public ReadOnly Property Selection As New Selection
        Public ReadOnly Property Properties As New DocumentProperties
        Public ReadOnly Property MapMarkerGroups As New MapMarkerGroups
        ''' <summary>File name with extension once saved/opened; "Map1"... before.</summary>
        Public ReadOnly Property Name As String
            Get
                Return If(FileName = "", NewName, IO.Path.GetFileName(FileName))
            End Get
        End Property
        ''' <summary>Folder of the file, "" when never saved.</summary>
        Public ReadOnly Property Path As String
            Get
                Return If(FileName = "", "", IO.Path.GetDirectoryName(FileName))
            End Get
        End Property
        ''' <summary>Equal to Name when never saved.</summary>
        Public ReadOnly Property FullName As String
            Get
                Return If(FileName = "", NewName, FileName)
            End Get
        End Property
        Public ReadOnly Property AllFloatingTopics As Topics
            Get
                Return New Topics(Nothing, Floating)
            End Get
        End Property

        Friend Overrides Sub Touch()
            If Not Loading Then _IsModified = True
        End Sub
        Public Sub SetModified(modified As Boolean)
            _IsModified = modified
        End Sub
        Public Sub Activate()
            Visible = True
            If App.Active Is Me Then Return
            App.Active = Me
            App.FireEvents(True, 128, MmEventTime.mmEventTimeAfter, Me)
        End Sub
        Public Sub Close()
            App.Docs.Remove(Me)
            If App.Active Is Me Then
                App.Active = Nothing
                Dim nxt As Document = App.Docs.FindLast(Function(d) d.Visible)
                If nxt IsNot Nothing Then nxt.Activate()
            End If
        End Sub
        Public Sub Save()
            If FileName = "" Then Throw New InvalidOperationException("The document has never been saved; use SaveAs.")
            SaveAs(FileName, False)
        End Sub
        Public Sub SaveAs(fileName As String, flag As Boolean)
            App.FireEvents(True, 32, MmEventTime.mmEventTimeBefore, Me)
            fileName = IO.Path.GetFullPath(fileName)
            Write(fileName)
            Me.FileName = fileName
            _IsModified = False
            App.FireEvents(True, 32, MmEventTime.mmEventTimeAfter, Me)
        End Sub
        Public Sub Zoom(opt As MmZoomOption)
        End Sub
        Public Function NewTransaction(name As String) As Transaction
            Return New Transaction(Me, name)
        End Function
        Public Function IsEditableFor(p As MmContributorPermissions) As Boolean
            Return True
        End Function
        ''' <summary>Every topic (central, subtopics, floating ones); filtered topics only when includeFiltered.</summary>
        Public Function Range(r As MmRange, includeFiltered As Boolean) As Range
            Dim rg As New Range
            For Each t As Topic In {CentralTopic}.Concat(Floating)
                t.Collect(rg.List, includeFiltered)
            Next
            Return rg
        End Function
        ''' <summary>Host's part: adds a floating topic.</summary>
        Public Function AddFloatingTopic(text As String) As Topic
            Dim t As New Topic(Me, Nothing, text) With {.IsFloating = True}
            Floating.Add(t) : Touch() : t.Inserted()
            Return t
        End Function

#Region "XML"
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
        Private Const DateFormat As String = "yyyy-MM-ddTHH:mm:ss"

        Friend Sub Write(file As String)
            Using w As XmlWriter = XmlWriter.Create(file, New XmlWriterSettings With {.Indent = True})
                w.WriteStartElement("map")
                w.WriteAttributeString("guid", Guid)
                If Password <> "" Then w.WriteAttributeString("password", Password)
                With Properties
                    w.WriteStartElement("properties")
                    For Each kv In {("author", .AuthorName), ("email", .EmailAddress), ("company", .CompanyName), ("comments", .Comments),
                                    ("subject", .Subject), ("category", .Category), ("manager", .ManagerName), ("version", .Version.ToString(Inv))}
                        w.WriteAttributeString(kv.Item1, kv.Item2)
                    Next
                    w.WriteEndElement()
                End With
                WriteAttributes(w, Me)
                For Each g As MapMarkerGroup In MapMarkerGroups
                    w.WriteStartElement("markers")
                    w.WriteAttributeString("name", g.Name)
                    w.WriteAttributeString("type", g.Type.ToString().Substring(20))
                    For Each m As MapMarker In g
                        w.WriteStartElement("marker")
                        w.WriteAttributeString("label", m.Label)
                        If m.Icon.Type = MmIconType.mmIconTypeCustom Then w.WriteAttributeString("custom", m.Icon.CustomIconSignature)
                        If m.Icon.StockIcon <> 0 Then w.WriteAttributeString("icon", CInt(m.Icon.StockIcon).ToString(Inv))
                        w.WriteEndElement()
                    Next
                    w.WriteEndElement()
                Next
                WriteTopic(w, CentralTopic, "topic")
                For Each t As Topic In Floating
                    WriteTopic(w, t, "floating")
                Next
                w.WriteEndElement()
            End Using
        End Sub

        Private Shared Sub WriteAttributes(w As XmlWriter, o As AttributeOwner)
            For Each kv In o.AttributeSets
                If kv.Value.Values.Count = 0 Then Continue For
                w.WriteStartElement("attributes")
                w.WriteAttributeString("ns", kv.Key)
                For Each a In kv.Value.Values
                    w.WriteStartElement("attribute")
                    w.WriteAttributeString("name", a.Key)
                    w.WriteAttributeString("value", a.Value)
                    w.WriteEndElement()
                Next
                w.WriteEndElement()
            Next
        End Sub

        Private Shared Sub WriteTopic(w As XmlWriter, t As Topic, element As String)
            w.WriteStartElement(element)
            w.WriteAttributeString("guid", t.Guid)
            w.WriteAttributeString("text", t.Text)
            If Not t.Notes.IsEmpty Then w.WriteElementString("notes", t.Notes.Text)
            WriteAttributes(w, t)
            If t.DataContainer.DataContainerType = MmDataContainerType.mmDataContainerTypeCustomProperties Then
                For Each p As CustomProperty In t.DataContainer.CustomProperties.CustomPropertyCollection
                    w.WriteStartElement("property")
                    w.WriteAttributeString("uri", p.Uri)
                    w.WriteAttributeString("name", p.CustomPropertyName)
                    w.WriteAttributeString("format", p.CustomPropertyFormat.FormatType.ToString().Substring(26))
                    w.WriteAttributeString("value", If(TypeOf p.Value Is Date, CDate(p.Value).ToString(DateFormat, Inv), Convert.ToString(p.Value, Inv)))
                    w.WriteAttributeString("basic", p.Basic.ToString())
                    w.WriteAttributeString("readonly", p.ReadOnly.ToString())
                    w.WriteEndElement()
                Next
            End If
            For Each h As Hyperlink In t.Hyperlinks
                w.WriteStartElement("hyperlink")
                w.WriteAttributeString("address", h.Address)
                w.WriteAttributeString("title", h.Title)
                w.WriteEndElement()
            Next
            For Each a As Attachment In t.Attachments
                w.WriteStartElement("attachment")
                w.WriteAttributeString("name", a.FileName)
                w.WriteAttributeString("guid", a.Guid)
                w.WriteAttributeString("created", a.TimeCreated.ToString(DateFormat, Inv))
                w.WriteAttributeString("modified", a.TimeModified.ToString(DateFormat, Inv))
                w.WriteString(Convert.ToBase64String(a.Data))
                w.WriteEndElement()
            Next
            For Each i As MmStockIcon In t.Icons.Stock
                w.WriteStartElement("icon") : w.WriteAttributeString("stock", CInt(i).ToString(Inv)) : w.WriteEndElement()
            Next
            For Each s As String In t.Icons.Custom
                w.WriteStartElement("icon") : w.WriteAttributeString("custom", s) : w.WriteEndElement()
            Next
            For Each s As String In t.TextLabels.Labels
                w.WriteStartElement("label") : w.WriteAttributeString("text", s) : w.WriteEndElement()
            Next
            For Each c As Topic In t.Children
                WriteTopic(w, c, "topic")
            Next
            w.WriteEndElement()
        End Sub

        ''' <summary>Fills this (new) document from a map file; asTemplate gives every object a new guid.</summary>
        Friend Sub Load(file As String, pw As String, asTemplate As Boolean)
            Dim x As New XmlDocument
            x.Load(file)
            Dim root As XmlElement = x.DocumentElement
            Password = root.GetAttribute("password")
            If Password <> "" AndAlso Password <> If(pw, "") Then Throw New UnauthorizedAccessException("Wrong password for " & file)
            If asTemplate Then Password = ""
            If root.GetAttribute("guid") <> "" AndAlso Not asTemplate Then _Guid = root.GetAttribute("guid")
            Loading = True
            Try
                For Each e As XmlElement In root.ChildNodes.OfType(Of XmlElement)()
                    Select Case e.Name
                        Case "properties"
                            With Properties
                                .AuthorName = e.GetAttribute("author") : .EmailAddress = e.GetAttribute("email")
                                .CompanyName = e.GetAttribute("company") : .Comments = e.GetAttribute("comments")
                                .Subject = e.GetAttribute("subject") : .Category = e.GetAttribute("category")
                                .ManagerName = e.GetAttribute("manager")
                                Integer.TryParse(e.GetAttribute("version"), .Version)
                            End With
                        Case "attributes" : ReadAttributes(e, Me)
                        Case "markers"
                            Dim g As MapMarkerGroup = MapMarkerGroups.Add(e.GetAttribute("name"),
                                CType([Enum].Parse(GetType(MmMapMarkerGroupType), "mmMapMarkerGroupType" & e.GetAttribute("type"), True), MmMapMarkerGroupType))
                            For Each m As XmlElement In e.GetElementsByTagName("marker")
                                g.AddMarker(m.GetAttribute("label"), CInt(Val(m.GetAttribute("icon"))), m.GetAttribute("custom"))
                            Next
                        Case "topic" : ReadTopic(e, CentralTopic, asTemplate)
                        Case "floating"
                            Dim t As New Topic(Me, Nothing, "") With {.IsFloating = True}
                            Floating.Add(t)
                            ReadTopic(e, t, asTemplate)
                    End Select
                Next
            Finally
                Loading = False
            End Try
        End Sub

        Private Shared Sub ReadAttributes(e As XmlElement, o As AttributeOwner)
            Dim s As AttributeSet = o.GetAttributes(e.GetAttribute("ns"))
            For Each a As XmlElement In e.GetElementsByTagName("attribute")
                s.Values(a.GetAttribute("name")) = a.GetAttribute("value")
            Next
        End Sub

        Private Shared Function ReadDate(s As String) As Date
            Dim d As Date
            Return If(Date.TryParse(s, Inv, DateTimeStyles.None, d), d, Date.Now)
        End Function

        Private Sub ReadTopic(e As XmlElement, t As Topic, asTemplate As Boolean)
            t.Text = e.GetAttribute("text")
            If e.GetAttribute("guid") <> "" AndAlso Not asTemplate Then t.GuidValue = e.GetAttribute("guid")
            For Each c As XmlElement In e.ChildNodes.OfType(Of XmlElement)()
                Select Case c.Name
                    Case "notes" : t.Notes.Text = c.InnerText
                    Case "attributes" : ReadAttributes(c, t)
                    Case "property"
                        If t.DataContainer.DataContainerType = MmDataContainerType.mmDataContainerTypeNone Then t.DataContainer.InsertCustomProperties()
                        Dim f = CType([Enum].Parse(GetType(MmCustomPropertyFormatType), "mmCustomPropertyFormatType" & c.GetAttribute("format"), True), MmCustomPropertyFormatType)
                        Dim p As CustomProperty = t.DataContainer.CustomProperties.CustomPropertyCollection.AddCustomProperty(If(c.GetAttribute("uri") = "", c.GetAttribute("name"), c.GetAttribute("uri")), c.GetAttribute("name"), f)
                        Dim v As String = c.GetAttribute("value")
                        Select Case f
                            Case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText : p.Value = v
                            Case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean : p.Value = Boolean.Parse(v)
                            Case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeDateAndTime, MmCustomPropertyFormatType.mmCustomPropertyFormatTypeDate,
                                 MmCustomPropertyFormatType.mmCustomPropertyFormatTypeTime : p.Value = ReadDate(v)
                            Case Else : p.Value = Double.Parse(v, Inv)
                        End Select
                        p.Basic = c.GetAttribute("basic") <> "False"
                        p.ReadOnly = c.GetAttribute("readonly") = "True"
                    Case "hyperlink" : t.Hyperlinks.AddHyperlink(c.GetAttribute("address")).Title = c.GetAttribute("title")
                    Case "attachment"
                        Dim a As New Attachment(c.GetAttribute("name"), Convert.FromBase64String(c.InnerText.Trim()),
                                                ReadDate(c.GetAttribute("created")), ReadDate(c.GetAttribute("modified")))
                        If c.GetAttribute("guid") <> "" AndAlso Not asTemplate Then a.GuidValue = c.GetAttribute("guid")
                        t.Attachments.List.Add(a)
                    Case "icon"
                        If c.HasAttribute("stock") Then t.Icons.AddStockIcon(CType(CInt(c.GetAttribute("stock")), MmStockIcon), True)
                        If c.HasAttribute("custom") Then t.Icons.Custom.Add(c.GetAttribute("custom"))
                    Case "label" : t.TextLabels.AddTextLabel(c.GetAttribute("text"), True)
                    Case "topic" : ReadTopic(c, t.AddSubTopic(""), asTemplate)
                End Select
            Next
        End Sub
#End Region
    End Class

    Public Class Transaction
        Private ReadOnly Doc As Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property IsExecuting As Boolean
        Public Event Execute(pDocument As Document)
        Friend Sub New(doc As Document, name As String)
            Me.Doc = doc : Me.Name = name
        End Sub
        ''' <summary>Raises Execute at once (synchronously).</summary>
        Public Sub Start()
            _IsExecuting = True
            Try
                RaiseEvent Execute(Doc)
            Finally
                _IsExecuting = False
            End Try
        End Sub
    End Class

    Public Class DocumentProperties
        Public Property AuthorName As String = ""
        Public Property EmailAddress As String = ""
        Public Property CompanyName As String = ""
        Public Property Comments As String = ""
        Public Property Subject As String = ""
        Public Property Category As String = ""
        Public Property ManagerName As String = ""
        Public Property Version As Integer
    End Class

    Public Class Selection
        Inherits HostList(Of DocumentObject)
        Public ReadOnly Property PrimaryTopic As Topic
            Get
                Return List.OfType(Of Topic)().FirstOrDefault()
            End Get
        End Property
        Public ReadOnly Property PrimaryRelationship As Relationship
            Get
                Return Nothing
            End Get
        End Property
        ''' <summary>Host's part (and SelectOnly): replaces the selection.</summary>
        Public Sub SetTo(ParamArray objects As DocumentObject())
            List.Clear() : List.AddRange(objects)
        End Sub
    End Class

    Public Class Range
        Inherits HostList(Of Topic)
        Public Function FindByGuid(guid As String) As DocumentObject
            Return List.Find(Function(t) t.Guid = guid)
        End Function
    End Class

    Public Class MapMarkerGroups
        Inherits HostList(Of MapMarkerGroup)
        ''' <summary>Host's part: adds a marker group.</summary>
        Public Function Add(name As String, type As MmMapMarkerGroupType) As MapMarkerGroup
            Dim g As New MapMarkerGroup With {.Name = name, .Type = type}
            List.Add(g)
            Return g
        End Function
    End Class

    Public Class MapMarkerGroup
        Inherits HostList(Of MapMarker)
        Public Property Type As MmMapMarkerGroupType
        Public Property Name As String = ""
        ''' <summary>Host's part: a stock icon marker (icon 2..71), a custom icon marker (signature) or a text label marker.</summary>
        Public Function AddMarker(label As String, Optional stockIcon As Integer = 0, Optional customSignature As String = "") As MapMarker
            Dim m As New MapMarker With {.Label = label, .Icon = New MarkerIcon With {.StockIcon = CType(stockIcon, MmStockIcon),
                .CustomIconSignature = customSignature, .Type = If(customSignature <> "", MmIconType.mmIconTypeCustom, MmIconType.mmIconTypeStock)}}
            List.Add(m)
            Return m
        End Function
    End Class

    Public Class MapMarker
        Public Property Label As String = ""
        Public Property Icon As MarkerIcon
    End Class

    Public Class MarkerIcon
        Public Property Type As MmIconType
        Public Property StockIcon As MmStockIcon
        Public Property CustomIconSignature As String = ""
    End Class

End Namespace
