Option Explicit On
Option Strict On
Option Infer Off

Imports System.IO

''' <summary>
''' Captions are loaded once and kept in memory. The text file takes precedence over
''' My.Settings.DisabledAppList.
''' </summary>
Friend Class DisabledApps
    Implements IDisposable

    ' Class for loading/saving and managing disabled app captions in a text file in the Apps folder.
    Private Const T_DisabledAppsFile As String = "Disabled Apps.txt"

    Private s__MyAppsFolder As String = String.Empty
    Private o__MyAppInfos As AppInfos = Nothing
    Private o__AppList As Collections.Specialized.StringCollection = Nothing
    Private b__IsDirty As Boolean = False
    Private b__LoadFailed As Boolean = False


    Friend Sub New(ByVal o_MyAppInfos As AppInfos, ByVal s_AppsFolder As String)
        ' Sets the AppsFolder path in the class.
        MyBase.New()

        Me.s__MyAppsFolder = s_AppsFolder
        Me.o__MyAppInfos = o_MyAppInfos

        Me.o__AppList = Nothing

    End Sub


    Friend ReadOnly Property Count As Integer
        Get
            Return Me.AppList.Count
        End Get
    End Property


    Friend ReadOnly Property AppList As Collections.Specialized.StringCollection
        Get

            ' Lines are trimmed, and blank lines are skipped. Duplicates are dropped,
            ' comparing case-sensitively, so "Sales" and "sales" both stay.
            If Me.o__AppList Is Nothing Then
                ' Read the disabled app captions into the StringCollection from the import file.
                ' The property is then loaded only for the first time for each menu run when needed.

                Dim s_File As String = String.Empty
                Dim s_AppCaption As String

                ' Instantiate the list. If no file is found, the collection will stay empty.
                Me.o__AppList = New Collections.Specialized.StringCollection

                ' Any read error leaves an empty list, and no message is shown.
                Try
                    s_File = System.IO.Path.Combine(Me.s__MyAppsFolder, T_DisabledAppsFile)
                    If System.IO.File.Exists(s_File) Then

                        For Each s_AppCaption In File.ReadAllLines(s_File)
                            ' Deletes all leading and trailing blanks.
                            s_AppCaption = s_AppCaption.Trim()
                            If Not String.IsNullOrEmpty(s_AppCaption) Then
                                If Not Me.o__AppList.Contains(s_AppCaption) Then
                                    ' Add the single caption to the list.
                                    Me.o__AppList.Add(s_AppCaption)
                                End If
                            End If
                        Next
                        ' File and settings are mutually exlusively used. If a file is loaded first, the settings will removed if any.
                        If My.Settings.DisabledAppList IsNot Nothing Then My.Settings.DisabledAppList.Clear()

                    Else
                        ' If no file exist, use the settings list.
                        Me.o__AppList = My.Settings.DisabledAppList
                        If Me.o__AppList Is Nothing Then
                            Me.o__AppList = New Collections.Specialized.StringCollection
                        End If
                    End If

                Catch exError As Exception
                    Me.o__AppList = New Collections.Specialized.StringCollection
                    Me.b__LoadFailed = True
                End Try

                ' A freshly loaded list counts as unchanged, so Save writes nothing until
                ' Update or Validate changes it.
                Me.b__IsDirty = False
            End If

            Return Me.o__AppList
        End Get
    End Property


    Friend Function ContainsApp(ByVal s_AppCaption As String) As Boolean

        Return Me.AppList.Contains(s_AppCaption)
    End Function


    ''' <summary>
    ''' Marks the list dirty only on an actual change. Nothing is written until Save.
    ''' </summary>
    Friend Sub Update(ByVal s_AppCaption As String, ByVal b_Disable As Boolean)
        ' Add or remove the app caption from the list.

        If b_Disable Then
            ' Disable the app.
            If Not Me.AppList.Contains(s_AppCaption) Then
                Me.AppList.Add(s_AppCaption)
                Me.b__IsDirty = True
            End If
        Else
            ' Enable the app (meaning the removal of the app caption from the list).
            If Me.AppList.Contains(s_AppCaption) Then
                Me.AppList.Remove(s_AppCaption)
                Me.b__IsDirty = True
            End If
        End If
    End Sub


    Friend Sub Validate()
        ' Removes disabled captions from the DisabledApps list if the app is not in any of the AppsInfos.

        Dim s_AppCaption As String
        Dim b_IsValidated As Boolean = True

        ' A removal inside For Each invalidates the enumerator, so each removal restarts the
        ' scan. The pass ends when a full scan removes nothing. The list is not saved here.
        While b_IsValidated
            b_IsValidated = False

            For Each s_AppCaption In Me.AppList
                If Not Me.o__MyAppInfos.HasItemByCaption(s_AppCaption) Then
                    ' App caption not found.
                    Me.AppList.Remove(s_AppCaption)
                    Me.b__IsDirty = True
                    b_IsValidated = True
                    Exit For
                End If
            Next

        End While
    End Sub


    ''' <summary>
    ''' The target folder comes from Commons.o__CommonAppInfos, not from the folder given to the
    ''' constructor.
    ''' </summary>
    Friend Sub Save()
        ' Saves the list of disabled app captions in "Disabled Apps.txt" in the AppsFolder.

        Dim s_FileName As String = String.Empty

        ' A list that was never loaded has nothing to save.
        If Me.o__AppList IsNot Nothing Then
            If Me.b__IsDirty AndAlso Not Me.b__LoadFailed Then
                ' Save only if the collection has changed and the existing file could be read.

                s_FileName = System.IO.Path.Combine(Commons.o__CommonAppInfos.AppsFolder, T_DisabledAppsFile)

                Try
                    ' The old file is deleted first. If deleting fails, the exception is
                    ' caught and nothing is written.
                    If File.Exists(s_FileName) Then File.Delete(s_FileName)
                    If Not File.Exists(s_FileName) Then

                        Dim aList() As String
                        ' An empty list leaves no file. WriteAllLines rejects Nothing, the
                        ' exception is caught, and the next load reads the settings list.
                        If Me.AppList.Count = 0 Then
                            aList = Nothing
                        Else
                            ReDim aList(Me.AppList.Count - 1)
                            Me.AppList.CopyTo(aList, 0)
                        End If

                        ' Write the file.
                        System.IO.File.WriteAllLines(s_FileName, aList)
                    End If

                Catch exError As Exception
                    ' The settings list will be used because no file exists.
                End Try

                ' Reset even when writing failed, so a failed save is not retried.
                Me.b__IsDirty = False
            End If
        End If

    End Sub


    ''' <summary>
    ''' Layout: a line of 32 "=", the path, the file lines, and 32 "=" again. A missing file
    ''' shows "File not found". A read error shows the message and an empty body.
    ''' </summary>
    Friend Function DumpFile() As String
        Dim aLines() As String = {"File not found"}
        Dim s_FilePath As String = String.Empty

        Try
            s_FilePath = Path.Combine(Me.o__MyAppInfos.AppsFolder, T_DisabledAppsFile)
            If File.Exists(s_FilePath) Then aLines = File.ReadAllLines(s_FilePath)

        Catch exError As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod().Name, "Exception", exError, InfoForm.EnumInfoFormType.ift_Error, True)
            aLines = {""}
        End Try

        ' Add a title line.
        Return String.Format("{1}{0}{2}{0}{3}{0}{1}", vbCrLf, StrDup(32, "="), s_FilePath, String.Join(vbCrLf, aLines))
    End Function


#Region "Objects Interface"

#Region "IDisposable Support"
    Private b_DisposedValue As Boolean ' To detect redundant calls.

    ' Protected critical Dispose method.
    Protected Overridable Sub Dispose(ByVal b_Disposing As Boolean)
        If Not Me.b_DisposedValue Then
            If b_Disposing Then
                ' Dispose managed state (managed objects).
                Me.o__AppList = Nothing
                Me.o__MyAppInfos = Nothing
            End If
        End If
        Me.b_DisposedValue = True
    End Sub

    ' This object is not finalized.
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
