''' <summary>
''' Structure used to create a list of URI's and to remove repeated entrys 
''' </summary>
''' <remarks>Each time a URI is added this entry's value is incremented, each time it is removed it is decremented</remarks>
Friend Class UriRegistry
   Implements IDisposable

   Private o__UriDictionary As Dictionary(Of String, Integer) = Nothing

   Private ReadOnly Property UriDictionary As Dictionary(Of String, Integer)
      Get
         ' Created on first use, so calls after Dispose get a fresh empty dictionary instead of
         ' failing.
         If o__UriDictionary Is Nothing Then
            o__UriDictionary = New Dictionary(Of String, Integer)
         End If
         Return o__UriDictionary
      End Get
   End Property

   ''' <summary>
   ''' Used to add a member in the URI list
   ''' </summary>
   ''' <param name="s_URI">URI to add to the list</param>
   ''' <remarks>Incremts the total count of a duplicate URI</remarks>
   Friend Sub RegisterURI(ByVal s_URI As String)
      ' Keys are trimmed and lowercased, so " A.png" and "a.png" count as one entry; a Nothing URI
      ' throws here.
      s_URI = s_URI.Trim.ToLower
      If s_URI.Length > 0 Then
         If UriDictionary.ContainsKey(s_URI) Then
            UriDictionary(s_URI) += 1
         Else
            UriDictionary.Add(s_URI, 1)
         End If
      End If
   End Sub
   ''' <summary>
   ''' Decreases the total count of the URI member
   ''' </summary>
   ''' <returns>Boolean, True if the URI total count is zero or the URI is not registered</returns>
   Friend Function UnregisterURI(ByVal s_URI As String) As Boolean
      ' Blank or unregistered URIs report True, the same as a count that reached zero.
      Dim b_Result As Boolean = True
      s_URI = s_URI.Trim.ToLower
      If s_URI.Length > 0 Then
         If UriDictionary.ContainsKey(s_URI) Then
            ' The count never goes below zero, and the entry stays in the dictionary at 0.
            If UriDictionary(s_URI) > 0 Then
               UriDictionary(s_URI) -= 1
            End If
            b_Result = (UriDictionary(s_URI) = 0)
         End If
      End If
      Return b_Result
   End Function
   ''' <summary>
   ''' Clear URI elements from the list and empties the dictionary
   ''' </summary>
   Friend Sub Clear()
      UriDictionary.Clear()
   End Sub
   Friend Function Dump() As String
      Dim s_Result As String =
         String.Format("{0} entries in Element URI Registry", UriDictionary.Count.ToString)
      ' Each line reads like "  a.png (2)", one per key, including keys whose count has dropped to
      ' 0.
      For Each s_Key As String In UriDictionary.Keys
         s_Result += String.Format("{0}  {1} ({2})",
                                   vbCrLf, s_Key, UriDictionary(s_Key).ToString)
      Next
      Return s_Result
   End Function
   ''' <seealso>System.IDisposable</seealso>
   Protected Overridable Overloads Sub Dispose(ByVal b_Disposing As Boolean)
      If Not b_DisposedValue Then
         If b_Disposing AndAlso o__UriDictionary IsNot Nothing Then
            o__UriDictionary.Clear()
            o__UriDictionary = Nothing
         End If
      End If
      Me.b_DisposedValue = True
   End Sub
   ''' <seealso>System.IDisposable</seealso>
   Private b_DisposedValue As Boolean ' To detect redundant calls
   ''' <seealso>System.IDisposable</seealso>
   Public Overloads Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
   End Sub
End Class
