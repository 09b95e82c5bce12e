''' <summary>
''' Drop-down entry for one custom property or value; it keeps a key, tip, read-only flag, format,
''' text, number and yes/no values, and formats its own display text.
''' </summary>
Friend Class CboItem
  ' 2.12.2011 1.17 ... fixed bug and changed procedure for formatting date values ... use visual basic internal formatting method!

  ' combo box item consists of a visible value and a assigned textual value
  Friend Sub New(ByVal e_CboType As ElementEditorForm.EnumCboType, ByVal s_Key As String, ByVal b_isReadOnly As Boolean, _
                 ByVal e_Format As Mindjet.MindManager.Interop.MmCustomPropertyFormatType, _
                 ByVal s_Tip As String, ByVal b_HasTopicValue As Boolean, _
                 Optional ByVal s_Value As String = "", Optional ByVal i_Value As Integer = 0, Optional ByVal b_Value As Boolean = False, _
                 Optional ByVal e_ElementType As Commons.EnumConfigElementType = Commons.EnumConfigElementType.cet_None)
    ' Fields are set directly, so an initial s_Value does not count as a change and IsModified
    ' starts False.
    e__CboType = e_CboType
    s__Key = s_Key
    b__IsReadOnly = b_isReadOnly
    e__Format = e_Format
    b__HasTopicValue = b_HasTopicValue
    s__Value = s_Value
    i__Value = i_Value
    b__Value = b_Value
    e__ElementType = e_ElementType
    s__Tip = s_Tip
  End Sub

  ' Attributes

  ' store set of value items in combo boxes
  Private s__Key As String = String.Empty
  '2.20 store the tip of the item to display in combo box
  Private s__Tip As String = String.Empty
  Private e__CboType As ElementEditorForm.EnumCboType = ElementEditorForm.EnumCboType.cbo_None
#If PERSONAL_EDITION Then
  '1.08 In the personal edition, the ability to change combo properties was requested
  Private b__HasTopicValue As Boolean = False
  Private b__IsReadOnly As Boolean = False
#Else
  Private b__HasTopicValue As Boolean = False
  Private b__IsReadOnly As Boolean = False
#End If

  ' get current map format / can be different for each map in Mindmanager  because it is 
  ' assigned to the map and not to the application
  Private e__Format As Mindjet.MindManager.Interop.MmCustomPropertyFormatType = Mindjet.MindManager.Interop.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText
  Private s__Value As String = String.Empty
  Private b__IsModified As Boolean = False
  Private i__Value As Integer = 0
  Private b__Value As Boolean = False
  Private e__ElementType As Commons.EnumConfigElementType = Commons.EnumConfigElementType.cet_None
  Private s__FormatString As String = String.Empty

  ' Properties
  Friend ReadOnly Property CboType() As ElementEditorForm.EnumCboType
    Get
      Return e__CboType
    End Get
  End Property
  Friend ReadOnly Property HasTopicValue() As Boolean
    Get
      Return b__HasTopicValue
    End Get
  End Property
  Friend ReadOnly Property Key() As String
    Get
      Return s__Key
    End Get
  End Property
  Friend ReadOnly Property IsReadOnly() As Boolean
    Get
      Return b__IsReadOnly
    End Get
  End Property
  Friend ReadOnly Property Format() As Mindjet.MindManager.Interop.MmCustomPropertyFormatType
    Get
      Return e__Format
    End Get
  End Property
  Friend Property TextValue() As String
    Get
      Return s__Value
    End Get
    Set(ByVal value As String)
      ' Only a different value sets the flag; assigning the same text leaves it as it was. The
      ' setter never clears it, so only IsModified = False resets it.
      If s__Value <> value Then b__IsModified = True
      s__Value = value
    End Set
  End Property
  Friend ReadOnly Property HasTextValue() As Boolean
    Get
      ' Null and empty both count as no text, but a single space counts as text.
      Return Not String.IsNullOrEmpty(TextValue)
    End Get
  End Property
  Friend Property IsModified() As Boolean
    Get
      Return b__IsModified
    End Get
    Set(ByVal value As Boolean)
      b__IsModified = value
    End Set
  End Property
  Friend ReadOnly Property IntegerValue() As Integer
    Get
      Return i__Value
    End Get
  End Property
  Friend ReadOnly Property BooleanValue() As Boolean
    Get
      Return b__Value
    End Get
  End Property
  Friend ReadOnly Property ElementType() As Commons.EnumConfigElementType
    Get
      Return e__ElementType
    End Get
  End Property
  Friend Property FormatString() As String
    Get
      Return s__FormatString
    End Get
    Set(ByVal value As String)
      s__FormatString = value
    End Set
  End Property

  Public Overrides Function ToString() As String
    ' show value as text string and not as value string
    Select Case CboType
      ' Property entries always show their key, whatever their format or values.
      Case ElementEditorForm.EnumCboType.cbo_Property
        Return Key
      Case Else
        Select Case Format
          Case Mindjet.MindManager.Interop.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean
            ' 1.08 formatting ... do not delete the space stored as textValue

            If HasTextValue Then
              Return TextValue
            Else
              Return BooleanValue.ToString
            End If

          Case Mindjet.MindManager.Interop.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeInteger
            ' 2.8 for production newer check for textvalue assigned first!
            If HasTextValue Then
              Return TextValue
            Else
              ' apply values output formatting 
              If Me.FormatString.Length = 0 Then
                Return IntegerValue.ToString
              Else
                ' A .NET numeric format string is applied, e.g. "D5" turns 42 into "00042".
                Return IntegerValue.ToString(Me.FormatString)
              End If
            End If

          Case Else
            ' Text and all other formats show TextValue as it is, which may be empty.
            Return TextValue
        End Select

    End Select
  End Function

  Friend ReadOnly Property Tip() As String
    Get
      Return s__Tip
    End Get
  End Property
End Class
