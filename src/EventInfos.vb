''' <summary>
''' Keeps a list of events registered by apps and decides which of them are active, with events
''' de-duplicated by a hash built from their description. Register marks manual and app lifecycle
''' events active in every case, while any other event is active only when no entry with its hash is
''' already registered. Unregister removes an entry and, if that entry was active, activates the
''' first remaining inactive entry with the same hash. EventIsActive also consults a bit mask of
''' ignored event types, which the AddIgnoredType, RemoveIgnoredType and ResetIgnoredTypes methods
''' edit. All lookups go through EventInfoFind, which returns the first match in registration order.
''' </summary>
Friend Class EventInfos
    Implements IDisposable
    Private o__EventInfos As List(Of EventInfo)
    Private e__IgnoredTypes As Commons.EnumEventType = Commons.EnumEventType.evt_None
    Private b_DisposedValue As Boolean

    Friend Sub New()
        o__EventInfos = New List(Of EventInfo)
    End Sub

    Friend Function HasIgnoredType(e_EventType As Commons.EnumEventType) As Boolean
        ' Returns True only when every bit of e_EventType is set in the mask. For example, with
        ' the mask set to A Or B, asking for A gives True but asking for A Or C gives False.
        Return (e__IgnoredTypes And e_EventType) = e_EventType
    End Function

    Friend Sub AddIgnoredType(e_EventType As Commons.EnumEventType)
        e__IgnoredTypes = e__IgnoredTypes Or e_EventType
    End Sub

    Friend Sub RemoveIgnoredType(e_EventType As Commons.EnumEventType)
        e__IgnoredTypes = e__IgnoredTypes And Not e_EventType
    End Sub

    Friend Sub ResetIgnoredTypes()
        e__IgnoredTypes = Commons.EnumEventType.evt_None
    End Sub

    Friend Function EventIsActive(o_App As App, o_AppEvent As AppEvent) As Boolean
        Dim b_Return As Boolean = False
        Dim o_EventInfo As EventInfo = Nothing

        ' only active are considered
        If Not HasIgnoredType(o_AppEvent.EventType) AndAlso EventInfoFind(o_EventInfo, o_App, o_AppEvent) Then
            b_Return = o_EventInfo.IsActive
            o_EventInfo = Nothing
        End If

        Return b_Return
    End Function

    Friend Sub Register(o_App As App, o_AppEvent As AppEvent)
        Dim o_EventInfo As EventInfo

        o_EventInfo = New EventInfo(o_App, o_AppEvent)
        Dim o_EventInfoCheck As EventInfo = Nothing

        Select Case o_AppEvent.EventType
            Case Commons.EnumEventType.evt_Manual, Commons.EnumEventType.evt_AppInstalled,
                 Commons.EnumEventType.evt_AppLoad, Commons.EnumEventType.evt_AppUnload,
                 Commons.EnumEventType.evt_AppEnable, Commons.EnumEventType.evt_AppDisable
                ' manual and aplication events are always active
                o_EventInfo.IsActive = True

            Case Else
                ' events are active only once per hash
                o_EventInfo.IsActive = Not EventInfoFind(o_EventInfoCheck, Nothing, Nothing, o_EventInfo.Hash)
        End Select

        o__EventInfos.Add(o_EventInfo)

        o_EventInfo = Nothing
        o_EventInfoCheck = Nothing
    End Sub

    Friend Sub Unregister(o_App As App, o_AppEvent As AppEvent)
        Dim o_EventInfo As EventInfo
        Dim o_LastEventInfo As EventInfo = Nothing

        o_EventInfo = New EventInfo(o_App, o_AppEvent)

        If EventInfoFind(o_LastEventInfo, o_App, o_AppEvent) Then
            ' active event is removed from the list
            Dim b_WasActive As Boolean = o_LastEventInfo.IsActive

            o__EventInfos.Remove(o_LastEventInfo)

            ' last vent with same hash is now active 
            If b_WasActive AndAlso EventInfoFind(o_LastEventInfo, Nothing, Nothing, o_EventInfo.Hash, TriState.False) Then
                o_LastEventInfo.IsActive = True
            End If
        End If

        o_EventInfo = Nothing
        o_LastEventInfo = Nothing
    End Sub

    ''' <summary>
    ''' Each criterion left at its default (Nothing, an empty hash or UseDefault) matches every
    ''' item. The other criteria must all hold. o_EventInfo is set to Nothing first, so it stays
    ''' Nothing when nothing matches.
    ''' </summary>
    Private Function EventInfoFind(ByRef o_EventInfo As EventInfo,
                                   Optional o_App As App = Nothing,
                                   Optional o_AppEvent As AppEvent = Nothing,
                                   Optional s_Hash As String = "",
                                   Optional b_IsActive As TriState = TriState.UseDefault) As Boolean

        o_EventInfo = Nothing
        For Each o_Item As EventInfo In o__EventInfos
            If (o_App Is Nothing Or o_Item.App Is o_App) _
               AndAlso (o_AppEvent Is Nothing Or o_Item.AppEvent Is o_AppEvent) _
               AndAlso (String.IsNullOrEmpty(s_Hash) Or o_Item.Hash = s_Hash) _
               AndAlso (b_IsActive = TriState.UseDefault _
                        Or (Not b_IsActive = TriState.UseDefault And o_Item.IsActive = Utilities.TriStateToBoolean(b_IsActive))) Then
                o_EventInfo = o_Item
                Exit For
            End If
        Next

        Return Not o_EventInfo Is Nothing

    End Function

    Friend Function Dump(s_Indent As String) As String
        Dim s_Return As String

        s_Return = "EventInfos registry"
        With Me
            Dim s_Temp As String = String.Empty
            Dim i_Count As Integer = 0

            For Each o_EventInfo As EventInfo In .o__EventInfos
                If o_EventInfo.IsActive Then
                    ' Output is a header line, then an active count with one indented line per
                    ' active event, then an inactive count with one indented line per inactive
                    ' event.
                    s_Temp &= String.Format("{0}{1}{2}", vbCrLf, s_Indent & "  ", o_EventInfo.Dump)
                    i_Count += 1
                End If
            Next
            s_Return &= String.Format("{0}{1}{2} Active event(s){3}", vbCrLf, s_Indent, i_Count.ToString, s_Temp)

            s_Temp = String.Empty
            i_Count = 0

            For Each o_EventInfo As EventInfo In .o__EventInfos
                If Not o_EventInfo.IsActive Then
                    s_Temp &= String.Format("{0}{1}{2}", vbCrLf, s_Indent & "  ", o_EventInfo.Dump)
                    i_Count += 1
                End If
            Next
            s_Return &= String.Format("{0}{1}{2} Inactive duplicated event(s){3}", vbCrLf, s_Indent, i_Count.ToString, s_Temp)
        End With

        Return s_Return
    End Function

    Protected Overridable Sub Dispose(ByVal b_Disposing As Boolean)
        If Not b_DisposedValue Then
            If b_Disposing Then
                o__EventInfos.Clear()
                o__EventInfos = Nothing
            End If
        End If
        b_DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

Friend Class EventInfo
    Implements IDisposable
    Private o__App As App
    Private o__AppEvent As AppEvent
    Private s__Text As String = String.Empty
    Private b__IsActive As Boolean = False
    Private s__Hash As String = String.Empty
    Private b_DisposedValue As Boolean

    Friend Sub New(o_App As App, o_AppEvent As AppEvent)
        o__App = o_App
        o__AppEvent = o_AppEvent
    End Sub

    Friend ReadOnly Property App As App
        Get
            Return o__App
        End Get
    End Property

    Friend ReadOnly Property AppEvent As AppEvent
        Get
            Return o__AppEvent
        End Get
    End Property

    Friend Property IsActive As Boolean
        Get
            Return b__IsActive
        End Get
        Set(b_Value As Boolean)
            b__IsActive = b_Value
        End Set
    End Property

    ''' <summary>
    ''' The hash is the event description with all spaces removed, in lower case, so "On Map Open"
    ''' becomes "onmapopen". It is computed on first use and cached, so a later change to the
    ''' description does not change it.
    ''' </summary>
    Friend ReadOnly Property Hash As String
        Get
            If String.IsNullOrEmpty(s__Hash) Then
                s__Hash = Me.AppEvent.Description.Replace(" ", "").ToLower
            End If
            Return s__Hash
        End Get
    End Property

    Friend Function Dump() As String
        Return String.Format("App:{0}; {1}",
                            Me.App.CaptionResolved,
                             Me.AppEvent.Description)

    End Function

    Protected Overridable Sub Dispose(ByVal b_Disposing As Boolean)
        If Not Me.b_DisposedValue Then
            If b_Disposing Then
                Me.o__App = Nothing
                Me.o__AppEvent = Nothing
            End If
        End If
        Me.b_DisposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose method above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
