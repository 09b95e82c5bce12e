''' <summary>
''' The common elements of a software licence
''' </summary>
Friend Class Licence

#Region "Class constants"

#Region "Enumerations"
  ''' <summary>
  ''' Overall status of current licence
  ''' </summary>
  Friend Enum EnumLStatus
    lst_Unknown = 0   '#not yet evaluated
    lst_None = 1      '#no licence at all 
    lst_Invalid = 2   '#there is a licence, but it's wrong or invalid
    lst_Valid = 3     '#licence is valid
    lst_Expired = 4   '#past expiry
    lst_ProductCode = 5 '#wrong product (licence good for other products only)
    lst_Email = 6     '#email check failed
  End Enum

#End Region

  ''' <summary>
  ''' Marks no date (in this universe) - serves of as null/nothing for date
  ''' </summary>
  Friend Const D__NoDate As Date = #1/1/2000#
#End Region


#Region "Class variables"
  ''' <summary>
  ''' The licence (serial number for use in the field)
  ''' </summary>
  Private s__LValue As String = String.Empty

  ''' <summary>
  ''' If a pass of this licence has failed, it can be blocked by setting blocked (*U)
  ''' </summary>
  Private b__LBlocked As Boolean = False

#Region "Parts of a licence"
  ''' <summary>
  ''' Each organisation or company has a unique Flexible Licence Acquisition string (FLA)
  ''' </summary>
  Private s__FLA As String = Utilities.s__EmptyFLA

  ''' <summary>
  ''' The email of the licence assignee
  ''' </summary>
  Private s__LMail As String = String.Empty

  ''' <summary>
  ''' The email to test against the licence
  ''' </summary>
  Private s__TMail As String = String.Empty

  ''' <summary>
  ''' Optional product code for targeted PD (after DR!)
  ''' </summary>
  Private i__LProductCode As Integer = 0

  ''' <summary>
  ''' The level of the licence (and hence of the App state)
  ''' </summary>
  Private e__LFeatureLevel As enumFeatureLevel = enumFeatureLevel.flv_Unlicensed

  ''' <summary>
  ''' Optional product code for targeted PD
  ''' </summary>
  Private i__TProductCode As Integer = 0

  ''' <summary>
  ''' The "best before" date of the licence
  ''' </summary>
  Private d__LDate As DateTime = D__NoDate
#End Region

  ''' <summary>
  ''' Hasher (variable SEED, 2 seeds)
  ''' </summary>
  Private i__Seed1 As Integer = 291933
  Private i__Seed2 As Integer = 603885

#Region "Status"
  ''' <summary>
  ''' Current status (derived from components)
  ''' </summary>
  Private e__Status As EnumLStatus = EnumLStatus.lst_Unknown

#End Region
#End Region

#Region "Class constructor"
  ''' <summary>
  ''' Instantiates and sets MUST HAVE elements of this (instance of a) licence (only)
  ''' </summary>
  ''' <param name="s_FLA">The flexible licence acquisition string</param>
  ''' <param name="s_TMail">The email of the licence owner to test</param>
  ''' <param name="i_Seed1">Optional value. Default is zero. Multiplier for seed</param>
  ''' <param name="i_Seed2">Optional value. Default is zero. Multiplier for seed</param>
  Friend Sub New(ByVal s_FLA As String,
                 ByVal s_TMail As String,
                 Optional i_Seed1 As Integer = 0,
                 Optional i_Seed2 As Integer = 0)
    MyBase.New
    'ensure initial class FLA value is manageable
    s__FLA = Utilities.StringCleanFLA(s_FLA)


    'save inputs
    s__TMail = s_TMail
    If i_Seed1 <> 0 Then
      i__Seed1 = i_Seed1
    End If
    If Not 0 = i_Seed2 Then
      i__Seed2 = i_Seed2
    End If

  End Sub

#End Region

#Region "Class methods"
  ''' <summary>
  ''' The passed licence - set only
  '''  Will return a value, but not a fully authenticated one - use the status udate function to establish
  ''' </summary>
  Friend Property LValue As String
    Get
      Return s__LValue
    End Get
    Set(ByVal value As String)
      s__LValue = value.Replace(" ", "")
      AssertStatus(True)
    End Set
  End Property

  ''' <summary>
  ''' Is licence blocked due to repeated security failures (*U)
  ''' </summary>
  Private ReadOnly Property LBlocked As Boolean
    Get
      Return b__LBlocked
    End Get
  End Property

#Region "Parts"
  ''' <summary>
  ''' Flexible licence Acquisition string (for this requesting user)
  ''' </summary>
  Friend ReadOnly Property LFLA As String
    Get
      Return s__FLA
    End Get
  End Property

  ''' <summary>
  ''' Email address of licensed/to be licensed owner 
  ''' </summary>
  Friend Property LMail As String
    Get
      Return s__LMail
    End Get
    Set(ByVal value As String)
      s__LMail = value
      Status = EnumLStatus.lst_Unknown
    End Set
  End Property

  ''' <summary>
  ''' Optional product code for targeted PD
  ''' </summary>
  Friend Property LProductCode As Integer
    Get
      Return i__LProductCode
    End Get
    Set(ByVal value As Integer)
      i__LProductCode = Utilities.IntegerClamp(value, 0, 99)
      Status = EnumLStatus.lst_Unknown
    End Set
  End Property

#Region "Feature level"
  ''' <summary>
  ''' Licence state
  ''' </summary>
  Friend Enum enumFeatureLevel
    flv_None = -1
    flv_Unlicensed = 0
    '1 = fail attempt as non-developer (Warnings and/or blocked)
    '2 = successful attempt as non-developer?
    'etc to 4.
    flv_PersonalDeveloper = 5
    '6 ditto as Personal developer
    flv_CorporateDeveloper = 7
    flv_ConsultantDeveloper = 9
    flv_CommercialDeveloper = 11
    flv_PlatformDeveloper = 13
    flv_Superuser = 15
  End Enum

  ''' <summary>
  ''' Level of licence (and hence control functionality)
  ''' </summary>
  Friend Property LFeatureLevel As enumFeatureLevel
    Get
      Return e__LFeatureLevel
    End Get
    Set(ByVal value As enumFeatureLevel)
      e__LFeatureLevel = value
    End Set
  End Property

  ''' <summary>
  ''' Feature (access) level of this licence, exposed as a string
  ''' </summary>
  Friend Default ReadOnly Property LFeatureLevelAsString(ByVal b_IncludeValue As Boolean, Optional ByVal e_Override As enumFeatureLevel = enumFeatureLevel.flv_None) As String
    Get
      Dim e_Level As enumFeatureLevel
      Dim b_Parsed As Boolean = False
      Dim s_Result As String

      If e_Override = enumFeatureLevel.flv_None Then
        e_Level = LFeatureLevel
      Else
        e_Level = e_Override
      End If
      Select Case e_Level
        Case enumFeatureLevel.flv_Unlicensed
          s_Result = String.Format(My.Resources.AppStudio.T_LicenceForm_Unlicenced)
        Case enumFeatureLevel.flv_PersonalDeveloper
          s_Result = String.Format("Personal developer")
        Case enumFeatureLevel.flv_CorporateDeveloper
          s_Result = String.Format("Corporate developer")
        Case enumFeatureLevel.flv_ConsultantDeveloper
          s_Result = String.Format("Consultant developer")
        Case enumFeatureLevel.flv_CommercialDeveloper
          s_Result = String.Format("Commercial developer")
        Case enumFeatureLevel.flv_PlatformDeveloper
          s_Result = String.Format("Platform developer")
        Case enumFeatureLevel.flv_Superuser
          s_Result = String.Format("Superuser")
        Case Else
          If e_Level < enumFeatureLevel.flv_PersonalDeveloper Then
            s_Result = String.Format("App user licence")
          Else
            s_Result = String.Format("Level {0}", CInt(e_Level).ToString)
            b_Parsed = True
          End If
      End Select
      If b_IncludeValue AndAlso Not b_Parsed Then
        s_Result &= String.Format(" ({0})", CInt(e_Level).ToString)
      End If

      Return s_Result
    End Get
  End Property
#End Region

  ''' <summary>
  ''' Optional product code for targeted PD
  ''' </summary>
  Friend Property TProductCode As Integer
    Get
      Return i__TProductCode
    End Get
    Set(ByVal value As Integer)
      i__TProductCode = value
      AssertStatus(True)
    End Set
  End Property

  ''' <summary>
  ''' Optional date-valid navigations
  ''' </summary>
  Friend Property LDate As DateTime
    Get
      Return d__LDate
    End Get
    Set(ByVal value As DateTime)
      d__LDate = value
      Status = EnumLStatus.lst_Unknown
    End Set
  End Property
  ''' <summary>
  ''' Has a date=ish?
  ''' </summary>
  Friend ReadOnly Property HasLDate As Boolean
    Get
      Return Not (0 = [Date].Compare(LDate, D__NoDate))
    End Get
  End Property

  ''' <summary>
  ''' When the licence expires, -1 if no date and so indefinite this is scope of T/F
  ''' </summary>
  Friend ReadOnly Property LDaysLeft As Long
    Get
      Return i__DaysLeft
    End Get
  End Property
  Private i__DaysLeft As Long = 0

  ''' <summary>
  ''' Returns the string representing "THIS" licence.
  ''' The user must 'tell' us his FLA (*U).
  ''' </summary>
  ''' <returns></returns>
  Friend Function Body() As String
    'Deduce details for the Body String. Nb no * as it is just a header.
    Dim s_DateTemp As String

    If HasLDate Then
      s_DateTemp = String.Format("{0}{1}{2}",
                                 Strings.Format((LDate.Year - 2000), "00"),
                                 Strings.Format(LDate.Month, "00"),
                                 Strings.Format(LDate.Day, "00"))
    Else
      s_DateTemp = String.Format("{0}{1}{2}", Strings.Format(0, "00"), Strings.Format(0, "00"), Strings.Format(0, "00"))
    End If

    'create and return the string
    Return String.Format("{0}@{1}{2}{3}{4}@", LMail, Hex(CInt(e__LFeatureLevel)).ToUpper, s__FLA, Strings.Format(LProductCode, "00"), s_DateTemp)
  End Function

  ''' <summary>
  ''' Checksum hash for Body.
  ''' </summary>
  ''' 
  ''' <returns>6-digit hash code</returns>
  Friend Function Hash() As String
    'return the hash
    Dim s_Body As String = Body()
    Return Utilities.StringGetHexHash(s_Body, i__Seed1, i__Seed2, 6)
  End Function

#End Region
#End Region

#Region "Status"
  ''' <summary>
  ''' (Re)Evaluate this licences status
  ''' </summary>
  Friend Property Status As EnumLStatus
    Get
      AssertStatus(False)
      If LBlocked Then
        Status = EnumLStatus.lst_None
      Else
        Status = e__Status
      End If
    End Get
    Set(ByVal value As EnumLStatus)
      e__Status = EnumLStatus.lst_Unknown
      b__LBlocked = False
    End Set
  End Property

  ''' <summary>
  ''' Set current status. No return value, only status
  ''' </summary>
  ''' <param name="b_Force">If true, forces re-set of status (e__Status=enumLStatus.lst_Unknown)</param>
  Private Sub AssertStatus(ByVal b_Force As Boolean)
    'assert status if currently unknown - status stays fixed until reset to UNKNOWN
    Try
      If (b_Force Or e__Status = EnumLStatus.lst_Unknown) Then
        Dim s_Licence As String = LValue
        Dim s_Parts As String()    '#parts to licence; headers=0,1; number=2; checkH=3
        Dim i_Day As Integer = 0
        Dim i_Month As Integer = 0
        Dim i_Year As Integer = 0
        Dim s_FLABlank As String = Utilities.StringCleanFLA("")

        e__Status = EnumLStatus.lst_None
        b__LBlocked = False

        'handle the empty licence
        If s_Licence.Length > 0 Then
          'check lockouts
          If Utilities.StringIsBlocked(s_Licence) Then
            b__LBlocked = True
            s_Licence = s_Licence.Substring("-".Length)
          End If

          e__Status = EnumLStatus.lst_Invalid
          'break parts apart. It is possible there is NO licence (due to lockouts) so have to account for that
          s_Parts = Split(s_Licence, "@")
          If s_Parts.Length = 4 Then                         'dont test value=hash at this time (wastes effort if unknown licence)
            If s_Parts(2).Length = (s__FLA.Length + 9) Then  ' check length 1-6 (MailHash)(10 incl. RL=1 & P=2 & fDDMMYY=6))

              'we have stringed licence header, so firstly test the email, check the FLA and extract the licence level
              s__LMail = s_Parts(0) & "@" & s_Parts(1)
              If FeatureLevelParse(s_Parts(2).Substring(0, 1)) AndAlso                               'licence level
                 ((s_Parts(2).Substring(1, s__FLA.Length) = s__FLA) Or (s__FLA = s_FLABlank)) Then     'if local FLA is INVALIDATED OVERRIDE, ALL FLA are accepted
                s__FLA = s_Parts(2).Substring(1, s_FLABlank.Length)                                   'FLA is SubString(1,9)
                If Integer.TryParse(s_Parts(2).Substring(s__FLA.Length + 1, 2), i__LProductCode) _
                AndAlso Integer.TryParse(s_Parts(2).Substring(s__FLA.Length + 3, 2), i_Year) _
                AndAlso Integer.TryParse(s_Parts(2).Substring(s__FLA.Length + 5, 2), i_Month) _
                AndAlso Integer.TryParse(s_Parts(2).Substring(s__FLA.Length + 7, 2), i_Day) Then              'product code and date
                  d__LDate = D__NoDate
                  If i_Year > 0 And i_Month > 0 And i_Month <= 12 And i_Day > 0 And i_Day <= 31 Then
                    d__LDate = New System.DateTime(i_Year + 2000, i_Month, i_Day)
                  End If

                  If s_Parts(3) = Hash() Then

                    'set status pending/validate date and finally product code
                    e__Status = EnumLStatus.lst_Email
                    If (s__TMail.Trim.Length > 0 And (String.Compare(s__TMail, s__LMail, True) = 0)) _
                      Or Utilities.StringIsGenericEmail(s__LMail) Then
                      e__Status = EnumLStatus.lst_ProductCode
                      'test product code - is this now redundant for normal licencing?
                      If Me.i__LProductCode = 0 _
                        Or Me.TProductCode = 0 _
                        Or ((Me.TProductCode > 0) _
                        And (Me.i__LProductCode = Me.TProductCode)) Then

                        If d__LDate = D__NoDate Then
                          i__DaysLeft = -1
                          e__Status = EnumLStatus.lst_Valid
                        Else
                          i__DaysLeft = DateDiff(DateInterval.Day, Now.Date, d__LDate)
                          e__Status = EnumLStatus.lst_Expired
                          If i__DaysLeft >= 0 Then
                            'In date - licence is valid
                            e__Status = EnumLStatus.lst_Valid
                          End If
                        End If
                      End If
                    End If
                  End If
                End If
              End If
            End If
          End If
        End If

        'clean
        If Not e__Status = EnumLStatus.lst_Valid Then
          e__LFeatureLevel = enumFeatureLevel.flv_Unlicensed
        End If
      End If

    Catch ex As Exception
      e__LFeatureLevel = enumFeatureLevel.flv_Unlicensed
      e__Status = EnumLStatus.lst_Invalid
    End Try
  End Sub

  ''' <summary>
  ''' Convert the License feature level from stringified text
  ''' </summary>
  ''' <param name="s_Level"></param>
  ''' <returns></returns>
  Private Function FeatureLevelParse(ByVal s_Level As String) As Boolean
    FeatureLevelParse = False
    e__LFeatureLevel = enumFeatureLevel.flv_Unlicensed
    s_Level = s_Level.Trim.ToLower
    If s_Level.Length > 0 Then
      Try
        e__LFeatureLevel = CType(Convert.ToInt32(s_Level, 16), enumFeatureLevel)
        FeatureLevelParse = (Not e__LFeatureLevel = enumFeatureLevel.flv_Unlicensed)
      Catch ex As Exception
        e__LFeatureLevel = enumFeatureLevel.flv_Unlicensed
      End Try
    End If
  End Function

  ''' <summary>
  ''' Return the status as a string, for humans
  ''' </summary>
  Friend ReadOnly Property StatusAsString As String
    Get
      Select Case Status
        Case EnumLStatus.lst_None
          Return My.Resources.AppStudio.T_Licenceform_NoLicence
        Case EnumLStatus.lst_Invalid
          Return My.Resources.AppStudio.T_LicenceForm_InvalidLicence
        Case EnumLStatus.lst_Expired
          Return String.Format(My.Resources.AppStudio.T_LicenceForm_ExpiredLicence, LDate.ToShortDateString())
        Case EnumLStatus.lst_ProductCode
          Return String.Format(My.Resources.AppStudio.T_LicenceForm_IncorrectProduct, LProductCode.ToString())
        Case EnumLStatus.lst_Email
          Return My.Resources.AppStudio.T_LicenceForm_BadEmail
        Case EnumLStatus.lst_Valid
          If [Date].Compare(LDate, D__NoDate) = 0 Then
            Return String.Format(My.Resources.AppStudio.T_LicenceForm_ValidOpen, LFeatureLevelAsString(True))
          Else
            Return String.Format(My.Resources.AppStudio.T_LicenceForm_ValidDated, LFeatureLevelAsString(True), LDate.ToShortDateString())
          End If
        Case Else
          Return "Unknown"
      End Select
    End Get
  End Property

#End Region

End Class

