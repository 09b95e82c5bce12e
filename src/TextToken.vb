''' <summary>
''' Holds one text token: its name, caption, tip and default value, plus an optional per-app
''' override kept in a non-volatile token store. The store is reached through the NVToken helpers,
''' keyed by AppName and Key. Setting Name derives Key, so the store key follows every rename. The
''' Value property, indexed by data source, decides whether to read the default, the stored
''' override, or the override falling back to the default. Writing a value equal to the default
''' removes the override instead of storing it. Reset uses that rule to clear the override.
''' </summary>
Friend Class TextToken

#Region "- fields -"
    Private s__AppName As String = ""
    Private s__Name As String = String.Empty
    Private s__Caption As String = String.Empty
    ''' <summary>
    ''' Derived only in the Name setter; it is the key for all reads and writes to the non-volatile
    ''' store.
    ''' </summary>
    Private s__Key As String = String.Empty
    Private s__Tip As String = String.Empty
    Private b__IsNonVolatile As Boolean = False
    Private b__IsWritable As Boolean = False
    Private b__NonBrowsable As Boolean = False
    Private s__Value As String = String.Empty
    Private e__EditFormat As enumTokenEditFormat = enumTokenEditFormat.tef_None
    Private b__IsSystemToken As Boolean = False
    Private s__Guid As String = String.Empty
    Private i__DisplayLevel As Integer = 0
    Private i__EnableLevel As Integer = 0
#End Region


#Region "- init -"
    Friend Sub New(s_AppName As String, s_Name As String, s_Caption As String, s_Tip As String, s_Value As String, _
                   b_IsNonVolatile As Boolean, e_EditFormat As enumTokenEditFormat, b_IsSystemToken As Boolean, _
                   Optional i_DisplayLevel As Integer = 0, Optional i_EnableLevel As Integer = 0)
        s__AppName = s_AppName
        ' The setters are used, not the fields, so Key is computed. The default value is stored
        ' without touching the store, because tds_Default exits before the non-volatile check.
        ' That is also why setting it before b__IsNonVolatile is harmless.
        Name = s_Name
        Caption = s_Caption
        Value(enumTokenDataSource.tds_Default) = s_Value
        Tip = s_Tip
        b__IsNonVolatile = b_IsNonVolatile
        e__EditFormat = e_EditFormat
        b__IsSystemToken = b_IsSystemToken
        i__DisplayLevel = i_DisplayLevel
        i__EnableLevel = i_EnableLevel
    End Sub
#End Region

#Region "- property : AppName -"
    Friend ReadOnly Property AppName() As String
        Get
            Return s__AppName
        End Get
    End Property
#End Region

#Region "- property : Name -"
    Friend Property Name() As String
        Get
            Return s__Name
        End Get
        Set(value As String)
            s__Name = value
            ' StringCleanTokenName decides the Key, so two names that clean to the same Key share
            ' one stored override.
            s__Key = StringCleanTokenName(value)
        End Set
    End Property
#End Region

#Region "- property : Caption -"
    Friend Property Caption() As String
        Get
            Return s__Caption
        End Get
        Set(value As String)
            s__Caption = value
        End Set
    End Property
#End Region

#Region "- property : Key -"
    Friend ReadOnly Property Key() As String
        Get
            Return s__Key
        End Get
    End Property
#End Region

#Region "- property : Tip -"
    Friend Property Tip() As String
        Get
            Return s__Tip
        End Get
        Set(value As String)
            s__Tip = value
        End Set
    End Property
#End Region

#Region "- property : IsNonVolatile -"
    Friend ReadOnly Property IsNonVolatile() As Boolean
        Get
            Return b__IsNonVolatile
        End Get
    End Property
#End Region

#Region "- property : IsWritable -"
    Friend Property IsWritable() As Boolean
        Get
            'return true if we have a custom tokens in NVTS
            Return b__IsWritable Or Not IsSystemToken And IsNonVolatile
        End Get
        Set(value As Boolean)
            b__IsWritable = value
        End Set
    End Property
#End Region

#Region "- property : NonBrowsable -"
    Friend Property NonBrowsable() As Boolean
        Get
            Return b__NonBrowsable
        End Get
        Set(value As Boolean)
            b__NonBrowsable = value
        End Set
    End Property
#End Region

#Region "- method : Value -"
    Friend Default Property Value(ByVal e_Source As enumTokenDataSource) As String
        Get
            Dim s_NVValue As String = String.Empty
            Select Case e_Source
                Case enumTokenDataSource.tds_Default
                    ' tds_Default returns the template value and never reads the store.
                    Return s__Value

                ' tds_NonVolatile starts from an empty string, so it returns "" unless a stored
                ' override exists. tds_Both starts from the default and returns the override only
                ' if one is stored.
                Case enumTokenDataSource.tds_NonVolatile

                Case enumTokenDataSource.tds_Both
                    s_NVValue = s__Value

            End Select

            'if we are here, this token  is either nonvolatile or returning a Both
            'check for  user-set Value in the current active App
            If IsNonVolatile Then
                ' For a volatile token the store is never read: tds_NonVolatile gives "" and
                ' tds_Both gives the default.
                If NVTokenExists(AppName, Key) Then s_NVValue = NVTokenRead(AppName, Key)
            End If

            Return s_NVValue
        End Get

        Set(value As String)
            Select Case e_Source
                Case enumTokenDataSource.tds_Default
                    'setting a Default Value is easy: append/replace it in the appropriate element(s)
                    s__Value = value
                    ' Exits before the store logic, so a default-only write never creates or
                    ' removes an override.
                    Exit Property

                ' tds_NonVolatile leaves the default untouched and falls through to the store
                ' logic below.
                Case enumTokenDataSource.tds_NonVolatile
                Case enumTokenDataSource.tds_Both
                    'if trying to change both, start with Default
                    s__Value = value

            End Select

            'if we are here, this token can be returning a Both or be non-volatile or both

            If IsNonVolatile Then
                'if its value is in the appropriate NVTS, remove it

                If value = s__Value Then
                    'user is restoring the original value: delete the occurrence in the NVTS
                    NVTokenRemove(AppName, Key)

                Else
                    'user is setting a Value different from the one in the template: write it in the NVTS
                    NVTokenWrite(AppName, Key, value)

                End If
            End If
        End Set
    End Property
#End Region

#Region "- method : Reset() -"
    Friend Sub Reset()
        ' Writing the default back as a non-volatile value hits the equal-value branch, so the
        ' stored override is removed. Volatile tokens have nothing to reset.
        If IsNonVolatile Then
            'delete our setting, if any
            Me.Value(enumTokenDataSource.tds_NonVolatile) = Me.Value(enumTokenDataSource.tds_Default)
        End If
    End Sub
#End Region

#Region "- property : EditFormat -"
    Friend ReadOnly Property EditFormat() As enumTokenEditFormat
        Get
            Return e__EditFormat
        End Get
    End Property
#End Region

#Region "- property : IsSystemToken -"
    Friend ReadOnly Property IsSystemToken() As Boolean
        Get
            Return b__IsSystemToken
        End Get
    End Property
#End Region

#Region "- property : guid -"
    Friend Property Guid() As String
        Get
            Return s__Guid
        End Get
        Set(value As String)
            s__Guid = value
        End Set
    End Property
#End Region

#Region "- method : HasGuid -"
    Friend ReadOnly Property HasGuid() As Boolean
        Get
            ' An empty string counts as having no Guid.
            Return Not String.IsNullOrEmpty(Guid)
        End Get
    End Property
#End Region

#Region "- property : DisplayLevel -"
    Friend ReadOnly Property DisplayLevel() As Integer
        Get
            Return i__DisplayLevel
        End Get
    End Property
#End Region

#Region "- property : EnableLevel -"
    Friend ReadOnly Property EnableLevel() As Integer
        Get
            Return i__EnableLevel
        End Get
    End Property
#End Region

End Class
