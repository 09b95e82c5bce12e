Imports System.Windows.Forms

''' <summary>J8: the session log.</summary>
Public Class SessionLogTests

    ''' <summary>Starts a new user with session logging at level 2 and the apps folder's files written (an app, old logs), and answers the start warning.</summary>
    Private Shared Function LoggingHost(answer As String, Optional oldLogs As Integer = 0, Optional app As String = "") As Host
        Host.Answer = Function(f)
                          Dim b As Button = f.Controls.OfType(Of Button)().FirstOrDefault(Function(x) x.Text = answer)
                          b?.PerformClick()
                          Return b IsNot Nothing
                      End Function
        Return New Host(prepare:=Sub(f)
                                     Host.Run(Sub()
                                                  AppStudio.My.Settings.LoggingLevel = 2
                                                  AppStudio.My.Settings.LoggingHistory = 2
                                              End Sub)
                                     Directory.CreateDirectory(f)
                                     If app <> "" Then Host.WriteApp(f, "Ev", app)
                                     For i As Integer = 1 To oldLogs
                                         Dim old As String = Path.Combine(f, $"AppStudio 20-01-0{i} 10-00-00.log")
                                         File.WriteAllText(old, "old")
                                         File.SetLastWriteTime(old, New Date(2020, 1, i))
                                     Next
                                 End Sub)
    End Function

    <Fact>
    Public Sub J8_LogIsWrittenInTheAppsFolderKeptHistoryDeepAndNamedByItsToken()
        Dim log As String
        Using h As Host = LoggingHost("OK", oldLogs:=3, app:=EventTests.Evt("AppLoad"))
            log = EventTests.Token("addin.sessionlog", "")
            Assert.Equal(h.AppsFolder, Path.GetDirectoryName(log))
            Assert.Equal({log, Path.Combine(h.AppsFolder, "AppStudio 20-01-03 10-00-00.log")},
                         Directory.GetFiles(h.AppsFolder, "AppStudio *.log").OrderByDescending(Function(x) File.GetLastWriteTime(x)).ToArray())
        End Using
        Assert.Contains("Begin: Reload base app", File.ReadAllText(log))
        ' the AppLoad event, logged at level 3, ends itself and not the base app's reload
        Assert.DoesNotContain("End  : Reload base app (", File.ReadAllText(log))
        Assert.Contains("End  : Reload base app", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub J8_CancelAtTheStartWarningTurnsLoggingOffAtOnce()
        Dim log As String
        Using h As Host = LoggingHost("Cancel")
            Assert.Equal(0, AppStudio.My.Settings.LoggingLevel)
            Assert.False(Host.Run(Function() New AppStudio.Connect().HasToken("addin.sessionlog")))
            log = Directory.GetFiles(h.AppsFolder, "AppStudio *.log").Single()
        End Using
        Assert.DoesNotContain("Reload base app", File.ReadAllText(log))
    End Sub
End Class
