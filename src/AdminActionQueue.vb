Imports Mindjet.MindManager.Interop

''' <summary>
''' First-in first-out queue of deferred work. Queued host events (document, startup and periodic
''' events) and admin actions that must not run inside the caller (reload, select topic) wait here
''' until the host is idle; Events.p_EventIdle_Fire then runs one item per idle tick through
''' Dequeue.
''' </summary>
Friend Class AdminActionQueue
    Implements IDisposable

    ''' <summary>
    ''' One request, kept exactly as it was passed to Enqueue.
    ''' </summary>
    Private Class AdminActionItem
        Friend m_Document As Document
        Friend m_Object As DocumentObject
        Friend e_EventType As Commons.EnumEventType
        Friend o_App As App
        Friend e_Action As Commons.EnumActionTypes
        Friend s_Caption As String
        Friend as_Args As String()
    End Class

    Private o__Items As Queue(Of AdminActionItem)
    Private b_DisposedValue As Boolean

    Friend Sub New()
        MyBase.New()
        Me.o__Items = New Queue(Of AdminActionItem)
    End Sub

    ''' <summary>
    ''' Queues an event (e_EventType other than evt_None) or, with evt_None, the action e_Action of
    ''' o_App with its caption and arguments.
    ''' </summary>
    Friend Sub Enqueue(ByVal m_Document As Document, ByVal m_Object As DocumentObject, ByVal e_EventType As Commons.EnumEventType, ByVal o_App As App, ByVal e_Action As Commons.EnumActionTypes, ByVal s_Caption As String, ByVal as_Args As String())
        If Me.o__Items IsNot Nothing Then
            Me.o__Items.Enqueue(New AdminActionItem With {.m_Document = m_Document, .m_Object = m_Object, .e_EventType = e_EventType, .o_App = o_App, .e_Action = e_Action, .s_Caption = s_Caption, .as_Args = as_Args})
        End If
    End Sub

    Friend ReadOnly Property HasQueuedActions As Boolean
        Get
            Return Me.o__Items IsNot Nothing AndAlso Me.o__Items.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Runs the oldest item. An event goes through App.EventHandle of the base app (with its child
    ''' apps) as an immediate event, with the queued document and object. The current base app is
    ''' used, because the one that queued the event may have been reloaded since. An admin action
    ''' goes to AdminActionExecute (which may not queue it again), any other action to
    ''' BasicActionExecute.
    ''' </summary>
    ''' <returns>True if an item was taken from the queue, so the idle tick is used up.</returns>
    Friend Function Dequeue() As Boolean
        Dim o_Item As AdminActionItem

        If Not Me.HasQueuedActions Then Return False
        o_Item = Me.o__Items.Dequeue()
        Try
            With o_Item
                If .e_EventType <> Commons.EnumEventType.evt_None Then
                    If Commons.o__BaseApp IsNot Nothing Then
                        Commons.o__BaseApp.EventHandle(.e_EventType, .m_Document, .m_Object, True, Commons.enumEventHandling.evh_Now)
                    End If
                ElseIf .e_Action >= Commons.EnumActionTypes.act_AdminToggleIcon Then
                    AdminActions.AdminActionExecute(.o_App, .e_Action, .s_Caption, .as_Args, False, .m_Document, .m_Object)
                ElseIf .e_Action <> Commons.EnumActionTypes.act_None Then
                    BasicActions.BasicActionExecute(.o_App, .e_Action, .s_Caption, .as_Args, .m_Document, .m_Object)
                End If
            End With
        Catch ex As Exception
            Utilities.ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
        Finally
            o_Item = Nothing
        End Try

        Return True
    End Function

    Protected Overridable Sub Dispose(ByVal b_Disposing As Boolean)
        If Not Me.b_DisposedValue Then
            If b_Disposing AndAlso Me.o__Items IsNot Nothing Then
                Me.o__Items.Clear()
                Me.o__Items = Nothing
            End If
        End If
        Me.b_DisposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(b_Disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
