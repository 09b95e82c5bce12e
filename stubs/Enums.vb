' Stand-in for the host program: enumerations of the host interop namespace. Numeric values are the
' stand-in's own except where the callers fix them (MmDynamicMenu codes, mmDynamicMenuNone = 0).
Namespace Mindjet.MindManager.Interop

    Public Enum MmEventTime
        mmEventTimeBefore = 1
        mmEventTimeAfter = 2
    End Enum

    ''' <summary>Stock icons 2..71 are valid values without names; only the blocking icon is named.</summary>
    Public Enum MmStockIcon
        mmStockIconNone = 0
        mmStockIconNoEntry = 1000
    End Enum

    Public Enum MmDynamicMenu
        mmDynamicMenuNone = 0
        mmDynamicMenuBackstageFile = 1
        mmDynamicMenuTopicSendTo = 2
        mmDynamicMenuClear = 4
        mmDynamicMenuSelect = 5
        mmDynamicMenuTopicStyle = 9
        mmDynamicMenuMapMarkers = 10
        mmDynamicMenuMacros = 12
        mmDynamicMenuFilters = 14
        mmDynamicMenuContextTopic = 17
        mmDynamicMenuContextBoundary = 18
        mmDynamicMenuContextRelationship = 19
        mmDynamicMenuContextNotes = 20
        mmDynamicMenuContextMapPart = 21
        mmDynamicMenuContextMapBackground = 22
        mmDynamicMenuContextDocumentTab = 23
        mmDynamicMenuBackstageNew = 25
        mmDynamicMenuBackstageImport = 27
        mmDynamicMenuBackstageExport = 28
        mmDynamicMenuContextMapPartLibrary = 29
        mmDynamicMenuBackstageSaveAs = 30
        mmDynamicMenuBackstageInfo = 31
        mmDynamicMenuBackstageFileSend = 32
        mmDynamicMenuPaste = 33
        mmDynamicMenuCopy = 34
        mmDynamicMenuTopic = 35
        mmDynamicMenuHyperlink = 36
        mmDynamicMenuDetail = 37
        mmDynamicMenuFind = 38
        mmDynamicMenuMapView = 39
        mmDynamicMenuShowHide = 40
        mmDynamicMenuImage = 41
        mmDynamicMenuAttachments = 42
        mmDynamicMenuAlerts = 43
        mmDynamicMenuContextTaskInfo = 44
        mmDynamicMenuContextTags = 45
        mmDynamicMenuContextComment = 46
        mmDynamicMenuContextTopicLabel = 48
        mmDynamicMenuContextAlerts = 49
        mmDynamicMenuContextAttachment = 50
        mmDynamicMenuContextHyperlink = 51
        mmDynamicMenuBackstagePrint = 52
        mmDynamicMenuBackstageHelp = 54
        mmDynamicMenuBackstageFileShare = 55
        mmDynamicMenuBackstageExportPdf = 56
        mmDynamicMenuBackstageFileBottom = 57
        mmDynamicMenuSlides = 58
        mmDynamicMenuContextSlides = 59
        mmDynamicMenuBackstageSave = 60
        mmDynamicMenuBackstageImportBottom = 61
        mmDynamicMenuContextManageHyperlinks = 62
        mmDynamicMenuTopicSendToBottom = 63
        mmDynamicMenuSend = 64
        mmDynamicMenuExport = 65
        mmDynamicMenuContextBackground = 66
    End Enum

    Public Enum MmCustomPropertyFormatType
        mmCustomPropertyFormatTypeText = 0
        mmCustomPropertyFormatTypeInteger = 1
        mmCustomPropertyFormatTypeBoolean = 2
        mmCustomPropertyFormatTypeDateAndTime = 3
        mmCustomPropertyFormatTypeDate = 4
        mmCustomPropertyFormatTypeTime = 5
        mmCustomPropertyFormatTypeCurrency = 6
        mmCustomPropertyFormatTypePercentage = 7
        mmCustomPropertyFormatTypeReal = 8
    End Enum

    ''' <summary>Application.Path(d) is the folder HOME\&lt;name without "mmDirectory"&gt;.</summary>
    Public Enum MmDirectory
        mmDirectoryLocal
        mmDirectoryMyMaps
        mmDirectoryMapParts
        mmDirectoryStyles
        mmDirectoryBlankTemplates
        mmDirectoryIcons
        mmDirectoryImages
        mmDirectoryLocalTemplates
        mmDirectoryMacros
        mmDirectoryMapMarkerLists
        mmDirectoryMyTemplates
        mmDirectoryMyThemes
        mmDirectoryShapes
        mmDirectoryTemplates
    End Enum

    Public Enum MmDataContainerType
        mmDataContainerTypeNone = 0
        mmDataContainerTypeCustomProperties = 1
    End Enum

    Public Enum MmDocumentObjectType
        mmDocumentObjectTypeTopic = 1
    End Enum

    Public Enum MmStandardTopicShape
        mmStandardTopicShapeRectangle
        mmStandardTopicShapeRoundedRectangle
        mmStandardTopicShapeDocument
    End Enum

    Public Enum MmFloatingTopicShape
        mmFloatingTopicShapeRectangle
        mmFloatingTopicShapeRoundedRectangle
    End Enum

    Public Enum MmCalloutTopicShape
        mmCalloutTopicShapeRoundedRectangleBalloon
    End Enum

    Public Enum MmRange
        mmRangeAll
        mmRangeAllTopics
    End Enum

    Public Enum MmContributorPermissions
        mmContributorAddAttachments = 1
        mmContributorEditProperties = 2
    End Enum

    Public Enum MmZoomOption
        mmZoomOptionFit100Percent
    End Enum

    Public Enum MmDocumentType
        mmDocumentTypeMap = 0
    End Enum

    Public Enum MmArchitectureType
        mmArchitectureX86 = 0
        mmArchitectureAMD64 = 1
    End Enum

    Public Enum MmIconType
        mmIconTypeStock
        mmIconTypeCustom
    End Enum

    Public Enum MmMapMarkerGroupType
        mmMapMarkerGroupTypeIcon
        mmMapMarkerGroupTypeSingleIcon
        mmMapMarkerGroupTypeTextLabel
        mmMapMarkerGroupTypeSingleTextLabel
    End Enum

End Namespace
