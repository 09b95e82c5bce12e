Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("AppStudio.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property T_BaseAppNameShort() As String
            Get
                Return ResourceManager.GetString("T_BaseAppNameShort", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_BaseAppNameLong() As String
            Get
                Return ResourceManager.GetString("T_BaseAppNameLong", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_AppsFolder() As String
            Get
                Return ResourceManager.GetString("T_AppsFolder", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_SmallImage() As String
            Get
                Return ResourceManager.GetString("T_SmallImage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_LargeImage() As String
            Get
                Return ResourceManager.GetString("T_LargeImage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipNow() As String
            Get
                Return ResourceManager.GetString("T_TokenTipNow", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipAddInName() As String
            Get
                Return ResourceManager.GetString("T_TokenTipAddInName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipAddinProgID() As String
            Get
                Return ResourceManager.GetString("T_TokenTipAddinProgID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipAddinResources() As String
            Get
                Return ResourceManager.GetString("T_TokenTipAddinResources", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipAddinAssets() As String
            Get
                Return ResourceManager.GetString("T_TokenTipAddinAssets", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipAddInEdition() As String
            Get
                Return ResourceManager.GetString("T_TokenTipAddInEdition", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipAddInVersion() As String
            Get
                Return ResourceManager.GetString("T_TokenTipAddInVersion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipLocal() As String
            Get
                Return ResourceManager.GetString("T_TokenTipLocal", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipLibrary() As String
            Get
                Return ResourceManager.GetString("T_TokenTipLibrary", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipVersion() As String
            Get
                Return ResourceManager.GetString("T_TokenTipVersion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipMajor() As String
            Get
                Return ResourceManager.GetString("T_TokenTipMajor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipMinor() As String
            Get
                Return ResourceManager.GetString("T_TokenTipMinor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipLanguage() As String
            Get
                Return ResourceManager.GetString("T_TokenTipLanguage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipHostMajor() As String
            Get
                Return ResourceManager.GetString("T_TokenTipHostMajor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipHostMinor() As String
            Get
                Return ResourceManager.GetString("T_TokenTipHostMinor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipLanguageTLA() As String
            Get
                Return ResourceManager.GetString("T_TokenTipLanguageTLA", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipLibraryBlankTemplates() As String
            Get
                Return ResourceManager.GetString("T_TokenTipLibraryBlankTemplates", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipLibraryLocalTemplates() As String
            Get
                Return ResourceManager.GetString("T_TokenTipLibraryLocalTemplates", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipLocalMacros() As String
            Get
                Return ResourceManager.GetString("T_TokenTipLocalMacros", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipLibraryIcons() As String
            Get
                Return ResourceManager.GetString("T_TokenTipLibraryIcons", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipLibraryImages() As String
            Get
                Return ResourceManager.GetString("T_TokenTipLibraryImages", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipLibraryMarkerLists() As String
            Get
                Return ResourceManager.GetString("T_TokenTipLibraryMarkerLists", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipLibraryShapes() As String
            Get
                Return ResourceManager.GetString("T_TokenTipLibraryShapes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipLibraryStyles() As String
            Get
                Return ResourceManager.GetString("T_TokenTipLibraryStyles", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipLibraryMapParts() As String
            Get
                Return ResourceManager.GetString("T_TokenTipLibraryMapParts", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipLibraryTemplates() As String
            Get
                Return ResourceManager.GetString("T_TokenTipLibraryTemplates", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipMyMaps() As String
            Get
                Return ResourceManager.GetString("T_TokenTipMyMaps", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipMyDocuments() As String
            Get
                Return ResourceManager.GetString("T_TokenTipMyDocuments", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipTempPath() As String
            Get
                Return ResourceManager.GetString("T_TokenTipTempPath", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipUserName() As String
            Get
                Return ResourceManager.GetString("T_TokenTipUserName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipUserEmail() As String
            Get
                Return ResourceManager.GetString("T_TokenTipUserEmail", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipUserOrg() As String
            Get
                Return ResourceManager.GetString("T_TokenTipUserOrg", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipSessionLog() As String
            Get
                Return ResourceManager.GetString("T_TokenTipSessionLog", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipLibraryThemes() As String
            Get
                Return ResourceManager.GetString("T_TokenTipLibraryThemes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipMyTemplates() As String
            Get
                Return ResourceManager.GetString("T_TokenTipMyTemplates", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipMyThemes() As String
            Get
                Return ResourceManager.GetString("T_TokenTipMyThemes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipLinkManager() As String
            Get
                Return ResourceManager.GetString("T_TokenTipLinkManager", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipMyApps() As String
            Get
                Return ResourceManager.GetString("T_TokenTipMyApps", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipMMSettings() As String
            Get
                Return ResourceManager.GetString("T_TokenTipMMSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipThisText() As String
            Get
                Return ResourceManager.GetString("T_TokenTipThisText", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T_TokenTipThisNotes() As String
            Get
                Return ResourceManager.GetString("T_TokenTipThisNotes", resourceCulture)
            End Get
        End Property

        ' Images are PNG streams, so this resource file needs no deserializing reader.
        Friend ReadOnly Property signature_unsigned() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(ResourceManager.GetStream("signature_unsigned", resourceCulture))
            End Get
        End Property

        Friend ReadOnly Property signature_signed() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(ResourceManager.GetStream("signature_signed", resourceCulture))
            End Get
        End Property

        Friend ReadOnly Property signature_invalid() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(ResourceManager.GetStream("signature_invalid", resourceCulture))
            End Get
        End Property

        Friend ReadOnly Property _16_reveal() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(ResourceManager.GetStream("_16_reveal", resourceCulture))
            End Get
        End Property
    End Module
End Namespace
