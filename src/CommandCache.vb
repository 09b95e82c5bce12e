' Caches MindManager interop Command objects by name and tracks which ones were requested during
' the current session. GetCommand returns a cached command or, when asked to create on demand,
' adds it to MindManager under the AppStudio.26.Connect add-in and caches it marked active.
' SessionReset clears those marks and ActiveSessionList reports the marked names. GetRegistryNames
' lists the command names stored for the add-in in the current user's registry. Dispose empties
' the cache, after which the other members cannot be used.
Imports Microsoft.Win32

Friend Class CommandCache
    Implements IDisposable

    Private b_DisposedValue As Boolean
    ''' <summary>
    ''' Keys use the dictionary's default comparer, so names are case-sensitive. Dispose sets this
    ''' to Nothing.
    ''' </summary>
    Private o__CommandItems As Dictionary(Of String, CommandItem)

    Friend Sub New()
        MyBase.New()
        o__CommandItems = New Dictionary(Of String, CommandItem)
    End Sub

    Friend Function HasCommand(ByVal s_CommandName As String) As Boolean
        Return o__CommandItems.ContainsKey(s_CommandName)
    End Function

    ''' <summary>
    ''' With b_CreateOnDemand False this only looks up: an unknown name returns Nothing, and a
    ''' cached command is returned without being marked active. With it True, a cached command is
    ''' marked active, and an unknown one is created, cached and marked active. Any exception shows
    ''' the error form and returns Nothing.
    ''' </summary>
    Friend Function GetCommand(ByVal s_CommandName As String, ByVal b_CreateOnDemand As Boolean) As Mindjet.MindManager.Interop.Command
        Dim o_CommandItem As CommandItem = Nothing
        GetCommand = Nothing
        Try
            If HasCommand(s_CommandName) Then
                ' Command already exists, just return it
                o_CommandItem = o__CommandItems.Item(s_CommandName)
                GetCommand = o_CommandItem.MMCommand
                If b_CreateOnDemand Then
                    o_CommandItem.ActiveInSession = True
                End If
            Else
                If b_CreateOnDemand Then
                    ' Command does not exists,  add it
                    GetCommand = ConnectFunctions.m__MindManager.Commands.Add("AppStudio.26.Connect", s_CommandName)
                    o__CommandItems.Add(s_CommandName, New CommandItem(GetCommand, True))
                End If
            End If
        Catch ex As Exception
            GetCommand = Nothing
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Exception creating command {s_CommandName}", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally
            o_CommandItem = Nothing
        End Try
    End Function

    Friend Sub SessionReset()
        For Each o_CommandItemKeyValue In o__CommandItems
            o_CommandItemKeyValue.Value.ActiveInSession = False
        Next
    End Sub

    ''' <summary>
    ''' Each entry is indented by two spaces and formatted with its caption by
    ''' Utilities.MMCommandWithCaption.
    ''' </summary>
    Friend Function ActiveSessionList() As List(Of String)
        Dim s_List As New List(Of String)
        For Each o_CommandItemKeyValue In o__CommandItems
            If o_CommandItemKeyValue.Value.ActiveInSession Then
                s_List.Add($"  {Utilities.MMCommandWithCaption(o_CommandItemKeyValue.Key)}")
            End If
        Next
        Return s_List
    End Function

    Public Function GetRegistryNames() As List(Of String)
        Dim s_SubKeyNames() As String = {}
        Dim s_CommandList As New List(Of String)
        Try
            ' The path uses the running MindManager major version. If the key is absent,
            ' OpenSubKey returns Nothing and the next call throws, so the error form is shown and
            ' an empty list is returned.
            Using o_Key As RegistryKey = Registry.CurrentUser.OpenSubKey($"SOFTWARE\Mindjet\MindManager\{Utilities.MindManagerVersionMajor()}\User Interface\Custom\{"AppStudio.26.Connect"}\Commands")
                s_SubKeyNames = o_Key.GetSubKeyNames()
            End Using
            For Each s_CommandName As String In s_SubKeyNames
                ' Names also present in the cache get their caption; the rest are listed as
                ' stored, with the same indent.
                If HasCommand(s_CommandName) Then
                    s_CommandList.Add($"  {Utilities.MMCommandWithCaption(s_CommandName)}")
                Else
                    s_CommandList.Add($"  {s_CommandName}")
                End If
            Next
        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally

        End Try
        Return s_CommandList
    End Function

    Protected Overridable Sub Dispose(ByVal b_Disposing As Boolean)
        If Not b_DisposedValue Then
            If b_Disposing Then
                If Not (o__CommandItems Is Nothing) Then
                    For Each o_CommandItemKeyValue In o__CommandItems
                        o_CommandItemKeyValue.Value.Dispose()
                    Next
                    o__CommandItems.Clear()
                    o__CommandItems = Nothing
                End If
            End If
        End If
        b_DisposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

Friend Class CommandItem
    Implements IDisposable

    Friend MMCommand As Mindjet.MindManager.Interop.Command = Nothing
    Friend ActiveInSession As Boolean = False

    Private b_DisposedValue As Boolean
    Friend Sub New(ByVal m_Command As Mindjet.MindManager.Interop.Command, ByVal b_ActiveInSession As Boolean)
        MyBase.New()
        MMCommand = m_Command
        ActiveInSession = b_ActiveInSession
    End Sub

    ''' <summary>
    ''' Only drops the reference to the interop command; nothing here releases the underlying
    ''' object.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal b_Disposing As Boolean)
        If Not b_DisposedValue Then
            If b_Disposing Then
                MMCommand = Nothing
            End If
        End If
        b_DisposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
