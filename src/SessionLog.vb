Imports System.IO

''' <summary>Levels passed to SessionLog.Push by procedure tracing.</summary>
Friend Enum EnumDebugLevels
    dbg_ProcedureCall = 4
End Enum

''' <summary>
''' Indented begin/end log over a Logging.Log of its own. Nothing is written unless the logging
''' level from settings is above zero.
''' </summary>
Class SessionLog
    Implements IDisposable

    Private Const T_TimestampFormat = "HH:mm:ss.fff"

    ' ----------------------------------------------------------------------------------------------
    Friend Sub New()
        Reset()
    End Sub

    Friend Sub Reset()
        If Not (Me.o__ApplicationLog Is Nothing) Then
            Me.o__ApplicationLog.DefaultFileLogWriter.Flush()
            Me.o__ApplicationLog.DefaultFileLogWriter.Close()
            ' Dropping the log makes the next access configure it again, under a new time-stamped
            ' file name.
            Me.o__ApplicationLog = Nothing
        End If

        Me.i__Level = -1                                ' From settings. determines the number of open state messages allowed in the log
                                                        ' This prevents premature initialisation of my Settings clas by an initial call to the Debug log
        If Not (Me.o__LevelStack Is Nothing) Then
            Me.o__LevelStack.Clear()
        End If
        If Not (Me.o__MessageStack Is Nothing) Then
            Me.o__MessageStack.Clear()
        End If

        Me.i__Indent = 0                                ' Number of 2-space indents
    End Sub   ' Reset Session Log

    Friend Sub SignOn()
        ' Level is cached; Reset drops it, so the saved 0 turns logging off at once. The line
        ' written here still reaches the log.
        If Me.Level > 0 Then
            If MessageBox($"WARNING{vbNewLine}{vbNewLine}Level {CStr(Me.Level)} session logging is active at:{vbNewLine}{vbNewLine}{Me.Filename}{vbNewLine}{vbNewLine}Click OK to continue or click Cancel to turn off session logging", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, "") = MsgBoxResult.Cancel Then
                Me.Write(1, "Logging turned off at MindManager start-up")
                My.Settings.LoggingLevel = 0
                My.Settings.Save()
                Me.Reset()
            End If
        End If
    End Sub

    ' ----------------------------------------------------------------------------------------------
    Private o__ApplicationLog As Logging.Log
    Private ReadOnly Property ApplicationLog As Logging.Log
        Get
            If o__ApplicationLog Is Nothing Then
                ' This must stay before the Write below. That Write reads ApplicationLog again and
                ' gets this instance back instead of configuring it a second time.
                ' A log of its own: under Mono the shared My.Application.Log keeps writing its first
                ' file, so a reset (or a new connection) would not start the new one.
                o__ApplicationLog = New Logging.Log
                With o__ApplicationLog.DefaultFileLogWriter
                    .Append = True      ' Want to keep adding to the one file
                    ' Each entry reaches the file as soon as it is written.
                    .AutoFlush = True
                    .Location = Logging.LogFileLocation.Custom
                    .CustomLocation = o__CommonAppInfos.AppsFolder
                    ' A new user's default apps folder does not exist yet; the log is written into it.
                    o__CommonAppInfos.AssertAppsFolder()

                    ' The start time, down to the second, in the name gives each configured log
                    ' its own file.
                    .BaseFileName = $"{My.Resources.T_BaseAppNameShort} {Format(Now, "yy-MM-dd HH-mm-ss")}"
                    If Me.Level > 0 Then
                        Me.Write(1, $"=========== Level {Me.Level.ToString} session logging started {Now.ToString} ==============")
                        FileDeletePreviousBuilds(.CustomLocation, $"{My.Resources.T_BaseAppNameShort} *.log", My.Settings.LoggingHistory)
                    End If

                End With
            End If
            Return o__ApplicationLog
        End Get
    End Property

    ' ----------------------------------------------------------------------------------------------
    Friend ReadOnly Property IsActive As Boolean
        Get
            Return (Me.Level > 0)
        End Get
    End Property

    ' ----------------------------------------------------------------------------------------------
    Private i__Level As Integer = -1                            ' -1 means not set yet, zero allows logging to start
    Private ReadOnly Property Level As Integer
        Get
            ' Reset sets -1 again, so the next read picks up the current setting.
            If Me.i__Level < 0 Then
                Me.i__Level = My.Settings.LoggingLevel           ' Do not inline this to the constructor, as creating the settings object accesses the log, leading to an infinite loop
            End If
            Return Me.i__Level
        End Get
    End Property


    ' ----------------------------------------------------------------------------------------------
    ' Return the full path of the log file
    Friend ReadOnly Property Filename As String
        Get
            ' Reading this configures the log on first use, which writes the start-up line when
            ' logging is active.
            Return Me.ApplicationLog.DefaultFileLogWriter.FullLogFileName
        End Get
    End Property


    ' ----------------------------------------------------------------------------------------------
    Private o__MessageStack As New Stack(Of String)  ' Want to know what was happening just before we were here
    Private o__LevelStack As New Stack(Of Integer)  ' Want to know how deep we were
    Private i__Indent As Integer = 0                            ' Number of 2-space indents        
    Friend Sub Push(i_Level As Integer, s_Text As String)
        ' 0 means no logging, and disables Pop also (see Pop)
        ' Pass in the constants to make this easy to change if you forget a pop or accidentally add two (in different levels)

        If Me.Level > 0 Then
            ' Every entry is pushed, so that its Pop takes it and not the enclosing one. Entries
            ' above the current level write nothing and leave the indent unchanged.
            Me.o__LevelStack.Push(i_Level)
            Me.o__MessageStack.Push(s_Text)
            If Me.Level >= i_Level Then
                Try
                    Me.ApplicationLog.WriteEntry($"[{Now.ToString(T_TimestampFormat)}] {Indent()}Begin: {s_Text}")
                Catch ex As Exception
                    ' Write failures are reported through ErrorFormShow and are not rethrown to
                    ' the caller.
                    ErrorFormShow(Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, False)
                End Try
                ' The indent grows after the Begin line, so nested entries sit one step in while
                ' Begin stays at the outer depth.
                Me.i__Indent += 1
            End If
        End If
    End Sub

    ' ----------------------------------------------------------------------------------------------
    Friend Sub Pop(Optional s_Comment As String = "")
        ' Print an end-of-function message

        If Me.Level > 0 Then
            ' Pop takes the most recently pushed entry and has no level of its own. On an empty
            ' stack it does nothing.
            If (Me.o__LevelStack.Count > 0) Then
                Dim i_Level = Me.o__LevelStack.Pop()
                Dim s_Text As String = Me.o__MessageStack.Pop()
                If Me.Level >= i_Level Then
                    If Me.i__Indent > 0 Then
                        ' Decremented before writing so the End line sits at the same depth as its
                        ' Begin, and never below zero.
                        Me.i__Indent -= 1
                    End If
                    Try
                        s_Comment = s_Comment.Trim()
                        If Not String.IsNullOrEmpty(s_Comment) Then
                            s_Comment = $" ({s_Comment})"
                        End If
                        Me.ApplicationLog.WriteEntry($"[{Now.ToString(T_TimestampFormat)}] {Indent()}End  : {s_Text}{s_Comment}")
                    Catch ex As Exception
                        ErrorFormShow(Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, False)
                    End Try
                End If
            End If
        End If
    End Sub

    ' ----------------------------------------------------------------------------------------------
    Friend Sub Write(i_Level As Integer, s_Text As String)

        If Me.Level > 0 Then
            If Me.Level >= i_Level Then
                Try
                    Me.ApplicationLog.WriteEntry($"[{Now.ToString(T_TimestampFormat)}] {Indent()}{s_Text}")
                Catch ex As Exception
                    ErrorFormShow(Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, False)
                End Try
            End If
        End If

    End Sub

    ' ----------------------------------------------------------------------------------------------
    Friend Sub WriteException(o_SourceEx As Exception, Optional s_Text As String = "")
        ' Exceptions are written as Critical whenever logging is active, with no level filter.
        If Me.Level > 0 Then
            Try
                Me.ApplicationLog.WriteException(o_SourceEx, TraceEventType.Critical, s_Text)
            Catch ex As Exception
                ErrorFormShow(Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, False)
            End Try
        End If
    End Sub

    ' ----------------------------------------------------------------------------------------------
    Private Function Indent() As String
        ' Two spaces per level, so indent 3 gives six spaces.
        Return StrDup(Me.i__Indent * 2, " ")
    End Function

#Region "IDisposable Support"

    Private b_DisposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(b_Disposing As Boolean)
        If Not Me.b_DisposedValue Then
            If b_Disposing Then
                ' Reset flushes and closes the file writer before the stacks are released.
                Me.Reset()
                Me.o__ApplicationLog = Nothing
                If Not (Me.o__LevelStack Is Nothing) Then
                    Me.o__LevelStack.Clear()
                    Me.o__LevelStack = Nothing
                End If
                If Not (o__MessageStack Is Nothing) Then
                    Me.o__MessageStack.Clear()
                    Me.o__MessageStack = Nothing
                End If
            End If
        End If
        Me.b_DisposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(bool disposing) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
