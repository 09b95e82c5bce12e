''' <summary>
''' Holds the child Apps of one owning App and answers questions about the whole tree below it. Each
''' child has its own Apps collection, so the caption and folder lookups, the flattened AllItems
''' list and URI validation all recurse depth-first through every level. The child list is created
''' only when Items is first read, so ItemsCount and HasItems report zero without allocating it. Add
''' reuses an App already found anywhere in the tree by caption, and otherwise appends a new child.
''' Dispose disposes every child before dropping the list and the owner reference.
''' </summary>
Friend Class Apps : Implements IDisposable


   '--- the list of Apps
   Private o__Apps As List(Of App) = Nothing


   '--- constructor
   Friend Sub New(ByVal o_ThisApp As App)
      ' The owner is stored here and is later dereferenced by ItemByCaption and ItemByFolder, so
      ' those lookups need it to be set.
      MyBase.New : o__ThisApp = o_ThisApp
   End Sub

   '--- the App this object belongs to
   Private o__ThisApp As App = Nothing
   Friend ReadOnly Property ThisApp As App
      Get
         Return o__ThisApp
      End Get
   End Property


   '--- count of Apps
   Friend ReadOnly Property ItemsCount As Integer
      Get
         Dim i_Ret As Integer = 0
         ' Reads the field rather than Items, so counting never creates the list.
         If o__Apps IsNot Nothing Then i_Ret = o__Apps.Count
         Return i_Ret
      End Get
   End Property


   '--- list of Apps
   Friend ReadOnly Property Items As List(Of App)
      Get
         ' The list is created on first use, and the same instance is returned afterwards, so
         ' callers may add to it directly.
         If Me.o__Apps Is Nothing Then o__Apps = New List(Of App)
         Return Me.o__Apps
      End Get
   End Property


   '--- get all Apps including this one
   Friend Function AllItems() As List(Of App)
      ' The order is pre-order: the owner comes first, then whatever each child's Apps.AllItems
      ' returns, taken child by child in list order.
      Dim o_List As New List(Of App)

      '--- first add this list
      o_List.Add(ThisApp)

      '--- now add nested items from each
      If HasItems Then
         For Each o_Item As App In Items
            For Each o_App As App In o_Item.Apps.AllItems
               o_List.Add(o_App)
            Next
         Next
      End If

      Return o_List
   End Function


   '--- add an App
   Friend Function Add(ByVal s_Caption As String) As App
      Dim o_Item As App
      ' The search covers the owner and the whole subtree, not just direct children, so a caption
      ' used anywhere returns that App and nothing is added. The match ignores case and
      ' surrounding spaces.
      If HasItemByCaption(s_Caption) Then
         o_Item = Me.ItemByCaption(s_Caption)
      Else
         ' The third argument is a 1-based position, so with two existing children the new App
         ' gets 3.
         o_Item = New App(Me.ThisApp, s_Caption, Me.ItemsCount + 1)
         Me.Items.Add(o_Item)
      End If
      Return o_Item
   End Function


   '--- check whether or not we have Apps
   Friend ReadOnly Property HasItems As Boolean
      Get
         Dim b_Return As Boolean = False
         If o__Apps IsNot Nothing Then b_Return = o__Apps.Count > 0
         Return b_Return
      End Get
   End Property


   '--- get an App based on its caption
   Default Friend ReadOnly Property ItemByCaption(ByVal s_Caption As String) As App
      Get
         Dim o_Return As App = Nothing
         ' The caption is trimmed first, and a blank or all-space caption returns Nothing without
         ' searching.
         s_Caption = s_Caption.Trim
         If s_Caption.Length > 0 Then
            If String.Compare(ThisApp.Caption, s_Caption, True) = 0 Then
               o_Return = ThisApp
            Else
               If HasItems Then
                  For i_Index As Integer = 0 To Items.Count - 1
                     ' The third argument True makes the comparison case-insensitive.
                     If String.Compare(Items(i_Index).Caption, s_Caption, True) = 0 Then
                        o_Return = Items(i_Index)
                     Else
                        ' When a child does not match, its whole subtree is searched before the
                        ' next child is tried, so the first depth-first match wins. Exit For then
                        ' stops the loop.
                        o_Return = Items(i_Index).Apps.ItemByCaption(s_Caption)
                     End If
                     If o_Return IsNot Nothing Then Exit For
                  Next
               End If
            End If
         End If
         Return o_Return
      End Get
   End Property
   Friend ReadOnly Property HasItemByCaption(ByVal s_Caption As String) As Boolean
      Get
         Return ItemByCaption(s_Caption) IsNot Nothing
      End Get
   End Property


   '--- get an App based on its folder
   Friend ReadOnly Property ItemByFolder(ByVal s_Folder As String) As App
      Get
         Dim o_Return As App = Nothing
         ' The folder is normalised by FolderCleanName before comparing, and an empty result
         ' returns Nothing.
         s_Folder = FolderCleanName(s_Folder)
         If s_Folder.Length > 0 Then
            If String.Compare(ThisApp.Folder, s_Folder, True) = 0 Then
               o_Return = ThisApp
            Else
               If HasItems Then
                  For i_Index As Integer = 0 To Items.Count - 1
                     If String.Compare(Items(i_Index).Folder, s_Folder, True) = 0 Then
                        o_Return = Items(i_Index)
                     Else
                        o_Return = Items(i_Index).Apps.ItemByFolder(s_Folder)
                     End If
                     If o_Return IsNot Nothing Then Exit For
                  Next
               End If
            End If
         End If
         Return o_Return
      End Get
   End Property
   Friend ReadOnly Property HasItemByFolder(ByVal s_Folder As String) As Boolean
      Get
         Return ItemByFolder(s_Folder) IsNot Nothing
      End Get
   End Property


   '--- validate URIs
   Private Structure structButton
      ''' <summary>
      ''' Holds one collected button: its trimmed, lowercased URI, exactly one of the two button
      ''' references, and a readable path used in warning text.
      ''' </summary>
      Public s_URI As String
      Public o_RibbonButton As RibbonButton
      Public o_MenuButton As MenuButton
      Public s_Descriptor As String
   End Structure
   ''' <summary>
   ''' Collects every button that has a URI and no sub-buttons across all Apps, then compares each
   ''' pair. Every later duplicate is marked IsValid = False and reported as a warning, and the
   ''' function returns False if any duplicate exists. s_Errors is not written here.
   ''' </summary>
   Friend Function ValidateURIs(ByRef s_Errors As String, ByRef s_Warnings As String) As Boolean
      Dim a_Ret As New List(Of structButton)
      Dim b_Ret As Boolean = True

      '--- gather all buttons
      For Each o_App As App In AllItems()

         '--- ribbon buttons
         For Each o_RibbonTab As RibbonTab In o_App.RibbonTabs
            For Each o_RibbonGroup As RibbonGroup In o_RibbonTab.RibbonGroups
               For Each o_RibbonButton As RibbonButton In o_RibbonGroup.RibbonButtons
                  ' Only buttons without sub-buttons are collected. A button that has sub-buttons
                  ' has its children visited by the inner loop below.
                  If o_RibbonButton.URI.Length > 0 AndAlso o_RibbonButton.RibbonButtonCount = 0 Then
                     Dim a_New As New structButton
                     a_New.s_URI = o_RibbonButton.URI.Trim.ToLower
                     a_New.o_RibbonButton = o_RibbonButton
                     a_New.o_MenuButton = Nothing
                     a_New.s_Descriptor = String.Format("App ""{0}"" / Tab ""{1}"" / Group ""{2}"" / RibbonButton ""{3}""",
                                                         o_App.Caption, o_RibbonTab.CaptionResolved, o_RibbonGroup.CaptionResolved, o_RibbonButton.CaptionResolved)
                     a_Ret.Add(a_New)
                  End If

                  '--- ribbon menu buttons
                  For Each o_SubButton As RibbonButton In o_RibbonButton.RibbonButtons
                     If o_SubButton.URI.Length > 0 AndAlso o_SubButton.RibbonButtonCount = 0 Then
                        Dim a_New As New structButton
                        a_New.s_URI = o_SubButton.URI.Trim.ToLower
                        a_New.o_RibbonButton = o_SubButton
                        a_New.o_MenuButton = Nothing
                        a_New.s_Descriptor = String.Format("App ""{0}"" / Tab ""{1}"" / Group ""{2}"" / RibbonButton ""{3}""",
                                                            o_App.Caption, o_RibbonTab.CaptionResolved, o_RibbonGroup.CaptionResolved, o_SubButton.CaptionResolved)
                        a_Ret.Add(a_New)
                     End If
                  Next
               Next
            Next
         Next

         '--- menu button
         For Each o_MenuButton As MenuButton In o_App.MenuButtons
            ' Menu buttons are collected after all ribbon buttons of the same App, which matters
            ' because the earlier entry of a duplicate pair is the one kept.
            If o_MenuButton.URI.Trim.Length > 0 AndAlso o_MenuButton.URI.Length > 0 AndAlso o_MenuButton.MenuButtonCount = 0 Then
               Dim a_New As New structButton
               a_New.s_URI = o_MenuButton.URI.Trim.ToLower
               a_New.o_RibbonButton = Nothing
               a_New.o_MenuButton = o_MenuButton
               a_New.s_Descriptor = String.Format("App ""{0}"" / MenuButton ""{1}""", o_App.Caption, o_MenuButton.CaptionResolved)
               a_Ret.Add(a_New)
            End If
         Next
      Next

      '--- looking for repeats
      For i_Index_1 As Integer = 0 To a_Ret.Count - 2
         ' Every pair is compared once, with the later index always second. Only the later entry
         ' is invalidated, so the first in collection order still renders. Example: with equal
         ' URIs at positions 0, 2 and 5, the pairs (0,2), (0,5) and (2,5) give three warnings, and
         ' entries 2 and 5 are marked invalid.
         For i_Index_2 As Integer = i_Index_1 + 1 To a_Ret.Count - 1
            If a_Ret(i_Index_1).s_URI = a_Ret(i_Index_2).s_URI Then
               StringAppendLine(s_Warnings, String.Format("Duplicate URI ""{0}"" found in {1} and {2}; second button not rendered", a_Ret(i_Index_1).s_URI, a_Ret(i_Index_1).s_Descriptor, a_Ret(i_Index_2).s_Descriptor))
               If a_Ret(i_Index_2).o_RibbonButton IsNot Nothing Then
                  a_Ret(i_Index_2).o_RibbonButton.IsValid = False
               ElseIf a_Ret(i_Index_2).o_MenuButton IsNot Nothing Then
                  a_Ret(i_Index_2).o_MenuButton.IsValid = False
               End If
               b_Ret = False
            End If
         Next
      Next

      '--- done
      Return b_Ret
   End Function


   '--- disposing the object
   Private b_DisposedValue As Boolean         ' To detect redundant calls
   ' IDisposable
   Protected Overridable Sub Dispose(ByVal b_Disposing As Boolean)
      ' The flag turns repeated calls into no-ops.
      If Not Me.b_DisposedValue Then
         If b_Disposing Then
            If Me.o__Apps IsNot Nothing Then
               ' Each child is disposed before the list is cleared, so disposal walks the whole
               ' subtree.
               For Each o_Item As App In Me.o__Apps
                  o_Item.Dispose()
               Next
               Me.o__Apps.Clear()
               Me.o__Apps = Nothing
            End If
            Me.o__ThisApp = Nothing
         End If
      End If
      Me.b_DisposedValue = True
   End Sub
   Public Sub Dispose() Implements IDisposable.Dispose
      ' Do not change this code.  Put cleanup code in Dispose(ByVal b_Disposing As Boolean) above.
      Dispose(True)
      GC.SuppressFinalize(Me)
   End Sub

End Class
