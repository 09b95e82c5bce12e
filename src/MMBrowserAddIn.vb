Partial Friend Class MMBrowser

    ''' <summary>
    ''' The host's browser add-in, made from its ProgId on first use. Nothing when it can't be made;
    ''' ConnectionStatus then tells why.
    ''' </summary>
    Private ReadOnly Property BrowserAddIn As Object
        Get
            If o__BrowserAddIn Is Nothing Then
                Try
                    o__BrowserAddIn = CreateObject(T_BrowserProgID)
                    s__ConnectionStatus = "Connected"
                Catch ex As Exception
                    s__ConnectionStatus = ex.Message
                End Try
            End If
            Return o__BrowserAddIn
        End Get
    End Property

End Class
