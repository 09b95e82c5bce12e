Class PeriodicTimers

    Friend Enum enumPeriodicTimers As Integer
        tmr_30Seconds = 0
        tmr_1Minute = 1
        tmr_2Minutes = 2
        tmr_5Minutes = 3
        tmr_10Minutes = 4
    End Enum

    Private i__Timers(4) As Long
    Private i__Posted(4) As Long
    ''' <summary>
    ''' Divisors in 30-second steps, indexed by enumPeriodicTimers: 1, 2, 4, 10 and 20 give 30
    ''' seconds and 1, 2, 5 and 10 minutes.
    ''' </summary>
    Private i__Divisors() As Long = {1, 2, 4, 10, 20}
    ' 1 tick = 100 nanoseconds
    Private i__HalfMinutesBase As Long = ((Date.Now.Ticks) / 300000000) ' Nbr of 30-second intervals since 1/1/0001
    Private i__HalfMinutesSession As Long = 0

    Private b__Enabled As Boolean = False

    Friend Property Enabled As Boolean
        Get
            Return b__Enabled
        End Get

        Set(value As Boolean)
            ' The new state comes from the PeriodicEvents setting and, when o__BaseApp exists,
            ' from its HasPeriodicEvents flag.
            Dim b_NewEnabled As Boolean = My.Settings.PeriodicEvents
            If Not (o__BaseApp Is Nothing) Then
                b_NewEnabled = b_NewEnabled And o__BaseApp.HasPeriodicEvents
            End If

            If Not b__Enabled And b_NewEnabled Then         ' Enabling timers from a Disabled state
                ' Must do this AFTER an enforced (manual) OR periodic disable (same thing); it might be just a simple period expired, but must always do it
                For i = 0 To 4
                    i__Timers(i) = 0                        ' Reset all counters and posted values
                    i__Posted(i) = 0
                Next
                i__HalfMinutesBase = HalfMinutesNow()
                ' Session starts equal to the base, unlike the small elapsed count Maintain
                ' computes, so the first Maintain after enabling rewrites the counters.
                i__HalfMinutesSession = i__HalfMinutesBase
            End If

            b__Enabled = b_NewEnabled
        End Set
    End Property

    Private Function HalfMinutesNow() As Long
        Return ((Date.Now.Ticks) / 300000000) ' Nbr of 30-second intervals since 1/1/0001
    End Function

    Friend Sub Maintain()
        ' Call this to keep the timers up to date
        ' Must be called on the top of the message loops, before changing data and/or settings

        If Enabled Then
            ' Maintain timed events if any are scheduled
            If b__StartupComplete = TriState.True Then
                ' After 7 elapsed half-minutes the counters become 7, 3, 1, 0, 0.
                Dim l_HalfMinutes As Long = HalfMinutesNow() - i__HalfMinutesBase
                If l_HalfMinutes <> i__HalfMinutesSession Then
                    ' Each of the dates/times has its own divisor, and hence periodicity
                    i__HalfMinutesSession = l_HalfMinutes
                    For i = 0 To i__Timers.Length - 1
                        i__Timers(i) = Math.Floor(i__HalfMinutesSession / i__Divisors(i))
                    Next
                End If
            End If
            ' Otherwise SignOn takes care of it
        End If

    End Sub

    Default Friend ReadOnly Property TimerHasElapsed(e_PeriodTimer As enumPeriodicTimers) As Boolean
        Get
            Dim b_TimerHasElapsed As Boolean = False
            Dim j As Integer = e_PeriodTimer

            If Enabled Then
                ' Each True read posts one period, so missed periods are reported one read at a
                ' time: counter 3 with posted 0 gives three True reads.
                If (i__Timers(j) > i__Posted(j)) Then
                    i__Posted(j) += 1          ' Just remember that this event has been posted
                    b_TimerHasElapsed = True
                End If
            End If

            Return b_TimerHasElapsed

        End Get
    End Property

End Class ' PeriodicTimers
