' Bridges MindManager application events into the add-in. EventsCreate registers the idle,
' document and insert event sources and hooks the link manager, and EventsDestroy disables and
' detaches them. Each handler converts the event source, claims a shared active-handler slot,
' forwards the event to o__BaseApp either queued or handled at once, and then frees the slot. The
' idle handler also runs deferred topic selection, the admin action queue and periodic timer
' events, and does at most one of these per tick. Save events pair a before-save path cache with
' an after-save check to spot a changed path. TransactionRun wraps a callback in a MindManager
' transaction and waits for it to finish.
Option Strict Off
Option Explicit On

Imports Mindjet.MindManager.Interop

Module Events

	''' <summary>
	''' Names which handler currently holds the shared slot in e__ActiveEventHandler; aeh_None means
	''' the slot is free.
	''' </summary>
	Friend Enum EnumActiveEventHandlers As Integer
		aeh_None
		aeh_Idle
		aeh_DocAdd
		aeh_DocActivate
		aeh_DocAfterSave
		aeh_DocReadOnlyChanged
		aeh_DocClose
		aeh_ObjectAdd
		aeh_ObjectDelete
		aeh_ObjectModify
		aeh_BeforeHyperlink
		aeh_BeforeURL
		aeh_BeforeAttachment
	End Enum

	Private Const B__InterleaveEvents As Boolean = False
	''' <summary>
	''' Shared by every handler below; only EventHandlerTake and EventHandlerRelease write it.
	''' </summary>
	Private e__ActiveEventHandler As EnumActiveEventHandlers = EnumActiveEventHandlers.aeh_None
	''' <summary>
	''' Cleared by EventsSuspend and set by EventsRestore. Every handler returns at once while it is
	''' False, so events arriving meanwhile are dropped, not queued.
	''' </summary>
	Private b__EventsEnabled As Boolean = True

	''' <summary>
	''' Declared WithEvents, so assigning an Event object here attaches the matching Handles method,
	''' and setting the field to Nothing detaches it.
	''' </summary>
	Private WithEvents m__EventIdle As [Event] = Nothing
	Private WithEvents m__EventDocAdd As [Event] = Nothing
	Private WithEvents m__EventDocActivate As [Event] = Nothing
	Private WithEvents m__EventDocSave As [Event] = Nothing
	Private WithEvents m__EventAfterInsert As [Event] = Nothing

	''' <summary>
	''' Once assigned in EventsCreate, its hyperlink, URL and attachment events reach the three
	''' m_EventBefore handlers.
	''' </summary>
	Private WithEvents m__LinkManager As LinkManager = Nothing

	''' <summary>
	''' Set elsewhere to ask the idle handler to select this topic later; the idle handler clears it
	''' after one use.
	''' </summary>
	Friend m__DeferredSelectOnly As Topic = Nothing
	Friend m__DeferredSnapIntoView As Topic = Nothing
	''' <summary>
	''' Index-aligned with o__DocumentPaths: the path at position i is the full name the document at
	''' position i had when its save began.
	''' </summary>
	Private o__DocumentCache As List(Of Document) = Nothing
	Private o__DocumentPaths As List(Of String) = Nothing

	''' <summary>
	''' Must run before any save event is handled, because the cache lists are created here. Each
	''' source is registered only while its field is Nothing, so a second call keeps existing
	''' registrations. A failed registration shows an error and leaves that field Nothing, so only
	''' that source goes unhandled.
	''' </summary>
	Friend Sub EventsCreate()

		m__DeferredSelectOnly = Nothing
		m__DeferredSnapIntoView = Nothing

		o__DocumentCache = New List(Of Document)
		o__DocumentPaths = New List(Of String)

		Dim i_Mask As Integer

		If m__EventIdle Is Nothing Then
			Try
				i_Mask = 1
				m__EventIdle = m__MindManager.Events.AddUserInterfaceEvent(i_Mask, False, True, Nothing)
			Catch ex As Exception
				ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Mask {i_Mask.ToString()}", ex, InfoForm.EnumInfoFormType.ift_Error, True)
				m__EventIdle = Nothing
			End Try
		End If
		If m__EventDocAdd Is Nothing Then
			Try
				i_Mask = 24
				m__EventDocAdd = m__MindManager.Events.AddDocumentEvent(i_Mask, False, True, Nothing)
			Catch ex As Exception
				ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Mask {i_Mask.ToString()}", ex, InfoForm.EnumInfoFormType.ift_Error, True)
				m__EventDocAdd = Nothing
			End Try
		End If
		If m__EventDocActivate Is Nothing Then
			Try
				i_Mask = 128
				m__EventDocActivate = m__MindManager.Events.AddDocumentEvent(i_Mask, False, True, Nothing)
			Catch ex As Exception
				ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Mask {i_Mask.ToString()}", ex, InfoForm.EnumInfoFormType.ift_Error, True)
				m__EventDocActivate = Nothing
			End Try
		End If
		If m__EventDocSave Is Nothing Then
			Try
				i_Mask = 32
				' Unlike the other document events, this one passes True as the second argument,
				' and its handler acts at both the before and after event times.
				m__EventDocSave = m__MindManager.Events.AddDocumentEvent(i_Mask, True, True, Nothing)
			Catch ex As Exception
				ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Mask {i_Mask.ToString()}", ex, InfoForm.EnumInfoFormType.ift_Error, True)
				m__EventDocSave = Nothing
			End Try
		End If
		If m__EventAfterInsert Is Nothing Then
			Try
				i_Mask = 1
				m__EventAfterInsert = m__MindManager.Events.AddDocumentEvent(i_Mask, False, True, Nothing)
			Catch ex As Exception
				ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"Mask {i_Mask.ToString()}", ex, InfoForm.EnumInfoFormType.ift_Error, True)
				m__EventAfterInsert = Nothing
			End Try
		End If
		m__LinkManager = m__MindManager.LinkManager
		' The periodic timers are created elsewhere; if they exist, they follow the PeriodicEvents
		' setting each time events are created.
		If o__PeriodicTimers IsNot Nothing Then
			o__PeriodicTimers.Enabled = My.Settings.PeriodicEvents
		End If

	End Sub

	''' <summary>
	''' Undoes EventsCreate. It drops deferred topics and any pending transaction, detaches the link
	''' manager, disables each event source and empties the save cache. The final release clears the
	''' handler slot no matter which handler holds it.
	''' </summary>
	Friend Sub EventsDestroy()

		m__DeferredSelectOnly = Nothing
		m__DeferredSnapIntoView = Nothing
		m__Transaction = Nothing
		m__LinkManager = Nothing
		EventDestroy(m__EventIdle)
		EventDestroy(m__EventDocAdd)
		EventDestroy(m__EventDocActivate)
		EventDestroy(m__EventDocSave)
		EventDestroy(m__EventAfterInsert)
		If o__DocumentCache IsNot Nothing Then
			o__DocumentCache.Clear()
			o__DocumentCache = Nothing
		End If
		If o__DocumentPaths IsNot Nothing Then
			o__DocumentPaths.Clear()
			o__DocumentPaths = Nothing
		End If
		EventHandlerRelease(EnumActiveEventHandlers.aeh_None)

	End Sub

	''' <summary>
	''' ByRef, so the caller's WithEvents field itself becomes Nothing, which unhooks its Handles
	''' method. Disabling it first stops the event from firing; a field that is already Nothing is
	''' left alone.
	''' </summary>
	Private Sub EventDestroy(ByRef m_Event As [Event])

		If m_Event IsNot Nothing Then
			m_Event.Enabled = False
			m_Event = Nothing
		End If

	End Sub

	''' <summary>
	''' Not counted: two suspends are undone by a single EventsRestore.
	''' </summary>
	Friend Sub EventsSuspend()

		b__EventsEnabled = False

	End Sub

	Friend Sub EventsRestore()

		b__EventsEnabled = True

	End Sub

	Friend Function EventHandlerAsString() As String

		Return e__ActiveEventHandler.ToString

	End Function

	''' <summary>
	''' Only idle work waits for the slot; every other request is always granted. Example: while
	''' aeh_DocAdd is held, a request for aeh_Idle returns False and a request for aeh_ObjectAdd
	''' returns True.
	''' </summary>
	Friend Function EventHandlerIsFree(ByVal e_Request As EnumActiveEventHandlers) As Boolean

		If e_Request = EnumActiveEventHandlers.aeh_Idle Then
			Return e__ActiveEventHandler = EnumActiveEventHandlers.aeh_None
		Else
			Return True
		End If

	End Function

	Friend Sub EventHandlerTake(ByVal e_NewHandler As EnumActiveEventHandlers)

		e__ActiveEventHandler = e_NewHandler

	End Sub

	''' <summary>
	''' With aeh_None the slot is cleared unconditionally. With a named handler it is cleared only
	''' if that handler still holds it, which lets the Catch blocks release without disturbing a
	''' different holder.
	''' </summary>
	Friend Sub EventHandlerRelease(Optional ByVal e_This As EnumActiveEventHandlers = EnumActiveEventHandlers.aeh_None)

		If e_This = EnumActiveEventHandlers.aeh_None Then
			e__ActiveEventHandler = EnumActiveEventHandlers.aeh_None
		ElseIf e__ActiveEventHandler = e_This Then
			e__ActiveEventHandler = EnumActiveEventHandlers.aeh_None
		End If

	End Sub

	''' <summary>
	''' Runs the idle work in priority order and stops after the first step that does something.
	''' Each tick therefore raises at most one of: startup event, admin queue action, deferred
	''' select, deferred snap, or periodic timer event. The whole body is skipped while another
	''' handler holds the slot, and an exception only releases the slot if idle still holds it.
	''' </summary>
	Friend Sub p_EventIdle_Fire(ByVal eventFlag As Integer, ByVal e_EventTime As MmEventTime,
									ByVal pSource As Object, ByRef pExtra As Object) Handles m__EventIdle.Fire

		Dim b_EventFired As Boolean = False

		If b__EventsEnabled Then
			Try
				If EventHandlerIsFree(EnumActiveEventHandlers.aeh_Idle) Then
					EventHandlerTake(EnumActiveEventHandlers.aeh_Idle)

					' Called on every tick that gets the slot, before any step is chosen.
					o__PeriodicTimers.Maintain()

					' b_EventFired is always False here, so this branch runs on the first tick
					' that finds startup marked incomplete. The flag is set to True before the
					' event is raised, so even when o__BaseApp is Nothing, later ticks skip this
					' branch.
					If Not b_EventFired AndAlso b__StartupComplete = TriState.False Then
						o__SessionLog.Push(EnumDebugLevels.dbg_ProcedureCall, $"aeh_Idle: b__StartupComplete={b__StartupComplete.ToString}, (o__BaseApp Is Nothing)={(o__BaseApp Is Nothing).ToString}, FirstStartupComplete={My.Settings.FirstStartupComplete.ToString}")
						b__StartupComplete = TriState.True
						If o__BaseApp IsNot Nothing Then
							' The setting separates a first run from later ones. It is saved at
							' once, so later sessions raise evt_StartupComplete instead.
							If My.Settings.FirstStartupComplete Then
								o__BaseApp.EventHandle(EnumEventType.evt_StartupComplete,
													Nothing, Nothing, True, enumEventHandling.evh_Enqueue)
							Else
								o__BaseApp.EventHandle(EnumEventType.evt_FirstStartupComplete,
													Nothing, Nothing, True, enumEventHandling.evh_Enqueue)
								My.Settings.FirstStartupComplete = True
								My.Settings.Save()
							End If
							b_EventFired = True
						End If
						o__SessionLog.Pop()
					End If

					' Dequeue is called only when no startup event fired; a True result counts as
					' this tick's step.
					If Not b_EventFired AndAlso o__AdminActionQueue IsNot Nothing AndAlso o__AdminActionQueue.Dequeue Then
						b_EventFired = True
					End If

					If Not b_EventFired AndAlso m__DeferredSelectOnly IsNot Nothing Then
						o__SessionLog.Push(EnumDebugLevels.dbg_ProcedureCall, "aeh_Idle: implementing deferred SelectOnly()")
						m__DeferredSelectOnly.SelectOnly
						m__DeferredSelectOnly = Nothing
						b_EventFired = True
						o__SessionLog.Pop()
					End If
					' Selects the topic before scrolling it into view; like the select-only
					' request, it is cleared after one use.
					If Not b_EventFired AndAlso m__DeferredSnapIntoView IsNot Nothing Then
						o__SessionLog.Push(EnumDebugLevels.dbg_ProcedureCall, "aeh_Idle: implementing deferred SnapIntoView()")
						m__DeferredSnapIntoView.SelectOnly
						m__DeferredSnapIntoView.SnapIntoView()
						m__DeferredSnapIntoView = Nothing
						b_EventFired = True
						o__SessionLog.Pop()
					End If

					' Timers are checked shortest period first. If the 30-second and 1-minute
					' timers are both due on one tick, only evt_30Seconds is raised on that tick.
					If Not b_EventFired AndAlso o__PeriodicTimers(PeriodicTimers.enumPeriodicTimers.tmr_30Seconds) Then
						o__BaseApp.EventHandle(EnumEventType.evt_30Seconds,
											   Nothing, Nothing, True, enumEventHandling.evh_Enqueue)
						b_EventFired = True
					End If
					If Not b_EventFired AndAlso o__PeriodicTimers(PeriodicTimers.enumPeriodicTimers.tmr_1Minute) Then
						o__BaseApp.EventHandle(EnumEventType.evt_1Minute,
											   Nothing, Nothing, True, enumEventHandling.evh_Enqueue)
						b_EventFired = True
					End If
					If Not b_EventFired AndAlso o__PeriodicTimers(PeriodicTimers.enumPeriodicTimers.tmr_2Minutes) Then
						o__BaseApp.EventHandle(EnumEventType.evt_2Minutes,
											   Nothing, Nothing, True, enumEventHandling.evh_Enqueue)
						b_EventFired = True
					End If
					If Not b_EventFired AndAlso o__PeriodicTimers(PeriodicTimers.enumPeriodicTimers.tmr_5Minutes) Then
						o__BaseApp.EventHandle(EnumEventType.evt_5Minutes,
											   Nothing, Nothing, True, enumEventHandling.evh_Enqueue)
						b_EventFired = True
					End If
					If Not b_EventFired AndAlso o__PeriodicTimers(PeriodicTimers.enumPeriodicTimers.tmr_10Minutes) Then
						o__BaseApp.EventHandle(EnumEventType.evt_10Minutes,
											   Nothing, Nothing, True, enumEventHandling.evh_Enqueue)
						b_EventFired = True
					End If

					' Reached only on a tick where no earlier step fired.
					If Not b_EventFired AndAlso o__MacroRegister.Count = 0 AndAlso Not o__AdminActionQueue.HasQueuedActions Then	' Only reset Ignored Types if all past actions are complete
						o__CommonEventInfos.ResetIgnoredTypes()
					End If

					EventHandlerRelease(EnumActiveEventHandlers.aeh_None)
				End If
			Catch ex As Exception
				' Releases only if idle still holds the slot, so a slot held by another handler is
				' left as it is.
				EventHandlerRelease(EnumActiveEventHandlers.aeh_Idle)
			End Try
		End If

	End Sub

	''' <summary>
	''' Gives the add-in first refusal on a topic hyperlink. The event is handled immediately with
	''' the link title, and if o__BaseApp reports it handled, b_Cancel is set to True. A link that
	''' is already cancelled, or one without a document or topic, is passed through untouched.
	''' </summary>
	Friend Sub m_EventBeforeHyperlink(ByVal m_Document As Document, ByVal m_Topic As Topic,
									 ByVal m_Hyperlink As Hyperlink, ByRef b_Cancel As Boolean) _
									 Handles m__LinkManager.EventBeforeHyperlink

		Dim b_EventHandled As Boolean = False

		If b__EventsEnabled Then
			Try
				If Not b_Cancel Then
					If m_Document IsNot Nothing AndAlso m_Topic IsNot Nothing AndAlso EventHandlerIsFree(EnumActiveEventHandlers.aeh_BeforeHyperlink) Then
						EventHandlerTake(EnumActiveEventHandlers.aeh_BeforeHyperlink)
						If o__BaseApp IsNot Nothing Then
							b_EventHandled = o__BaseApp.EventHandle(EnumEventType.evt_BeforeHyperlink, m_Document, m_Topic, True, enumEventHandling.evh_Now, m_Hyperlink.Title)
						End If
						EventHandlerRelease(EnumActiveEventHandlers.aeh_None)
					End If
					If b_EventHandled Then
						b_Cancel = True
					End If
				End If
			Catch ex As Exception
				EventHandlerRelease(EnumActiveEventHandlers.aeh_BeforeHyperlink)
			End Try
		End If

	End Sub

	''' <summary>
	''' Same pattern as the hyperlink handler, applied to a bare URL. An empty URL is not forwarded,
	''' and no document or topic is passed.
	''' </summary>
	Friend Sub m_EventBeforeURL(ByVal s_URL As String, ByRef b_Cancel As Boolean) _
									 Handles m__LinkManager.EventBeforeURL

		Dim b_EventHandled As Boolean = False

		If b__EventsEnabled Then
			Try
				If Not b_Cancel Then
					If s_URL.Length > 0 AndAlso EventHandlerIsFree(EnumActiveEventHandlers.aeh_BeforeURL) Then
						EventHandlerTake(EnumActiveEventHandlers.aeh_BeforeURL)
						If o__BaseApp IsNot Nothing Then
							b_EventHandled = o__BaseApp.EventHandle(EnumEventType.evt_BeforeURL, Nothing, Nothing, True, enumEventHandling.evh_Now, s_URL)
						End If
						EventHandlerRelease(EnumActiveEventHandlers.aeh_None)
					End If
					If b_EventHandled Then
						b_Cancel = True
					End If
				End If
			Catch ex As Exception
				EventHandlerRelease(EnumActiveEventHandlers.aeh_BeforeURL)
			End Try
		End If

	End Sub

	''' <summary>
	''' Same pattern for attachments, forwarding the attachment's file name; b_Cancel stays
	''' unchanged when the event is not handled.
	''' </summary>
	Friend Sub m_EventBeforeAttachment(ByVal m_Document As Document, ByVal m_Topic As Topic,
									 ByVal m_Attachment As Attachment, ByRef b_Cancel As Boolean) _
									 Handles m__LinkManager.EventBeforeAttachment

		Dim b_EventHandled As Boolean = False

		If b__EventsEnabled Then
			Try
				If Not b_Cancel Then
					If m_Document IsNot Nothing AndAlso m_Topic IsNot Nothing AndAlso EventHandlerIsFree(EnumActiveEventHandlers.aeh_BeforeAttachment) Then
						EventHandlerTake(EnumActiveEventHandlers.aeh_BeforeAttachment)
						If o__BaseApp IsNot Nothing Then
							b_EventHandled = o__BaseApp.EventHandle(EnumEventType.evt_BeforeAttachment, m_Document, m_Topic, True, enumEventHandling.evh_Now, m_Attachment.FileName)
						End If
						EventHandlerRelease(EnumActiveEventHandlers.aeh_None)
					End If
					If b_EventHandled Then
						b_Cancel = True
					End If
				End If
			Catch ex As Exception
				EventHandlerRelease(EnumActiveEventHandlers.aeh_BeforeAttachment)
			End Try
		End If

	End Sub

	''' <summary>
	''' Forwards an inserted document object as evt_DocumentInsert, queued rather than handled now.
	''' Sources that do not convert to a DocumentObject are ignored, and errors are swallowed after
	''' the slot is released.
	''' </summary>
	Friend Sub m_EventAfterInsert_Fire(ByVal eventFlag As Integer, ByVal e_EventTime As MmEventTime,
									ByVal pSource As Object, ByRef pExtra As Object) Handles m__EventAfterInsert.Fire

		If b__EventsEnabled Then
			Dim m_Object As DocumentObject
			Try
				m_Object = ObjectToDocumentObject(pSource)

				If m_Object IsNot Nothing AndAlso EventHandlerIsFree(EnumActiveEventHandlers.aeh_ObjectAdd) Then
					EventHandlerTake(EnumActiveEventHandlers.aeh_ObjectAdd)
					If o__BaseApp IsNot Nothing Then
						o__BaseApp.EventHandle(EnumEventType.evt_DocumentInsert, m_Object.Document, m_Object,
											   True, enumEventHandling.evh_Enqueue, "")
					End If
					EventHandlerRelease(EnumActiveEventHandlers.aeh_None)
				End If

			Catch ex As Exception
				EventHandlerRelease(EnumActiveEventHandlers.aeh_ObjectAdd)
			Finally
				m_Object = Nothing
			End Try
		End If

	End Sub

	''' <summary>
	''' Hands a newly added document to o__BaseApp.DocumentOpenEvent rather than to EventHandle. A
	''' failure shows an error form and releases the slot if aeh_DocAdd still holds it.
	''' </summary>
	Friend Sub p_EventDocAdd_Fire(ByVal eventFlag As Integer, ByVal time As MmEventTime, ByVal pSource As Object,
										ByRef pExtra As Object) Handles m__EventDocAdd.Fire

		Dim m_Doc As Document = Nothing

		If b__EventsEnabled Then
			Try
				m_Doc = ObjectToDocument(pSource)

				If m_Doc IsNot Nothing AndAlso EventHandlerIsFree(EnumActiveEventHandlers.aeh_DocAdd) Then
					EventHandlerTake(EnumActiveEventHandlers.aeh_DocAdd)
					If o__BaseApp IsNot Nothing Then
						o__BaseApp.DocumentOpenEvent(m_Doc)
					End If
					EventHandlerRelease(EnumActiveEventHandlers.aeh_None)
				End If

			Catch ex As Exception
				ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
				EventHandlerRelease(EnumActiveEventHandlers.aeh_DocAdd)
			Finally
				m_Doc = Nothing
			End Try
		End If

	End Sub

	''' <summary>
	''' Queues evt_DocumentActivate, passing the document's central topic as the object.
	''' </summary>
	Friend Sub p_EventDocActivate_Fire(ByVal eventFlag As Integer, ByVal time As MmEventTime, ByVal pSource As Object,
										ByRef pExtra As Object) Handles m__EventDocActivate.Fire

		Dim m_Doc As Document = Nothing

		If b__EventsEnabled Then
			Try
				m_Doc = ObjectToDocument(pSource)

				If m_Doc IsNot Nothing Then
					If EventHandlerIsFree(EnumActiveEventHandlers.aeh_DocActivate) Then
						EventHandlerTake(EnumActiveEventHandlers.aeh_DocActivate)
						If o__BaseApp IsNot Nothing Then
							o__BaseApp.EventHandle(EnumEventType.evt_DocumentActivate,
													m_Doc, m_Doc.CentralTopic, True, enumEventHandling.evh_Enqueue, "")
						End If
						EventHandlerRelease(EnumActiveEventHandlers.aeh_None)
					End If
					m_Doc = Nothing
				End If

			Catch ex As Exception
				ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
				EventHandlerRelease(EnumActiveEventHandlers.aeh_DocActivate)
			Finally
				m_Doc = Nothing
			End Try
		End If

	End Sub

	''' <summary>
	''' Before the save, caches the document's current full name. After it, a changed name raises
	''' evt_DocumentFirstSave ahead of evt_DocumentAfterSave, and the cache entry is dropped.
	''' Example: a map at Maps\a.mmap saved as Maps\b.mmap raises both events; saved again to the
	''' same path, it raises only evt_DocumentAfterSave.
	''' </summary>
	Friend Sub p_EventDocSaved_Fire(ByVal eventFlag As Integer, ByVal e_EventTime As MmEventTime,
									ByVal pSource As Object, ByRef pExtra As Object) Handles m__EventDocSave.Fire

		Dim m_Doc As Document = Nothing

		If b__EventsEnabled Then
			Try
				m_Doc = ObjectToDocument(pSource)
				If (m_Doc IsNot Nothing) Then
					If EventHandlerIsFree(EnumActiveEventHandlers.aeh_DocAfterSave) Then
						EventHandlerTake(EnumActiveEventHandlers.aeh_DocAfterSave)
						If o__BaseApp IsNot Nothing Then
							' The cache is touched only while o__BaseApp exists. A save that
							' begins without it leaves no entry, so the after-save check reports
							' no change.
							If e_EventTime = MmEventTime.mmEventTimeBefore Then
								DocumentAddToCache(m_Doc)
							ElseIf e_EventTime = MmEventTime.mmEventTimeAfter Then
								If DocumentPathChange(m_Doc) Then
									o__BaseApp.EventHandle(EnumEventType.evt_DocumentFirstSave, m_Doc,
														   m_Doc.CentralTopic, True, enumEventHandling.evh_Enqueue, "")
								End If
								o__BaseApp.EventHandle(EnumEventType.evt_DocumentAfterSave, m_Doc,
													   m_Doc.CentralTopic, True, enumEventHandling.evh_Enqueue, "")
								DocumentRemoveFromCache(m_Doc)
							End If
						End If
						EventHandlerRelease(EnumActiveEventHandlers.aeh_None)
					End If
					m_Doc = Nothing
				End If

			Catch ex As Exception
				ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
				EventHandlerRelease(EnumActiveEventHandlers.aeh_DocAfterSave)
			Finally
				m_Doc = Nothing
			End Try
		End If

	End Sub

	''' <summary>
	''' A document already cached has its path refreshed in place, which keeps the two lists
	''' aligned; otherwise both lists grow by one entry.
	''' </summary>
	Private Sub DocumentAddToCache(ByVal m_Document As Document)

		Try
			If o__DocumentCache.Contains(m_Document) Then
				o__DocumentPaths(o__DocumentCache.IndexOf(m_Document)) = m_Document.FullName
			Else
				o__DocumentCache.Add(m_Document)
				o__DocumentPaths.Add(m_Document.FullName)
			End If
		Catch ex As Exception
			ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
		End Try

	End Sub

	''' <summary>
	''' Compares paths ignoring case, so MAPS\A.mmap and maps\a.mmap count as the same. An uncached
	''' document or an error returns False.
	''' </summary>
	Private Function DocumentPathChange(ByVal m_Document As Document) As Boolean

		Dim b_DocumentPathChange As Boolean = False

		Try
			If o__DocumentCache.Contains(m_Document) Then
				b_DocumentPathChange = String.Compare(o__DocumentPaths(o__DocumentCache.IndexOf(m_Document)), m_Document.FullName, True) <> 0
			End If
		Catch ex As Exception
			ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
		End Try

		Return b_DocumentPathChange

	End Function

	''' <summary>
	''' The path is removed first, by the document's index, because removing the document first
	''' would shift or lose that index.
	''' </summary>
	Private Sub DocumentRemoveFromCache(ByVal m_Document As Document)

		Try
			If o__DocumentCache.Contains(m_Document) Then
				o__DocumentPaths.RemoveAt(o__DocumentCache.IndexOf(m_Document))
				o__DocumentCache.Remove(m_Document)
			End If
		Catch ex As Exception
			ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exception", ex, InfoForm.EnumInfoFormType.ift_Error, True)
		End Try

	End Sub

#Region "Transaction"

	''' <summary>
	''' Callback run inside a transaction; its Boolean becomes the TransactionRun result.
	''' </summary>
	Public Delegate Function TransactionFunctionDelegate(ByVal m_Document As Document) As Boolean

	Friend WithEvents m__Transaction As Transaction = Nothing
	Friend p__TransactionFunction As TransactionFunctionDelegate = Nothing
	''' <summary>
	''' Written by TransactionRun or Transaction_Execute, and read back by TransactionRun once the
	''' transaction stops executing.
	''' </summary>
	Private b__TransactionResult As TriState = TriState.UseDefault

	''' <summary>
	''' With b_ExecuteInline, the callback runs directly with no transaction. Otherwise the callback
	''' is parked in p__TransactionFunction, a transaction is started, and this thread sleeps and
	''' polls IsExecuting until it turns False. The result starts as False, so a transaction that
	''' never executes returns False, as does any exception. The callback and transaction live in
	''' module fields cleared in Finally, so one call must finish before the next starts.
	''' </summary>
	Friend Function TransactionRun(ByVal m_Document As Document, ByVal s_TransactionName As String,
								   ByVal p_TransactionFunction As TransactionFunctionDelegate,
								   Optional ByVal b_ExecuteInline As Boolean = False) As Boolean

		Dim b_Result As Boolean = False

		Try
			If b_ExecuteInline Then
				b__TransactionResult = BooleanToTristate(p_TransactionFunction(m_Document))
			Else
				p__TransactionFunction = p_TransactionFunction
				b__TransactionResult = TriState.False
				m__Transaction = m_Document.NewTransaction(s_TransactionName)
				m__Transaction.Start()
				SleepFor(10)
				While m__Transaction.IsExecuting
					SleepFor(50)
				End While
			End If
			b_Result = TriStateToBoolean(b__TransactionResult)
		Catch ex As Exception
			ErrorFormShow(System.Reflection.MethodBase.GetCurrentMethod.Name, $"{s_TransactionName} transaction exception",
							ex, InfoForm.EnumInfoFormType.ift_Error, True)
			b_Result = False
		Finally
			m__Transaction = Nothing
			p__TransactionFunction = Nothing
		End Try

		Return b_Result

	End Function

	''' <summary>
	''' Raised through m__Transaction once it has started; runs the parked callback against the
	''' transaction's document. The result is reset to False first, so with no parked callback the
	''' transaction reports failure.
	''' </summary>
	Friend Sub Transaction_Execute(ByVal m_Document As Document) Handles m__Transaction.Execute

		b__TransactionResult = TriState.False
		If p__TransactionFunction IsNot Nothing Then
			b__TransactionResult = BooleanToTristate(p__TransactionFunction(m_Document))
		End If

	End Sub

#End Region

End Module
