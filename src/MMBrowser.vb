Partial Friend Class MMBrowser
    Implements IDisposable

#Region "Member Variables"

    Private o__BrowserAddIn As Object
    Private s__ConnectionStatus As String
    Private Const T_BrowserProgID As String = "Mindjet.Mm8Browser.AddIn"

    Private b_DisposedValue As Boolean

#End Region

#Region "Constructor"

    Friend Sub New()

    End Sub

#End Region

#Region "Housekeeping"

    ''' <summary>
    ''' Every member below does nothing, or returns "" or False, when the browser add-in is
    ''' unavailable.
    ''' </summary>
    Friend ReadOnly Property IsAvailable() As Boolean
        Get
            Return Not BrowserAddIn Is Nothing
        End Get
    End Property

    Friend ReadOnly Property ConnectionStatus() As String
        Get
            ConnectionStatus = ""
            If IsAvailable Then
                ConnectionStatus = s__ConnectionStatus
            End If
        End Get
    End Property

    Friend Property IsActive() As Boolean
        Get
            IsActive = False
            If IsAvailable Then
                ' Queried from the add-in on every read and never cached.
                IsActive = BrowserAddIn.IsViewerPaneOpen
            End If
        End Get
        Set(ByVal value As Boolean)
            If IsAvailable Then
                If value Then
                    BrowserAddIn.OpenViewerPane()
                Else
                    BrowserAddIn.CloseViewerPane()
                End If
            End If
        End Set
    End Property

#End Region

#Region "Document Managemement"

    ''' <summary>
    ''' Set a URL up as Browser Viewer Document
    ''' </summary>
    ''' <param name="s_URL"></param>
    ''' <remarks></remarks>
    Friend WriteOnly Property URL() As String
        Set(ByVal value As String)
            If IsAvailable Then
                ' The URL is ignored when the add-in is unavailable.
                BrowserAddIn.ViewDocument(value)
            End If
        End Set
    End Property

#End Region

#Region "IDisposable Support"

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal b_Disposing As Boolean)
        If Not Me.b_DisposedValue Then
            If b_Disposing Then
                If Not o__BrowserAddIn Is Nothing Then
                    ' Only the reference is dropped here.
                    o__BrowserAddIn = Nothing
                End If
            End If
        End If
        Me.b_DisposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal b_Disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
