Imports Mindjet.MindManager.Interop

Friend Class App

    Inherits ElementBase
    Implements IDisposable


    Private s__FLA As String = String.Empty
    Private i__ReadSchema As Integer = 0
    Private i__WriteSchema As Integer = 0
    Protected s__Tip As String = String.Empty
    Private s__PubEmail As String = String.Empty
    Private e__PubLevel As Licence.enumFeatureLevel = Licence.enumFeatureLevel.flv_Unlicensed
    Private o__ParentApp As App = Nothing
    Private o__Apps As Apps = Nothing

    Private o__AppInfo As AppInfo = Nothing
    Private s__Folder As String = Utilities.FolderBaseApp(TriState.UseDefault)
    Private s__DeclaredHash As String = String.Empty
    Private i__ProductCode As Integer = 0

    '*** Developer set Version number
    Private s__VersionRaw As String = String.Empty
    '*** Developer set App build date
    Private d__BuildDate As Date
    Private s__Publisher As String = String.Empty
    Private s__MinMMVersion As String = String.Empty
    Private s__MaxMMVersion As String = String.Empty
    Private b__IsMMVersionCompliant As TriState = TriState.UseDefault


    '*** This is the config filename only with no path information
    Private s__Filename As String = String.Empty
    Private o__TextTokens As TextTokens = Nothing
    Private o__Localiser As Localiser = Nothing
    Private o__AppEvents As AppEvents = Nothing
    Private b__HasPeriodicEvents As TriState = TriState.UseDefault




    Friend Sub New(ByVal o_ParentApp As App,
                    ByVal s_Caption As String,
                   Optional ByVal i_Index As Integer = 1)

        MyBase.New()
        '*** Required to support nested Apps
        Me.ParentApp = o_ParentApp
        '*** Set the caption and index values
        Me.Caption = s_Caption
        Me.Index = i_Index
    End Sub


    '*** This must be "FLA" in order to be configurable in Admin mode
    Friend Overloads Property FLA(Optional ByVal b_UseDefault As Boolean = True) As String
        Get
            Dim sReturn As String = Me.s__FLA
            If b_UseDefault And (String.IsNullOrEmpty(Me.s__FLA) Or Me.s__FLA = Utilities.s__EmptyFLA) Then sReturn = "M126"
            Return sReturn
        End Get
        Set(value As String)
            '*** Standardises the FLA model string across all the app
            Me.s__FLA = Utilities.StringCleanFLA(value)
        End Set
    End Property


    ''' <summary>
    ''' FLA under which the levels of the app's default (upgrade) choices are checked.
    ''' </summary>
    Friend ReadOnly Property Upgrade As String
        Get
            Return Me.FLA(True)
        End Get
    End Property

    ''' <summary>
    ''' First character of the FLA of a second licence that dual-level elements also need; empty
    ''' when the app names none.
    ''' </summary>
    Friend ReadOnly Property DualLevelChar As String = String.Empty

    ''' <summary>
    ''' When menu-button commands are made: at export (deferred) or also on first demand.
    ''' </summary>
    Friend ReadOnly Property AddToMenu As Commons.EnumAddToMenuType = Commons.EnumAddToMenuType.atm_Deferred

    Friend Property ReadSchema(Optional ByVal b_Raw As Boolean = False) As Integer
        Get
            Dim i_Return As Integer = Me.i__ReadSchema
            If Not b_Raw AndAlso i_Return = 0 Then i_Return = 1
            Return i_Return
        End Get
        Set(value As Integer)
            If value > 0 Then Me.i__ReadSchema = value
        End Set
    End Property
    Friend Property WriteSchema(Optional ByVal b_Raw As Boolean = False) As Integer
        Get
            Dim i_Return As Integer = Me.i__WriteSchema
            If Not b_Raw AndAlso i_Return = 0 Then i_Return = 2
            Return i_Return
        End Get
        Set(value As Integer)
            If value > 0 And value <= 2 Then Me.i__WriteSchema = value
        End Set
    End Property

    Friend Property Tip As String
        Get
            Dim s_Return As String = Me.s__Tip
            If Me.HasTip Then
                '*** Note order of processing of virtual tokens and hard coded tokens
                '*** Virtual tokens ('LinkManager.Event', etc) can be implemented in Text/Tips as tokens
                Me.TextTokens.StringResolve(s_Return, True, False)
                Me.Localiser.ResolveValue(s_Return, TriState.UseDefault)
            End If
            Return s_Return
        End Get
        Set(value As String)
            Me.s__Tip = value
        End Set
    End Property
    Friend ReadOnly Property HasTip As Boolean
        Get
            Return Not String.IsNullOrEmpty(Me.s__Tip.Trim)
        End Get
    End Property

    Friend Property PubEmail As String
        Get
            Return Me.s__PubEmail
        End Get
        Set(value As String)
            Me.s__PubEmail = value
        End Set
    End Property

    Friend Property PubLevel As Licence.enumFeatureLevel
        Get
            Return Me.e__PubLevel
        End Get
        Set(value As Licence.enumFeatureLevel)
            Me.e__PubLevel = value
        End Set
    End Property


    Friend Property ParentApp As App
        Get
            Return Me.o__ParentApp
        End Get
        Set(value As App)
            Me.o__ParentApp = value
        End Set
    End Property
    Friend ReadOnly Property HasParentApp As Boolean
        Get
            Return Me.o__ParentApp IsNot Nothing
        End Get
    End Property
    Friend ReadOnly Property IsBaseApp As Boolean
        Get
            Return Not Me.HasParentApp
        End Get
    End Property

    Friend Sub DocumentOpenEvent(ByVal m_Document As Document)

        Dim b_EventActionTicked As Boolean = False
        If Not Utilities.DocumentIsSaved(m_Document) Then
            '*** This is a new document
            If Utilities.DocumentIsInstallerMap(m_Document) Then
                '*** Topic map file type
                If Utilities.DocumentIsVisible(m_Document) Then
                    If Not Commons.b__SuppressInstallerEvents AndAlso Utilities.SettingsAutoInstallApps Then
                        '*** Fire the InstallerMap Open event
                        Me.EventHandle(Commons.EnumEventType.evt_InstallerMapOpen, m_Document, m_Document.CentralTopic, True, Commons.enumEventHandling.evh_Enqueue, "")
                    End If
                End If
                b_EventActionTicked = True
            Else
                '*** New Document
                Me.EventHandle(Commons.EnumEventType.evt_DocumentNew, m_Document, m_Document.CentralTopic, True, Commons.enumEventHandling.evh_Enqueue, "")
                b_EventActionTicked = True
            End If
        Else
            '*** This is an opened existing document
            If Utilities.DocumentIsInstallerMap(m_Document) Then
                '*** Topic map file type
                If Utilities.SettingsAutoInstallApps AndAlso Utilities.DocumentIsVisible(m_Document) AndAlso Not Commons.b__SuppressInstallerEvents Then Me.EventHandle(Commons.EnumEventType.evt_InstallerMapOpen, m_Document, m_Document.CentralTopic, True, Commons.enumEventHandling.evh_Enqueue, "")
                b_EventActionTicked = True
            End If
            If Not b_EventActionTicked Then Me.EventHandle(Commons.EnumEventType.evt_DocumentOpen, m_Document, m_Document.CentralTopic, True, Commons.enumEventHandling.evh_Enqueue, "")
        End If
    End Sub

    Friend ReadOnly Property Apps As Apps
        Get
            If Me.o__Apps Is Nothing Then Me.o__Apps = New Apps(Me)
            Return Me.o__Apps
        End Get
    End Property
    Friend ReadOnly Property AppCount As Integer
        Get
            Dim i_Return As Integer = 0
            If Me.o__Apps IsNot Nothing Then i_Return = Me.o__Apps.ItemsCount
            Return i_Return
        End Get
    End Property
    '*** This is a reference set when processing Config file (as property can be set before Folder is set)
    Friend Property AppInfo As AppInfo
        Get
            If Me.o__AppInfo Is Nothing Then Me.o__AppInfo = Commons.o__CommonAppInfos.ItemByCaption(Me.Caption)
            Return Me.o__AppInfo
        End Get
        Set(value As AppInfo)
            Me.o__AppInfo = value
        End Set
    End Property

    Friend Property Folder As String
        Get
            Return Me.s__Folder
        End Get
        Set(value As String)
            Me.s__Folder = value
        End Set
    End Property
    Public Function EventHandle(ByVal e_EventType As Commons.EnumEventType, ByVal m_Document As Document, ByVal m_Object As DocumentObject, ByVal b_ChildApps As Boolean, ByVal e_Schedule As Commons.enumEventHandling, Optional ByVal s_Supplementary As String = "") As Boolean

        Dim b_Return As Boolean = False
        s_Supplementary = s_Supplementary.Trim
        '*** Immediate handling...
        Select Case e_EventType
            Case Commons.EnumEventType.evt_AppInstalled,
                    Commons.EnumEventType.evt_NoAppsInstalled,
                    Commons.EnumEventType.evt_AppDisable,
                    Commons.EnumEventType.evt_AppEnable,
                    Commons.EnumEventType.evt_AppUnload,
                    Commons.EnumEventType.evt_AppLoad,
                    Commons.EnumEventType.evt_Manual
                e_Schedule = Commons.enumEventHandling.evh_Now

            Case Commons.EnumEventType.evt_BeforeHyperlink,
                    Commons.EnumEventType.evt_BeforeAttachment,
                    Commons.EnumEventType.evt_BeforeURL
                If s_Supplementary.Length = 0 Then
                    e_Schedule = Commons.enumEventHandling.evh_Ignore
                Else
                    e_Schedule = Commons.enumEventHandling.evh_Now
                End If

        End Select
        If e_Schedule = Commons.enumEventHandling.evh_Now Then

            '*** Notify 'LinkManager.Event' token if available
            '*** Only Base app can access virtual tokens
            Select Case e_EventType
                Case Commons.EnumEventType.evt_BeforeHyperlink,
                        Commons.EnumEventType.evt_BeforeAttachment,
                        Commons.EnumEventType.evt_BeforeURL
                    If Me.IsBaseApp Then
                        '*** Set virtual Text Token
                        Me.TextTokens.SetToken("linkmanager.event", s_Supplementary)
                    End If
            End Select
            If Me.HasAppEvents Then
                If Me.AppEvents.Execute(e_EventType, m_Document, m_Object) Then b_Return = True
            End If
            If b_ChildApps AndAlso Me.Apps.HasItems Then
                For Each o_App As App In Me.Apps.Items
                    If o_App.EventHandle(e_EventType, m_Document, m_Object, b_ChildApps, e_Schedule, s_Supplementary) Then
                        b_Return = True
                    End If
                Next
            End If

            '*** Unsieze 'LinkManager.Event' token if applicable
            '*** Must be inside so nested Apps don't clear info on parent App
            '*** Only Base app can access virtual tokens
            Select Case e_EventType
                Case Commons.EnumEventType.evt_BeforeHyperlink,
                                                Commons.EnumEventType.evt_BeforeAttachment,
                                                Commons.EnumEventType.evt_BeforeURL
                    If Me.IsBaseApp Then
                        '*** Clear Virtual Text Token
                        b_Return = (s_Supplementary.Length > 0) And Me.TextTokens.StringResolveThis(Utilities.StringWrapToken("linkmanager.event", False), True, False).Length = 0
                        Me.TextTokens.SetToken("linkmanager.event", String.Empty)
                    End If
            End Select

        ElseIf e_Schedule = Commons.enumEventHandling.evh_Enqueue Then

            '*** Add event request to the Admin Queue
            b_Return = True
            Dim as_Parameters(-1) As String
            Commons.o__AdminActionQueue.Enqueue(m_Document, m_Object, e_EventType, Commons.o__BaseApp, Commons.EnumActionTypes.act_None, "", as_Parameters)

        End If

        Return b_Return
    End Function

    Friend Sub GetMacros(ByRef s_Macros As List(Of String))

        For Each o_AppEvent As AppEvent In Me.AppEvents.AppEvents
            o_AppEvent.GetMacros(s_Macros)
        Next
        For Each o_Tab As RibbonTab In Me.RibbonTabs
            o_Tab.GetMacros(s_Macros)
        Next
        For Each o_MenuButton As MenuButton In Me.MenuButtons
            o_MenuButton.GetMacros(s_Macros)
        Next
    End Sub

    Friend Sub GetEvents(ByRef s_Events As List(Of String))

        For Each o_AppEvent As AppEvent In Me.AppEvents.AppEvents
            s_Events.Add(String.Format("{0} ({1})", o_AppEvent.EventType.ToString, Utilities.ArgsSerialise(Me.ReadSchema(False), o_AppEvent.ActionArgsResolved)))
        Next
    End Sub

    Friend Overridable ReadOnly Property Hash As String

        Get
            Dim s_Return As String
            Dim i_Hash As Integer

            i_Hash = Me.ProductCode
            s_Return = i_Hash.ToString("00")
            s_Return &= Me.FLA
            s_Return &= Me.PubEmail
            s_Return &= CInt(Me.PubLevel).ToString

            s_Return &= Me.RibbonTabs.Count.ToString("00")
            For Each o_RibbonTAb As RibbonTab In Me.RibbonTabs
                If Not o_RibbonTAb.ExcludeFromHash Then
                    '*** Only adds entry if tab and buttons are added
                    s_Return &= CInt(o_RibbonTAb.DisplayLevel).ToString
                    s_Return &= o_RibbonTAb.RibbonGroups.Count.ToString("00")
                End If
                For Each o_RibbonGroup As RibbonGroup In o_RibbonTAb.RibbonGroups
                    If Not o_RibbonGroup.ExcludeFromHash Then
                        '*** Only adds entry if Groups have buttons
                        s_Return &= CInt(o_RibbonGroup.DisplayLevel).ToString
                        s_Return &= o_RibbonGroup.RibbonButtons.Count.ToString("00")
                    End If
                    For Each o_RibbonButton As RibbonButton In o_RibbonGroup.RibbonButtons
                        If Not o_RibbonButton.ExcludeFromHash Then
                            s_Return &= o_RibbonButton.Hash
                        End If
                    Next
                Next
            Next

            s_Return &= Me.MenuButtons.Count.ToString("00")
            For Each o_MenuButton As MenuButton In Me.MenuButtons
                If Not o_MenuButton.ExcludeFromHash Then
                    s_Return &= o_MenuButton.Hash
                End If
            Next
            If Me.HasAppEvents Then
                s_Return &= Me.AppEventCount.ToString
                For Each o_AppEvent As AppEvent In Me.AppEvents.AppEvents
                    If Not o_AppEvent.ExcludeFromHash Then
                        s_Return &= o_AppEvent.Hash
                    End If
                Next
            End If


            s_Return = Hex(Utilities.StringGetHash(s_Return) + 3861).ToLower
            s_Return = Hex(Utilities.StringGetHash(s_Return) + 90335).ToLower.PadRight(8, "d"c).Substring(0, 8)

            Return s_Return

        End Get
    End Property

    '*** As there is no direct mapping to a Mindjet object/element, a custom ID generation mechanism needs to be implemented
    Friend Overrides Property ID As Long

        Get
            If Me.i__ID = 0 Then
                '*** This USED to be based on guid but changed to being based on folder/filename
                Me.i__ID += Utilities.StringGetHash(Me.CaptionResolved)
                '*** Guid can change so do not add to ID hash
                Dim s_FLA As String = Me.FLA(False)
                Me.i__ID += Utilities.StringGetHash(s_FLA)
            End If
            Return Me.i__ID
        End Get
        Set(value As Long)
            Me.i__ID = 0
        End Set
    End Property
    Private Function PubLevelNormalise(ByVal e_PubLevel As Licence.enumFeatureLevel) As Licence.enumFeatureLevel
        If e_PubLevel >= 11 Then
            e_PubLevel = Licence.enumFeatureLevel.flv_CommercialDeveloper
        ElseIf e_PubLevel >= 9 Then
            e_PubLevel = Licence.enumFeatureLevel.flv_ConsultantDeveloper
        ElseIf e_PubLevel >= 7 Then
            e_PubLevel = Licence.enumFeatureLevel.flv_CorporateDeveloper
        ElseIf e_PubLevel >= 5 Then
            e_PubLevel = Licence.enumFeatureLevel.flv_PersonalDeveloper
        End If
        Return e_PubLevel
    End Function

    Friend Overrides Function Validate(ByRef s_Errors As String, ByRef s_Warnings As String) As Boolean

        '*** Admin mode conditions taken into consideration
        '*** These are false if the conditions are met
        Dim b_Result As Boolean = False

        '*** Parent Validate on Element
        MyBase.Validate(s_Errors, s_Warnings)

        '*** Check licence first (for a superuser)
        If Not b_Result Then b_Result = Commons.o__Licences.FeatureLevelCheck("M126", Licence.enumFeatureLevel.flv_Superuser)
        If Not b_Result Then
            '*** Is hash valid?
            If Hash <> s__DeclaredHash Then
                '*** Not a valid configuration
                Utilities.StringAppendLine(s_Warnings, String.Format(My.Resources.AppStudio.T_Loader_InvalidConfig, vbCrLf, Utilities.StringQuote(Me.Caption)))
                Me.IsValid = False
            End If
            Dim e_PubLevel As Licence.enumFeatureLevel
            e_PubLevel = PubLevelNormalise(Me.PubLevel)
            Select Case e_PubLevel
                Case Licence.enumFeatureLevel.flv_CommercialDeveloper
                    If Commons.o__Licences.HasLicence(Me.FLA, False) AndAlso Commons.o__Licences.LicenceItems(Me.FLA).LProductCode <> 0 AndAlso
                            Me.ProductCode > Commons.o__Licences.LicenceItems(Me.FLA).LProductCode Then
                        Utilities.StringAppendLine(s_Warnings, String.Format(My.Resources.AppStudio.T_Loader_InvalidProduct, vbCrLf, Utilities.StringQuote(Me.Caption), Commons.o__Licences.LicenceItems(Me.FLA).LProductCode.ToString, Me.ProductCode.ToString))
                        Me.IsValid = False
                    End If
                Case Licence.enumFeatureLevel.flv_CorporateDeveloper
                    Dim s_Domain = Utilities.StringGetDomain(Me.PubEmail)
                    If Not (Commons.o__Licences.FeatureLevelCheck("M126", Licence.enumFeatureLevel.flv_CorporateDeveloper) Or Utilities.StringGetDomain(Utilities.MindManagerUserEmail(True)).ToLower = s_Domain.ToLower) Then
                        Utilities.StringAppendLine(s_Warnings, String.Format(My.Resources.AppStudio.T_Loader_InvalidEmail, vbCrLf, Utilities.StringQuote(Me.Caption), Commons.o__Licences.LicenceItems("M126")(False, Licence.enumFeatureLevel.flv_CorporateDeveloper), Utilities.StringQuote(s_Domain)))
                        Me.IsValid = False
                    End If
                Case Licence.enumFeatureLevel.flv_PersonalDeveloper
                    If Not Commons.o__Licences.FeatureLevelCheck("M126", Licence.enumFeatureLevel.flv_PersonalDeveloper) Then
                        Utilities.StringAppendLine(s_Warnings, String.Format(My.Resources.AppStudio.T_Loader_InvalidLevel, vbCrLf, Utilities.StringQuote(Me.Caption), Commons.o__Licences.LicenceItems("M126")(False, Licence.enumFeatureLevel.flv_PersonalDeveloper)))
                        Me.IsValid = False
                    ElseIf Me.PubLevel = Licence.enumFeatureLevel.flv_PersonalDeveloper AndAlso
                                String.Compare(Me.PubEmail, Commons.o__Licences.LicenceItems("M126").LMail, True) <> 0 Then
                        Utilities.StringAppendLine(s_Warnings, String.Format(My.Resources.AppStudio.T_Loader_WrongLicence, vbCrLf, Utilities.StringQuote(Me.Caption)))
                        Me.IsValid = False
                    End If
                Case Licence.enumFeatureLevel.flv_ConsultantDeveloper
                    '*** Currently not being used but implemented
                Case Else
                    Utilities.StringAppendLine(s_Warnings, String.Format(My.Resources.AppStudio.T_Loader_InvalidPubLevel, vbCrLf, Utilities.StringQuote(Me.Caption), CInt(Me.PubLevel).ToString))
                    Me.IsValid = False
            End Select
            Me.IsMMVersionCompliant = False
            If Not Me.IsMMVersionCompliant Then
                Utilities.StringAppendLine(s_Warnings, String.Format(My.Resources.AppStudio.T_Loader_InvalidMMVersion, vbCrLf, Utilities.StringQuote(Me.Caption), Utilities.MindManagerVersion(), Me.MinMMVersion, Me.MaxMMVersion))
                Me.IsValid = False
            End If
        End If

        '*** RibbonTabs
        For Each o_RibbonTab As RibbonTab In Me.RibbonTabs
            o_RibbonTab.Validate(s_Errors, s_Warnings)
        Next

        '*** MenuButtons
        For Each o_MenuButton As MenuButton In Me.MenuButtons
            o_MenuButton.Validate(s_Errors, s_Warnings)
        Next

        For Each o_AppEvent As AppEvent In Me.AppEvents.AppEvents
            o_AppEvent.Validate(s_Errors, s_Warnings)
        Next

        Return Me.IsValid
    End Function

    Friend Property ProductCode As Integer
        Get
            Return Me.i__ProductCode
        End Get
        Set(value As Integer)
            Me.i__ProductCode = Utilities.IntegerClamp(value, 0, 99)
        End Set
    End Property
    '*** VersionNumber as displayed in this instance of the App specifically
    Friend Property VersionRaw As String
        Get
            Return Me.s__VersionRaw
        End Get
        Set(value As String)
            Me.s__VersionRaw = value
        End Set
    End Property
    Friend Property BuildDate As Date
        Get
            Return Me.d__BuildDate
        End Get
        Set(value As Date)
            Me.d__BuildDate = value
        End Set
    End Property
    Friend Property Publisher As String
        Get
            Return Me.s__Publisher
        End Get
        Set(value As String)
            Me.s__Publisher = value
        End Set
    End Property
    Friend Property MinMMVersion As String
        Get
            Return Me.s__MinMMVersion
        End Get
        Set(value As String)
            Me.s__MinMMVersion = value
        End Set
    End Property
    Friend Property MaxMMVersion As String
        Get
            Return Me.s__MaxMMVersion
        End Get
        Set(value As String)
            Me.s__MaxMMVersion = value
        End Set
    End Property
    Friend Property IsMMVersionCompliant As Boolean
        Get
            Dim l_MMVersion As Long = 0
            Dim l_MMVersionMin As Long = 0
            Dim l_MMVersionMax As Long = 0

            '*** Do not recalculate if already done
            If Me.b__IsMMVersionCompliant = TriState.UseDefault Then

                '*** Init
                b__IsMMVersionCompliant = TriState.False

                '*** Cache MindManager version
                If Utilities.MMVersionAsLong(ConnectFunctions.m__MindManager.Version, l_MMVersion) Then
                    Me.b__IsMMVersionCompliant = TriState.True
                    If Utilities.MMVersionAsLong(Me.MinMMVersion, l_MMVersionMin) AndAlso l_MMVersion < l_MMVersionMin Then Me.b__IsMMVersionCompliant = TriState.False
                    If Utilities.MMVersionAsLong(Me.MaxMMVersion, l_MMVersionMax) AndAlso l_MMVersion > l_MMVersionMax Then Me.b__IsMMVersionCompliant = TriState.False
                End If

            End If

            Return Utilities.TriStateToBoolean(Me.b__IsMMVersionCompliant)
        End Get
        Set(value As Boolean)
            Me.b__IsMMVersionCompliant = TriState.UseDefault
        End Set
    End Property

    Friend Function ImportXMLFile(ByVal o_AppInfo As AppInfo, ByRef s_Errors As String, ByRef s_Warnings As String) As Boolean
        Dim s_XML As String
        Dim s_Message As String
        Dim o_ChildAppInfos As List(Of AppInfo) = Nothing

        '*** Init
        Dim b_Result As Boolean = True
        Try
            '*** Init
            If Not o_AppInfo.IsDisabled(False) Then

                '*** This function is only called if the AppInfo config file exists but check and report failure only as Deferred
                If Not o_AppInfo.HasConfigFile Then

                    s_Message = String.Format("Configuration file {0} not found", o_AppInfo.ConfigFile)
                    If o_AppInfo.IsBaseApp Then
                        '*** Critical error
                        Utilities.StringAppendLine(s_Errors, s_Message)
                        b_Result = False
                    Else
                        '*** Error but proceed
                        Utilities.StringAppendLine(s_Warnings, s_Message)
                        If My.Settings.DisableUnloadableApps Then
                            Utilities.StringAppendLine(s_Warnings, String.Format("{0}Disabling App ""{1}""", vbCrLf, o_AppInfo.Caption))
                            o_AppInfo.IsDisabled(False) = True
                        End If
                    End If

                Else
                    '*** Try to import XML
                    Me.Filename(False) = IO.Path.GetFileName(o_AppInfo.ConfigFile)
                    Me.Folder = o_AppInfo.Folder
                    Commons.o__SessionLog.Write(1, String.Format("ImportXMLFile({0})", o_AppInfo.ConfigFile))
                    s_XML = System.IO.File.ReadAllText(o_AppInfo.ConfigFile)

                    '*** Parse the configuration file and extract the information
                    If String.IsNullOrEmpty(s_XML) Then
                        s_Message = String.Format("Configuration file {0} is empty", o_AppInfo.ConfigFile)
                        If o_AppInfo.IsBaseApp Then
                            '*** Critical error
                            Utilities.StringAppendLine(s_Errors, s_Message)
                            b_Result = False
                        Else
                            '*** Error but proceed
                            Utilities.StringAppendLine(s_Warnings, s_Message)
                            If My.Settings.DisableUnloadableApps Then
                                Utilities.StringAppendLine(s_Warnings, String.Format("{0}Disabling App ""{1}""", vbCrLf, o_AppInfo.Caption))
                                o_AppInfo.IsDisabled(False) = True
                            End If
                        End If
                    Else

                        Using o_StringReader As System.IO.StringReader = New System.IO.StringReader(s_XML)
                            Using o_ConfigXMLReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(o_StringReader)
                                b_Result = Me.Import(o_ConfigXMLReader, o_AppInfo, s_Errors, s_Warnings)
                                o_ConfigXMLReader.Close()
                            End Using
                        End Using
                    End If

                    If Not b_Result Then

                        If o_AppInfo.IsBaseApp Then
                            '*** Return no XML config file
                            b_Result = False

                        ElseIf My.Settings.DisableUnloadableApps Then
                            '*** Disable any erroneous non-base Apps as appropriate
                            Utilities.StringAppendLine(s_Warnings, String.Format("{0}Disabling App ""{1}""", vbCrLf, o_AppInfo.Caption))
                            o_AppInfo.IsDisabled(False) = True

                        End If

                    Else
                        '*** Import child Apps
                        o_ChildAppInfos = Commons.o__CommonAppInfos.GetChildApps(o_AppInfo.Caption, True)

                        For Each o_AppInfoChild As AppInfo In o_ChildAppInfos
                            If Not o_AppInfoChild.IsDisabled(False) Then
                                Me.Apps.Add(o_AppInfoChild.Caption).ImportXMLFile(o_AppInfoChild, s_Errors, s_Warnings)
                            End If
                        Next
                        If o_AppInfo.IsBaseApp AndAlso o_AppInfo.App IsNot Nothing Then
                            '*** Validate URIs (inc Translation tables) if this is the Base App whose app instance is defined in the Loaded Base App
                            o_AppInfo.App.Apps.ValidateURIs(s_Errors, s_Warnings)
                        End If

                    End If

                End If
            End If
            Return b_Result

        Catch ex As System.Exception
            '*** Can only handle "Application-Defined or Object-Defined Errors" here
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            Return False
        Finally
            If o_ChildAppInfos IsNot Nothing Then o_ChildAppInfos.Clear() : o_ChildAppInfos = Nothing
        End Try
    End Function

    Friend Function Import(ByRef o_XMLReader As Xml.XmlReader, ByVal o_AppInfo As AppInfo, ByRef s_Errors As String, ByRef s_Warnings As String) As Boolean
        Dim b_Return As Boolean = False

        '*** Load custom info about the given App
        Me.AppInfo = o_AppInfo

        Try
            '*** Read the XML file
            Do While o_XMLReader.Read()

                '*** Start processing if element found
                Select Case o_XMLReader.NodeType

                    Case System.Xml.XmlNodeType.Element
                        '*** Handle XML content elements

                        Select Case o_XMLReader.Name

                            '******************************************************************
                            '*** EXTENDEDUI
                            '******************************************************************
                            Case "extendedUI"
                                '*** Set up base App values
                                '*** Relevant Attributes:
                                '***  guid
                                '***  name
                                '***  readSchema
                                '***  writeSchema
                                '***  FLA
                                '***  productCode
                                '***  version
                                '***  tip
                                '*** OPTIONAL RUNTIME ATTRIBUTES:
                                '***  pubEmail
                                '***  pubLevel
                                '***  date
                                '***  minMMVersion
                                '***  maxMMVersion
                                '***  publisher
                                '***  hash

                                If o_XMLReader.MoveToAttribute("guid") Then Me.Guid = o_XMLReader.ReadContentAsString()
                                If o_XMLReader.MoveToAttribute("name") Then Me.Caption = o_XMLReader.ReadContentAsString()
                                If o_XMLReader.MoveToAttribute("tip") Then Me.Tip = o_XMLReader.ReadContentAsString.Trim
                                If o_XMLReader.MoveToAttribute("FLA") Then Me.FLA() = o_XMLReader.ReadContentAsString()

                                If o_XMLReader.MoveToAttribute("productCode") Then Me.ProductCode = o_XMLReader.ReadContentAsInt()

                                If o_XMLReader.MoveToAttribute("pubEmail") Then Me.PubEmail = o_XMLReader.ReadContentAsString()
                                If o_XMLReader.MoveToAttribute("pubLevel") Then Me.PubLevel = Utilities.IntegerToFeatureLevel(o_XMLReader.ReadContentAsInt())

                                '*** Found no way to easily extract the version info from within the App to read out the version number from the App itself
                                If o_XMLReader.MoveToAttribute("version") Then Me.VersionRaw = o_XMLReader.ReadContentAsString()
                                If o_XMLReader.MoveToAttribute("date") Then Me.BuildDate = Date.ParseExact(o_XMLReader.ReadContentAsString, "s", System.Globalization.CultureInfo.InvariantCulture)
                                If o_XMLReader.MoveToAttribute("minMMVersion") Then Me.MinMMVersion = o_XMLReader.ReadContentAsString()
                                If o_XMLReader.MoveToAttribute("maxMMVersion") Then Me.MaxMMVersion = o_XMLReader.ReadContentAsString()
                                If o_XMLReader.MoveToAttribute("publisher") Then Me.Publisher = o_XMLReader.ReadContentAsString.Trim

                                If o_XMLReader.MoveToAttribute("readSchema") Then Me.ReadSchema(True) = o_XMLReader.ReadContentAsInt()
                                If o_XMLReader.MoveToAttribute("writeSchema") Then Me.WriteSchema(True) = o_XMLReader.ReadContentAsInt()

                                '*** Declared hash of the configuration
                                If o_XMLReader.MoveToAttribute("hash") Then s__DeclaredHash = o_XMLReader.ReadContentAsString()

                                '*** Import TextTokens, ribbon tabs, menu buttons and AppEvents
                                o_XMLReader.MoveToContent()
                                Using o_Subreader As System.Xml.XmlReader = o_XMLReader.ReadSubtree
                                    o_Subreader.MoveToContent()
                                    '*** Read the XML file
                                    Do While o_Subreader.Read()

                                        '*** Start processing if element found
                                        Select Case o_Subreader.NodeType

                                            Case System.Xml.XmlNodeType.Element
                                                '*** Handle XML content elements
                                                Select Case o_Subreader.Name
                                                    Case "textToken"
                                                        '*** Import TokenTable
                                                        Me.TextTokens.TokenAddFromXML(o_XMLReader)

                                                    Case "ribbonTab"
                                                        '*** Import ribbonTab 
                                                        Me.RibbonTabs.Add(New RibbonTab(Me, Me.RibbonTabCount + 1))
                                                        Me.RibbonTabs(Me.RibbonTabs.Count - 1).Import(o_Subreader)

                                                    Case "menuButton"
                                                        '*** Import menuButton
                                                        Me.MenuButtons.Add(New MenuButton(Me, Nothing, Me.MenuButtonCount + 1))
                                                        Me.MenuButtons(Me.MenuButtons.Count - 1).Import(o_Subreader)

                                                    Case "appEvent"
                                                        With Me.AppEvents.Add(New AppEvent(Me))
                                                            .Import(o_Subreader)
                                                        End With
                                                End Select
                                        End Select
                                    Loop
                                    o_Subreader.Close()
                                End Using

                                Me.Validate(s_Errors, s_Warnings)
                                If Me.IsValid Then
                                    For Each o_RibbonTab As RibbonTab In Me.RibbonTabs
                                        For Each o_RibbonGroup As RibbonGroup In o_RibbonTab.RibbonGroups
                                            For Each o_RibbonButton As RibbonButton In o_RibbonGroup.RibbonButtons
                                                o_RibbonButton.UpdateUnlicensed()
                                            Next
                                        Next
                                    Next
                                    For Each o_MenuButton As MenuButton In Me.MenuButtons
                                        o_MenuButton.UpdateUnlicensed()
                                    Next
                                End If
                                '*** Signal successful reading of XML config file by returning True to Import() function
                                b_Return = True
                        End Select
                End Select
            Loop

        Catch ex As System.Exception
            '*** Can only handle "Application-Defined or Object-Defined Errors" here
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        End Try
        Return b_Return

    End Function
    Friend Function HasOptionsButton() As Boolean
        Dim b_Return As Boolean = False
        For Each o_RibbonTab As RibbonTab In Me.RibbonTabs
            For Each o_RibbonGroup As RibbonGroup In o_RibbonTab.RibbonGroups
                For Each o_RibbonButton As RibbonButton In o_RibbonGroup.RibbonButtons

                    If o_RibbonButton.ActionType = Commons.EnumActionTypes.act_AdminEditOptions Then
                        b_Return = True
                        Exit For
                    End If
                Next
            Next
        Next
        Return b_Return
    End Function

    Friend Function Import(ByVal m_StartTopic As Topic) As Boolean
        Dim b_Return As Boolean
        Dim o_Topics As New List(Of Topic)
        b_Return = False
        '*** Load custom info about the given App
        Me.AppInfo = Nothing
        If Utilities.TopicGetConfigElementType(m_StartTopic) = Commons.EnumConfigElementType.cet_Application Then
            Dim s_FLA As String

            '*** Mark return value to admin mode that things are moving...
            b_Return = True
            Me.Caption = Utilities.TopicGetConfigPropertyAsString(m_StartTopic, "name").Trim
            Me.VersionRaw = Utilities.TopicGetConfigPropertyAsString(m_StartTopic, "version").Trim
            Me.Publisher = Utilities.TopicGetConfigPropertyAsString(m_StartTopic, "publisher").Trim
            Me.MinMMVersion = Utilities.TopicGetConfigPropertyAsString(m_StartTopic, "minMMVersion").Trim
            Me.MaxMMVersion = Utilities.TopicGetConfigPropertyAsString(m_StartTopic, "maxMMVersion").Trim
            Me.Guid = m_StartTopic.Guid

            '*** Attempt to extract a FLA from the App topic custom properties
            If Utilities.TopicHasCustomProperty(m_StartTopic, "FLA") Then

                s_FLA = Utilities.StringCleanFLA(Utilities.TopicGetPropertyValueAsString(m_StartTopic, "FLA", "").Trim)

                If String.Compare(s_FLA, "M126", False) = 0 And Not Commons.o__Licences.FeatureLevelCheck("M126", Licence.enumFeatureLevel.flv_PlatformDeveloper) Then
                    s_FLA = Utilities.s__EmptyFLA
                End If
                Me.FLA() = s_FLA

            End If


            '*** Set tip if applicable
            If Utilities.TopicHasCustomProperty(m_StartTopic, "tip") Then Me.Tip = Utilities.TopicGetConfigPropertyAsString(m_StartTopic, "tip")

            '*** Attempt to extract a Product Code from the App topic custom properties
            If Utilities.TopicHasCustomProperty(m_StartTopic, "productCode") Then

                Me.ProductCode = Utilities.IntegerClamp(Utilities.TopicGetPropertyValueAsInteger(m_StartTopic, "productCode", 0), 0, 99)

            End If

            '*** Attempt to extract a Read schema level from the App topic custom properties
            If Utilities.TopicHasCustomProperty(m_StartTopic, "readSchema") Then
                Me.ReadSchema(True) = Utilities.IntegerClamp(Utilities.TopicGetPropertyValueAsInteger(m_StartTopic,
                                                               "readSchema", 0), 0, 9999)
            End If

            '*** Attempt to extract a Write schema level from the App topic custom properties
            If Utilities.TopicHasCustomProperty(m_StartTopic, "writeSchema") Then
                Me.WriteSchema(True) = Utilities.IntegerClamp(Utilities.TopicGetPropertyValueAsInteger(m_StartTopic,
                                                               "writeSchema", 0), 0, 9999)
            End If

            Me.PubLevel = Me.PubLevelNormalise(Commons.o__Licences.LicenceItems("M126").LFeatureLevel)
            Me.PubEmail = Commons.o__Licences.LicenceItems("M126").LMail

            '*** Import TextTokens
            If Not Me.TextTokens.Import(m_StartTopic) Then b_Return = False


            '*** Retrieve the AppEvent info
            If Utilities.TopicFindConfigElements(o_Topics, m_StartTopic, Commons.EnumConfigElementType.cet_AppEvent, "", True, False) Then
                For Each m_AppEventSubtopic As Topic In o_Topics
                    With Me.AppEvents.Add(New AppEvent(Me))
                        .Import(m_AppEventSubtopic)
                    End With
                Next
            End If

            '*** Retrieve the Ribbon Tab info (if any)
            If Utilities.TopicFindConfigElements(o_Topics, m_StartTopic, Commons.EnumConfigElementType.cet_RibbonTab, "", True, False) Then
                For Each m_RibbonTabSubtopic As Topic In o_Topics
                    Me.RibbonTabs.Add(New RibbonTab(Me, Me.RibbonTabCount + 1))
                    Me.RibbonTabs(Me.RibbonTabs.Count - 1).Import(m_RibbonTabSubtopic)
                Next
            End If

            '*** Retrieve the Menu Button info (if any)
            If Utilities.TopicFindConfigElements(o_Topics, m_StartTopic, Commons.EnumConfigElementType.cet_MenuButton, "", True, False) Then
                For Each m_MenuButtonSubtopic As Topic In o_Topics
                    Me.MenuButtons.Add(New MenuButton(Me, Nothing, Me.MenuButtonCount + 1))
                    Me.MenuButtons(Me.MenuButtons.Count - 1).Import(m_MenuButtonSubtopic)
                Next
            End If

        End If

        If o_Topics IsNot Nothing Then o_Topics.Clear() : o_Topics = Nothing

        Return b_Return

    End Function

    Friend Property Filename(ByVal b_Resolved As Boolean) As String

        Get
            Dim s_Return As String
            s_Return = Me.s__Filename
            If s_Return.Length > 0 And b_Resolved Then Utilities.FileResolve(s_Return, Me)
            Return s_Return
        End Get
        Set(value As String)
            Me.s__Filename = value
        End Set
    End Property


#Region "Export App methods"

    Friend Function Export() As Boolean
        Dim b_Return As Boolean = True

        '*** Generate a new ID
        Me.ID = 0

        Commons.o__SessionLog.Push(2, String.Format("Load App ""{0}""", Me.CaptionResolved))

        '*** Export the AppEvents
        If Me.HasAppEvents Then
            '*** Set App to be default context until changed by the configuration being applied
            For Each o_AppEvent As AppEvent In Me.AppEvents.AppEvents
                If Not o_AppEvent.Export() Then b_Return = False
            Next
        End If

        '*** Export the Ribbon Tabs along with their child objects
        If Me.HasRibbonTabs Then
            '*** Set App to be default context until changed by the configuration being applied
            For Each o_Tab As RibbonTab In Me.RibbonTabs
                If Not o_Tab.Export() Then b_Return = False
            Next
        End If
        If Me.HasMenuButtons Then
            '*** Set App to be default context until changed by the configuration being applied
            For Each o_MenuButton As MenuButton In Me.MenuButtons
                If Not o_MenuButton.Export() Then b_Return = False
            Next
        End If

        '*** Then export all child App objects
        If Me.Apps.HasItems Then
            For Each o_App As App In Me.Apps.Items
                If Not o_App.Export() Then b_Return = False
            Next

        End If

        '*** Remove all orphaned tokens
        Me.TextTokens.RemoveNVOrphans()

        Commons.o__SessionLog.Pop("")

        Return b_Return
    End Function

    Friend Sub Unexport()

        Commons.o__SessionLog.Push(2, String.Format("Unload App ""{0}""", Me.CaptionResolved))

        '*** First unexport all child App objects
        If Me.Apps.HasItems Then
            For Each o_App As App In Me.Apps.Items
                o_App.Unexport()
            Next

        End If
        If Me.HasRibbonTabs Then
            For Each o_Tab As RibbonTab In Me.RibbonTabs
                o_Tab.Unexport()
            Next
        End If
        If Me.HasMenuButtons Then
            For Each o_MenuButton As MenuButton In Me.MenuButtons
                o_MenuButton.Unexport()
            Next
        End If

        If Me.HasAppEvents Then
            For Each o_AppEvent As AppEvent In Me.AppEvents.AppEvents
                o_AppEvent.Unexport()
            Next
        End If

        Commons.o__SessionLog.Pop("")

    End Sub

    ''' <summary>
    ''' Serialises the App properties and child objects to the passed mutable string
    ''' </summary>
    ''' <param name="s_StringBuilder">The (mutable) string to which the serialised output will be appended</param>
    ''' <returns>Boolean: success</returns>
    ''' <remarks></remarks>
    Friend Function Export(ByRef s_StringBuilder As System.Text.StringBuilder) As Boolean

        Dim s_Source As String = String.Empty
        Dim b_Return As Boolean = True

        If Me.Filename(False).Length > 0 Then s_Source = String.Format("  Source file: {1}{0}", vbCrLf, Me.Filename(True))
        s_Source &= String.Format("{1}{2} ""{3}""", vbCrLf, Me.Indent, Commons.ConfigElementTypeToString(Commons.EnumConfigElementType.cet_Application), Me.Caption)
        s_Source &= String.Format(" has {1} {2}(s)", vbCrLf, Me.RibbonTabCount.ToString, Commons.ConfigElementTypeToString(Commons.EnumConfigElementType.cet_RibbonTab))
        s_Source &= String.Format(", {1} {2}(s)", vbCrLf, Me.MenuButtonCount.ToString, Commons.ConfigElementTypeToString(Commons.EnumConfigElementType.cet_MenuButton))
        s_Source &= String.Format(", {1} {2}(s)", vbCrLf, Me.AppEventCount.ToString, Commons.ConfigElementTypeToString(Commons.EnumConfigElementType.cet_AppEvent))

        '*** App File
        s_StringBuilder.AppendLine(s_Source)

        '*** Export first any AppEvents in order of EventType and append output
        '*** Set App to be default context until changed by the configuration being applied
        If Me.HasAppEvents Then
            For Each o_AppEvent As AppEvent In Me.AppEvents.AppEvents
                If Not o_AppEvent.Export(s_StringBuilder) Then b_Return = False
            Next
        End If

        '*** Export then any ribbonTabs and their children in order of ribbonTab, ribbonGroup, ribbonButton and append output
        '*** Set App to be default context until changed by the configuration being applied
        If Me.HasRibbonTabs Then
            For Each o_Tab As RibbonTab In Me.RibbonTabs
                If Not o_Tab.Export(s_StringBuilder) Then b_Return = False
            Next
        End If

        '*** Export finally any macros Append output
        '*** Set App to be default context until changed by the configuration being applied
        If Me.HasMenuButtons Then
            For Each o_MenuButton As MenuButton In Me.MenuButtons
                If Not o_MenuButton.Export(s_StringBuilder) Then b_Return = False
            Next
        End If

        Return b_Return
    End Function

    Friend Function ListURIs(ByRef s_StringBuilder As System.Text.StringBuilder) As Boolean

        Dim b_Return As Boolean = True

        '*** List any ribbonTabs and their children in order of ribbonTab, ribbonGroup, ribbonButton and append output
        '*** Set App to be default context until changed by the configuration being applied
        If Me.HasRibbonTabs Then
            For Each o_Tab As RibbonTab In Me.RibbonTabs
                If Not o_Tab.ListURIs(s_StringBuilder) Then b_Return = False
            Next
        End If

        Return b_Return
    End Function

    Friend Function Indent() As String
        Return "  "
    End Function

    ''' <summary>
    ''' Add the config element to the Admin topic map 
    ''' </summary>
    ''' <param name="m_ParentTopic">The parent Topic object</param>
    ''' <param name="m_TargetTopic">The assigned target Topic object</param>
    ''' <param name="b_Select">Boolean: if True, the target element will be selected at the end of the export process</param>
    ''' <param name="b_Expand">Boolean: if True, the target element will be expanded at the end of the export process</param>
    ''' <param name="b_SelectNew">Boolean: if True, the target element will be focus-selected at the end of the export process</param>
    ''' <returns>Boolean: if True, the element has been successfully exported</returns>
    ''' <remarks></remarks>
    Friend Function Export(ByVal m_ParentTopic As Topic, ByRef m_TargetTopic As Topic, Optional ByVal b_Select As Boolean = False, Optional ByVal b_Expand As Boolean = False, Optional ByVal b_SelectNew As Boolean = False) As Boolean
        Dim b_Return As Boolean = True
        '*** Topic object for subtopics
        Dim m_SubTopic As Topic = Nothing

        '*** Assign a new ID
        Me.ID = 0


        Try
            '*** Retrieve the topic (new or existing)
            m_TargetTopic = Utilities.TopicGetConfigElementTopic(m_ParentTopic, Me.Guid, Me.Caption, Commons.EnumConfigElementType.cet_Application, b_SelectNew)
            '*** Set the caption
            Utilities.TopicSetConfigPropertyAsString(m_TargetTopic, "name", Me.Caption, False, False)
            '*** Set the default tip
            Utilities.TopicSetConfigPropertyAsString(m_TargetTopic, "tip", Me.Tip, False, False)

            '*** Admin mode configuration properties
            Utilities.TopicAssertCustomProperty(m_TargetTopic, "FLA", Me.FLA(False), False, False, True)
            Utilities.TopicAssertCustomProperty(m_TargetTopic, "productCode", Me.ProductCode, False, False, True)
            '*** Variable/Hard-coded App properties
            Utilities.TopicAssertCustomProperty(m_TargetTopic, "version", Me.VersionRaw, False, False, True)
            Utilities.TopicAssertCustomProperty(m_TargetTopic, "publisher", Me.Publisher, False, False, True)
            Utilities.TopicAssertCustomProperty(m_TargetTopic, "minMMVersion", Me.MinMMVersion, False, False, True)
            Utilities.TopicAssertCustomProperty(m_TargetTopic, "maxMMVersion", Me.MaxMMVersion, False, False, True)

            Utilities.TopicAssertCustomProperty(m_TargetTopic, "id", Me.ID.ToString, False, True, True)
            Utilities.TopicAssertCustomProperty(m_TargetTopic, "readSchema", Me.WriteSchema(False), False, True, True)
            Utilities.TopicAssertCustomProperty(m_TargetTopic, "writeSchema", Me.WriteSchema(True), False, True, True)

            Utilities.TopicUnblock(m_TargetTopic)

            '*** Set Link if known/available
            If Me.Filename(False).Length > 0 Then Utilities.TopicAssertLink(m_TargetTopic, Me.Filename(True))

            '*** Export any tokens
            If Me.TextTokens.HasTokens Then Me.TextTokens.Export(m_TargetTopic, m_SubTopic, False, False, False, False)

            If Me.HasAppEvents Then
                '*** Set App to be default context until changed by the configuration being applied
                For Each o_AppEvent As AppEvent In Me.AppEvents.AppEvents

                    If Not o_AppEvent.Export(m_TargetTopic, m_SubTopic, False, False, False) Then b_Return = False
                Next
            End If
            '*** Export all children ribbon tabs
            If Me.HasRibbonTabs Then
                '*** Set App to be default context until changed by the configuration being applied
                For Each o_Tab As RibbonTab In Me.RibbonTabs
                    If Not o_Tab.Export(m_TargetTopic, m_SubTopic, False, False, False) Then b_Return = False
                Next
            End If


            '*** Export all children macros
            If Me.HasMenuButtons Then
                '*** Set App to be default context until changed by the configuration being applied
                For Each o_MenuButton As MenuButton In Me.MenuButtons
                    If Not o_MenuButton.Export(m_TargetTopic, m_SubTopic, False, False, False) Then b_Return = False
                Next
            End If
            '*** Admin Post-processing
            If b_Select Then Commons.o__AdminActionQueue.Enqueue(Nothing, Nothing, Commons.EnumEventType.evt_None, Me, Commons.EnumActionTypes.act_AdminSelectTopic, "", New String() {"", m_TargetTopic.Guid})

        Catch ex As System.Exception
            '*** Can only handle "Application-Defined or Object-Defined Errors" here
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            b_Return = False
        Finally
            If m_SubTopic IsNot Nothing Then m_SubTopic = Nothing

        End Try

        Return b_Return
    End Function

    ''' <summary>
    ''' Writes the config element to an XML writer
    ''' </summary>
    ''' <param name="o_XMLTextWriter">The XML writer to write to; if Nothing, a new string writer is created</param>
    ''' <returns>The XML text if a new writer was created and the write succeeded, otherwise an empty string</returns>
    ''' <remarks></remarks>
    Friend Function Export(ByVal o_XMLTextWriter As System.Xml.XmlTextWriter) As String

        Dim o_StringWriter As System.IO.StringWriter = Nothing
        Dim b_WriterCreated As Boolean = False
        Dim s_Return As String = String.Empty

        Try
            If o_XMLTextWriter Is Nothing Then
                '***********************
                '*** Open XML for write (as the XmlTextWriter was not open/not appendable)
                o_StringWriter = New System.IO.StringWriter()
                o_XMLTextWriter = New System.Xml.XmlTextWriter(o_StringWriter)
                b_WriterCreated = True

            End If

            With o_XMLTextWriter
                '*** Add an information block of information which can be viewed by a generic XML viewer

                .Formatting = System.Xml.Formatting.Indented
                If b_WriterCreated Then .WriteStartDocument(True)
                .WriteStartElement("extendedUI")
                .WriteAttributeString("name", Me.Caption)
                .WriteAttributeString("FLA", Me.FLA(False))
                .WriteAttributeString("tip", Me.Tip)
                .WriteAttributeString("productCode", Me.ProductCode.ToString)
                .WriteAttributeString("version", Me.VersionRaw)
                .WriteAttributeString("date", Me.BuildDate.ToString("s"))
                .WriteAttributeString("publisher", Me.Publisher)
                .WriteAttributeString("minMMVersion", Me.MinMMVersion)
                .WriteAttributeString("maxMMVersion", Me.MaxMMVersion)
                .WriteAttributeString("readSchema", Me.WriteSchema(False).ToString)
                .WriteAttributeString("writeSchema", Me.WriteSchema(True).ToString)
                If Me.HasGuid Then .WriteAttributeString("guid", Me.Guid)

                If Commons.o__Licences.FeatureLevelCheck("M126", Licence.enumFeatureLevel.flv_PersonalDeveloper) Or False Then
                    .WriteAttributeString("hash", Me.Hash)
                    .WriteAttributeString("pubEmail", Me.PubEmail)
                    .WriteAttributeString("pubLevel", CInt(Me.PubLevel).ToString)
                    .WriteAttributeString("refHash", Utilities.ReferenceHash())
                End If

                '*** Export any tokens
                If Me.TextTokens.HasTokens Then Me.TextTokens.Export(o_XMLTextWriter, False)

                '*** Retrieve Appevents
                If Me.HasAppEvents Then
                    For Each o_AppEvent As AppEvent In Me.AppEvents.AppEvents
                        o_AppEvent.Export(o_XMLTextWriter)
                    Next
                End If


                '*** Export then any ribbonTabs and their children in order of ribbonTab, ribbonGroup, ribbonButton and append output
                '*** Set App to be default context until changed by the configuration being applied
                If Me.HasRibbonTabs Then
                    For Each o_Tab As RibbonTab In Me.RibbonTabs
                        o_Tab.Export(o_XMLTextWriter)
                    Next
                End If

                '*** Export finally any macros. Append output
                '*** Set App to be default context until changed by the configuration being applied
                If Me.HasMenuButtons Then
                    For Each o_MenuButton As MenuButton In Me.MenuButtons
                        o_MenuButton.Export(o_XMLTextWriter)
                    Next
                End If

                '*** Close this block off
                .WriteEndElement()


                If b_WriterCreated Then .WriteEndDocument()

            End With

            If o_StringWriter IsNot Nothing Then s_Return = o_StringWriter.ToString

        Catch ex As System.Exception
            '*** Can only handle "Application-Defined or Object-Defined Errors" here
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally
            If o_StringWriter IsNot Nothing Then o_StringWriter = Nothing
            '*** Close the Writer as appropriate
            If b_WriterCreated Then o_XMLTextWriter.Dispose() : o_XMLTextWriter = Nothing
        End Try

        Return s_Return
    End Function


#End Region
    Friend ReadOnly Property TextTokens As TextTokens
        Get
            Try

                If Me.o__TextTokens Is Nothing Then Me.o__TextTokens = New TextTokens(Me)
            Catch ex As System.Exception
                '*** Can only handle "Application-Defined or Object-Defined Errors" here
                Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            End Try
            Return Me.o__TextTokens
        End Get
    End Property

    Friend ReadOnly Property Localiser As Localiser
        Get
            Try

                If Me.o__Localiser Is Nothing Then Me.o__Localiser = New Localiser(Me)
            Catch ex As System.Exception
                '*** Can only handle "Application-Defined or Object-Defined Errors" here
                Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
            End Try
            Return Me.o__Localiser
        End Get
    End Property


    '*** List of AppEvents assigned to a Topic or untied to Mindjet object or "general-purpose" AppEvents
    Friend ReadOnly Property AppEvents As AppEvents
        Get
            If Me.o__AppEvents Is Nothing Then
                Me.o__AppEvents = New AppEvents(Me)
            End If
            Return Me.o__AppEvents
        End Get
    End Property
    Friend ReadOnly Property AppEventCount As Integer
        Get
            '*** Changed logic to prevent loop-back to the getter from the AppEvents getter invoked by testing AppEvents.Count
            Dim i_Return As Integer = 0
            If Me.o__AppEvents IsNot Nothing Then i_Return = Me.o__AppEvents.AppEvents.Count
            Return i_Return
        End Get
    End Property
    Friend ReadOnly Property HasAppEvents As Boolean
        Get
            '*** Changed logic to prevent loop-back to the getter from the AppEvents getter invoked by testing AppEvents.HasItems
            Dim b_Return As Boolean = False
            If Me.AppEventCount > 0 Then b_Return = True
            Return b_Return
        End Get
    End Property
    Friend ReadOnly Property HasAppEvent(ByVal e_EventType As Commons.EnumEventType) As Boolean

        Get
            Dim b_Return As Boolean = False
            If Me.HasAppEvents Then b_Return = Me.AppEvents.HasEvent(e_EventType)
            Return b_Return
        End Get
    End Property

    Friend ReadOnly Property HasPeriodicEvents As Boolean
        Get
            If Me.b__HasPeriodicEvents = TriState.UseDefault Then
                Me.b__HasPeriodicEvents = TriState.False
                If Me.HasAppEvents AndAlso Me.AppEvents.HasPeriodicEvents Then Me.b__HasPeriodicEvents = TriState.True
                If Me.b__HasPeriodicEvents = TriState.False AndAlso Me.AppCount > 0 Then
                    For Each o_App As App In Me.Apps.Items
                        If o_App.HasPeriodicEvents Then
                            Me.b__HasPeriodicEvents = TriState.True
                            Exit For
                        End If
                    Next
                End If
            End If
            Return Utilities.TriStateToBoolean(Me.b__HasPeriodicEvents)
        End Get
    End Property

    Private o__RibbonTabs As List(Of RibbonTab) = Nothing
    Friend ReadOnly Property RibbonTabs As List(Of RibbonTab)
        Get
            If Me.o__RibbonTabs Is Nothing Then Me.o__RibbonTabs = New List(Of RibbonTab)
            Return Me.o__RibbonTabs
        End Get
    End Property
    Friend ReadOnly Property HasRibbonTabs As Boolean
        Get
            Dim b_Return As Boolean = False
            If Me.o__RibbonTabs IsNot Nothing Then b_Return = Me.o__RibbonTabs.Count > 0
            Return b_Return
        End Get
    End Property
    Friend ReadOnly Property RibbonTabCount As Integer
        Get
            Dim i_Return As Integer = 0
            If Me.HasRibbonTabs Then i_Return = Me.RibbonTabs.Count
            Return i_Return
        End Get
    End Property
    Private o__MenuButtons As List(Of MenuButton) = Nothing
    Friend ReadOnly Property MenuButtons As List(Of MenuButton)
        Get
            If Me.o__MenuButtons Is Nothing Then
                Me.o__MenuButtons = New List(Of MenuButton)
            End If
            Return Me.o__MenuButtons
        End Get
    End Property
    Friend ReadOnly Property HasMenuButtons As Boolean
        Get
            Dim b_Return As Boolean = Me.MenuButtonCount > 0
            Return b_Return
        End Get
    End Property
    Friend ReadOnly Property MenuButtonCount As Integer
        Get
            Dim i_Return As Integer = 0
            If Me.o__MenuButtons IsNot Nothing Then i_Return = Me.MenuButtons.Count
            Return i_Return
        End Get
    End Property

    Friend Function GetRibbonTabByMMTab(ByVal m_MMTab As Mindjet.MindManager.Interop.ribbonTab, ByVal o_IgnoreTab As RibbonTab) As RibbonTab
        Dim o_Return As RibbonTab = Nothing

        If m_MMTab IsNot Nothing Then
            If Me.HasRibbonTabs Then
                For Each o_Tab As RibbonTab In Me.RibbonTabs
                    If (o_IgnoreTab Is Nothing Or Not o_Tab Is o_IgnoreTab) AndAlso o_Tab.HasMMTab Then
                        If o_Tab(False) Is m_MMTab Then
                            o_Return = o_Tab
                            Exit For
                        End If
                    End If
                Next
            End If
            '***
            '*** Nothing found? Pass it down the hierarchy
            If o_Return Is Nothing AndAlso Me.AppCount > 0 Then
                For Each o_App As App In Me.Apps.Items
                    o_Return = o_App.GetRibbonTabByMMTab(m_MMTab, o_IgnoreTab)
                    If o_Return IsNot Nothing Then
                        Exit For
                    End If
                Next

            End If
        End If

        Return o_Return
    End Function

    Friend Function HasRibbonTabByMMTab(ByVal m_MMTab As Mindjet.MindManager.Interop.ribbonTab, ByVal o_IgnoreTab As RibbonTab) As Boolean
        Return Me.GetRibbonTabByMMTab(m_MMTab, o_IgnoreTab) IsNot Nothing
    End Function

    Friend Function GetRibbonButtonByURI(ByVal s_URI As String, ByVal m_TargetTab As Mindjet.MindManager.Interop.ribbonTab, ByVal m_TargetGroup As Mindjet.MindManager.Interop.RibbonGroup, ByVal o_IgnoreButton As RibbonButton) As RibbonButton
        Dim o_Return As RibbonButton = Nothing
        s_URI = s_URI.Trim
        If s_URI.Length > 0 Then

            '*** The Ribbon Buttons are contained on the editable Ribbon
            If Me.HasRibbonTabs Then
                For Each o_Tab As RibbonTab In Me.RibbonTabs
                    '*** Accommodate for possible editable Ribbon tabs
                    If o_Tab.HasMMTab AndAlso (m_TargetTab Is Nothing OrElse m_TargetTab Is o_Tab(False)) Then
                        o_Return = o_Tab.GetRibbonButtonByURI(s_URI, m_TargetGroup, o_IgnoreButton)
                        If o_Return IsNot Nothing Then Exit For
                    End If
                Next
            End If

            If o_Return Is Nothing AndAlso Me.AppCount > 0 Then
                For Each o_App As App In Me.Apps.Items
                    o_Return = o_App.GetRibbonButtonByURI(s_URI, m_TargetTab, m_TargetGroup, o_IgnoreButton)
                    If o_Return IsNot Nothing Then Exit For
                Next
            End If
        End If

        Return o_Return
    End Function
    Friend Function HasRibbonButtonByURI(ByVal s_URI As String, ByVal m_TargetTab As Mindjet.MindManager.Interop.ribbonTab, ByVal m_TargetGroup As Mindjet.MindManager.Interop.RibbonGroup, ByVal o_IgnoreButton As RibbonButton) As Boolean
        Return Me.GetRibbonButtonByURI(s_URI, m_TargetTab, m_TargetGroup, o_IgnoreButton) IsNot Nothing
    End Function

    Friend Function GetRibbonButtonByCaption(ByVal s_Caption As String, ByVal m_TargetTab As Mindjet.MindManager.Interop.ribbonTab, ByVal m_TargetGroup As Mindjet.MindManager.Interop.RibbonGroup, ByVal o_IgnoreButton As RibbonButton) As RibbonButton
        Dim o_Return As RibbonButton = Nothing
        '*** Standardise search text
        s_Caption = s_Caption.Trim.ToLower

        If s_Caption.Length > 0 Then

            '*** The Ribbon Buttons are contained on the editable Ribbon
            If Me.HasRibbonTabs Then
                For Each o_Tab As RibbonTab In Me.RibbonTabs
                    '*** Accommodate for possible editable Ribbon tabs
                    If o_Tab.HasMMTab AndAlso (m_TargetTab Is Nothing OrElse m_TargetTab Is o_Tab(False)) Then
                        o_Return = o_Tab.GetRibbonButtonByCaption(s_Caption, m_TargetGroup, o_IgnoreButton)
                        If o_Return IsNot Nothing Then Exit For
                    End If
                Next
            End If

            If o_Return Is Nothing AndAlso Me.AppCount > 0 Then
                For Each o_App As App In Me.Apps.Items
                    o_Return = o_App.GetRibbonButtonByCaption(s_Caption, m_TargetTab, m_TargetGroup, o_IgnoreButton)
                    If o_Return IsNot Nothing Then Exit For
                Next
            End If
        End If

        Return o_Return
    End Function
    Friend Function HasRibbonButtonByCaption(ByVal s_Caption As String, ByVal m_TargetTab As Mindjet.MindManager.Interop.ribbonTab, ByVal m_TargetGroup As Mindjet.MindManager.Interop.RibbonGroup, ByVal o_IgnoreButton As RibbonButton) As Boolean
        Return Me.GetRibbonButtonByCaption(s_Caption, m_TargetTab, m_TargetGroup, o_IgnoreButton) IsNot Nothing
    End Function

    Friend Sub ResetCachedArgs()

        If Me.HasRibbonTabs Then
            For Each o_Tab As RibbonTab In Me.RibbonTabs
                o_Tab.ResetCachedArgs()
            Next
        End If
        If Me.HasMenuButtons Then
            For Each o_MenuButton As MenuButton In Me.MenuButtons
                o_MenuButton.ResetCachedArgs()
            Next
        End If
        If Me.HasAppEvents Then
            For Each o_AppEvent As AppEvent In Me.AppEvents.AppEvents
                o_AppEvent.ResetCachedArgs()
            Next
        End If
    End Sub

#Region "IDisposable Support"

    Private b_DisposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal b_Disposing As Boolean)
        If Not Me.b_DisposedValue Then
            If b_Disposing Then

                If Me.o__Apps IsNot Nothing Then
                    Me.o__Apps.Dispose()
                    Me.o__Apps = Nothing
                End If

                If Me.o__RibbonTabs IsNot Nothing Then
                    For Each o_Tab As RibbonTab In Me.o__RibbonTabs
                        o_Tab.Dispose()
                    Next
                    Me.o__RibbonTabs.Clear()
                    Me.o__RibbonTabs = Nothing

                End If
                If Me.o__MenuButtons IsNot Nothing Then
                    For Each o_MenuButton As MenuButton In Me.o__MenuButtons
                        o_MenuButton.Dispose()
                    Next
                    Me.o__MenuButtons.Clear()
                    Me.o__MenuButtons = Nothing

                End If

                If Me.o__AppEvents IsNot Nothing Then
                    Me.o__AppEvents.Dispose()
                    Me.o__AppEvents = Nothing
                End If
                If Me.o__TextTokens IsNot Nothing Then
                    Me.o__TextTokens.Dispose()
                    Me.o__TextTokens = Nothing
                End If


                '*** Remove references to the related Apps
                Me.o__ThisApp = Nothing
                Me.o__ParentApp = Nothing

            End If

        End If
        Me.b_DisposedValue = True

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal bDisposing As Boolean) above.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
