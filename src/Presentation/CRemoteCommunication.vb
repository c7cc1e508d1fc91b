' Presentation-side proxy for a remote communication object, shared per channel. Create keeps at
' most one instance per channel id in a shared table. It creates the remote and caches the proxy
' only when that creation succeeds, and Disconnect drops the entry again. Attach stores the stub,
' and each outgoing call is routed to it through the base class's AsyncCompletedInvoke. Incoming
' packed requests arrive at ProcessPackedRequest. Event batches are queued to RaiseEvents, which
' hops to the invokeControl thread when needed; SyncRaiseEvents then unpacks each statement and
' raises the matching event.
Imports MIDETRA.DTM.PrivateFunctions
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports MIDETRA.DTM.Model.PrivateFunctions.Remoting.Business
Imports MIDETRA.DTM.Remoting

Namespace Presentation

    <ComVisible(False)> _
    Public Class CRemoteCommunication
        Inherits CRemoteProxy
        Implements ICommunicationRemote

        ''' <summary>
        ''' Keyed by channel id and shared by every instance, so all creators on one channel get the
        ''' same proxy and the same event subscribers.
        ''' </summary>
        Private Shared m_Communications As New Hashtable
        ''' <summary>
        ''' Typed view of the attached stub; stays Nothing until Attach accepts a stub, and every
        ''' forwarding delegate below binds to it.
        ''' </summary>
        Private m_Communication As ICommunicationRemote = Nothing
        ''' <summary>
        ''' When set, events are raised on the thread that owns this control rather than on the
        ''' thread that delivered the message.
        ''' </summary>
        Private m_ICSyncControl As Control = Nothing

        Public Sub New(ByVal aCreator As CRemoteProxy)
            MyBase.New(aCreator)
        End Sub

        ''' <summary>
        ''' Walks the statements packed into one message, reading each method name by statement
        ''' index and raising the matching event. An exception while unpacking or in a handler is
        ''' traced and the loop moves on to the next statement. An unknown name returns False at
        ''' once, so later statements are not raised: with a count of 3 and names [read, unknown,
        ''' write], only ReadAsyncEvent fires. A count of 0 returns True without raising anything.
        ''' </summary>
        Private Function SyncRaiseEvents(ByVal aMessageStream As CMessageStream) As Boolean
            Dim aStatementCount As Integer = aMessageStream.IntItem("$StmntCount")
            Dim aMethod As String

            For StmntIndex As Integer = 0 To aStatementCount - 1
                Try
                    aMethod = aMessageStream.StringItem(CRemoteFormatter.StatementId(StmntIndex))

                    Select Case aMethod
                        Case Business.CRemoteCommunication.STMNTERRORASYNCEVENT
                            Dim e As ICommunicationItemEventArgs = Business.CRemoteCommunication.UnpackArg(StmntIndex, aMessageStream)
                            RaiseEvent ErrorAsyncEvent(e)

                        Case Business.CRemoteCommunication.STMNTREADASYNCEVENT
                            Dim e As IReadItemEventArgs = Business.CRemoteCommunication.UnpackReadArg(StmntIndex, aMessageStream)
                            RaiseEvent ReadAsyncEvent(e)

                        Case Business.CRemoteCommunication.STMNTWRITEASYNCEVENT
                            Dim e As ICommunicationItemEventArgs = Business.CRemoteCommunication.UnpackArg(StmntIndex, aMessageStream)
                            RaiseEvent WriteAsyncEvent(e)

                        Case Else
                            ' This Return sits inside the Try, so it leaves the loop directly
                            ' rather than being caught and traced.
                            Return (False)
                    End Select
                Catch ex As Exception
                    Me.TraceError(ex.Message)
                End Try
            Next

            Return (True)
        End Function

        Private Function RaiseEvents(ByVal aMessageStream As CMessageStream) As Boolean
            Dim aResult As Boolean = False

            ' Control.Invoke blocks until SyncRaiseEvents has run on the control's thread and
            ' hands its Boolean back boxed. Without a control, or on its own thread, the events
            ' are raised on the current thread.
            If (m_ICSyncControl IsNot Nothing AndAlso m_ICSyncControl.InvokeRequired) Then
                ' Static in an instance method, so each proxy binds this delegate once, to itself.
                Static aSyncRaiseEventsThunk As New RaiseEventsDelegate(AddressOf Me.SyncRaiseEvents)
                aResult = DirectCast(m_ICSyncControl.Invoke(aSyncRaiseEventsThunk, aMessageStream), Boolean)
            Else
                aResult = Me.SyncRaiseEvents(aMessageStream)
            End If
            Return aResult
        End Function

        ''' <summary>
        ''' Disposes this proxy and removes it from the channel cache, so a later Create for the
        ''' same channel builds and registers a fresh one.
        ''' </summary>
        Protected Sub Disconnect()
            ' Read before disposal so the cache key is at hand for the removal that follows.
            Dim aId As String = Me.ChannelId

            Me.IDisposable_Dispose()

            'remove the proxy
            If m_Communications.Contains(aId) Then
                m_Communications.Remove(aId)
            End If
        End Sub

        ''' <summary>
        ''' Rejects any stub that is not an ICommunicationRemote with False, without calling the
        ''' base Attach. Otherwise the typed reference is stored first, so the forwarding delegates
        ''' can bind to it.
        ''' </summary>
        Protected Overrides Function Attach(ByVal aStub As CRemoteStub) As Boolean
            Dim aOK As Boolean

            aOK = (TypeOf (aStub) Is ICommunicationRemote)
            If (Not aOK) Then
                Return (aOK)
            End If

            m_Communication = CType(aStub, ICommunicationRemote)

            Return (MyBase.Attach(aStub))
        End Function

        ''' <summary>
        ''' Returns the cached proxy for the creator's channel if one exists, even though it may
        ''' have been built from a different creator. Otherwise it builds a new one and registers it
        ''' only if CreateRemote succeeds. Nothing signals failure, and nothing is cached on
        ''' failure.
        ''' </summary>
        Public Shared Function Create(ByVal aCreator As CRemoteProxy) As CRemoteCommunication
            Dim aChannelId As String = aCreator.ChannelId
            Dim aCommunication As CRemoteCommunication

            If (m_Communications.Contains(aChannelId)) Then
                Return (CType(m_Communications.Item(aChannelId), CRemoteCommunication))
            End If

            aCommunication = New CRemoteCommunication(aCreator)
            If (aCommunication.CreateRemote) Then
                m_Communications.Add(aChannelId, aCommunication)
                Return (aCommunication)
            Else
                Return (Nothing)
            End If
        End Function

        ''' <summary>
        ''' Dispatches on the message's "$Method" entry and returns True for a handled method. Any
        ''' other method returns False so the caller knows it was not consumed.
        ''' </summary>
        Public Overrides Function ProcessPackedRequest(ByVal aMessageStream As CMessageStream) As Boolean
            Select Case (aMessageStream.StringItem("$Method"))
                Case Business.CRemoteCommunication.MTDRAISEEVENTS
                    ' RaiseEvents has the same signature as ProcessPackedRequest, so it fits this
                    ' delegate type. AsyncInvoke queues it, and True is returned without waiting
                    ' for the events.
                    Static aAsyncRaiseEventsThunk As New ProcessPackedRequestDelegate(AddressOf Me.RaiseEvents)
                    Me.AsyncInvoke(aAsyncRaiseEventsThunk, New Object() {aMessageStream}, False)

                Case Business.CRemoteCommunication.MTDDISCONNECTEVENT
                    ' The proxy is removed from the cache before listeners hear of the disconnect,
                    ' with True passed as bNotifyGUI.
                    Me.Disconnect()
                    RaiseEvent OnDisconnect(True)

                Case Else
                    Return (False)
            End Select
            Return (True)
        End Function

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                ' Nothing until Attach has succeeded.
                Return (m_Communication)
            End Get
        End Property

        Public Overrides ReadOnly Property RemoteType() As System.Type
            Get
                Return (GetType(ICommunicationRemote))
            End Get
        End Property

        Public Event ErrorAsyncEvent As CommunicationResultEventHandler Implements ICommunicationRemote.ErrorAsyncEvent
        Public Event ReadAsyncEvent As ReadResultEventHandler Implements ICommunicationRemote.ReadAsyncEvent
        Public Event WriteAsyncEvent As CommunicationResultEventHandler Implements ICommunicationRemote.WriteAsyncEvent

        Private Event CreateEventStream(ByVal nSize As Integer) Implements ICommunicationRemote.CreateEventStream
        Public Event OnDisconnect(ByVal bNotifyGUI As Boolean) Implements ICommunicationRemote.OnDisconnect

        ''' <summary>
        ''' Setting this after events have started changes the thread used for the next batch only.
        ''' </summary>
        Public Property invokeControl() As System.Windows.Forms.Control Implements ICommunicationRemote.invokeControl
            Get
                Return m_ICSyncControl
            End Get
            Set(ByVal Value As System.Windows.Forms.Control)
                m_ICSyncControl = Value
            End Set
        End Property

        ''' <summary>
        ''' Typed delegate signatures so AddressOf can bind each overload of the stub's methods.
        ''' readWriteCompleteDeviceAsyncDelegate serves both the read and write complete-device
        ''' calls.
        ''' </summary>
        Private Delegate Function OpenConnectionDelegate(ByVal anValidate As TValidateType) As Boolean
        Private Delegate Function ProcessPackedRequestDelegate(ByVal aMessageStream As CMessageStream) As Boolean
        Private Delegate Function RaiseEventsDelegate(ByVal aMessageStream As CMessageStream) As Boolean
        Private Delegate Sub readAsync2Delegate(ByVal a_strRequestParameters As String(), ByVal a_strRequestParameterValues As String(), ByVal a_strItem As String)
        Private Delegate Sub readAsyncGroup2Delegate(ByVal a_strRequestParameters As String(), ByVal a_strRequestParameterValues As String(), ByVal a_strItems As String())
        Private Delegate Sub readAsyncGroupDelegate(ByVal a_strItems As String())
        Private Delegate Sub readWriteCompleteDeviceAsyncDelegate(ByVal a_ProgressDelegate As ProgressDelegate)
        Private Delegate Sub writeAsyncGroupDelegate(ByVal a_strItems As String(), ByVal a_strValues As String())

        ''' <summary>
        ''' The calls below go to the attached stub through AsyncCompletedInvoke, each with a
        ''' delegate bound on its first call.
        ''' </summary>
        Public Sub abortAllAsync() Implements ICommunicationRemote.abortAllAsync
            ' Each Static thunk is per instance and captures m_Communication as it is on first
            ' call. Calling before Attach binds to Nothing, and a later Attach does not rebind an
            ' already-created thunk.
            Static aAbortAllAsyncThunk As New MethodInvoker(AddressOf m_Communication.abortAllAsync)
            Me.AsyncCompletedInvoke(aAbortAllAsyncThunk, New Object() {}, Nothing)
        End Sub

        Public Sub readAsync(ByVal a_strItem As String) Implements ICommunicationRemote.readAsync
            Static aReadAsyncThunk As New SubStringDelegate(AddressOf m_Communication.readAsync)
            Me.AsyncCompletedInvoke(aReadAsyncThunk, New Object() {a_strItem}, Nothing)
        End Sub

        Public Sub readAsync(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItem As String) Implements ICommunicationRemote.readAsync
            ' Overloads need their own delegate type, so that AddressOf picks the three-argument
            ' readAsync and not the single-item one.
            Static aReadAsync2Thunk As New readAsync2Delegate(AddressOf m_Communication.readAsync)
            Me.AsyncCompletedInvoke(aReadAsync2Thunk, New Object() {a_strRequestParameters, a_strRequestParameterValues, a_strItem}, Nothing)
        End Sub

        Public Sub readAsyncGroup(ByVal a_strItems() As String) Implements ICommunicationRemote.readAsyncGroup
            Static aReadAsyncGroupThunk As New readAsyncGroupDelegate(AddressOf m_Communication.readAsyncGroup)
            Me.AsyncCompletedInvoke(aReadAsyncGroupThunk, New Object() {a_strItems}, Nothing)
        End Sub

        Public Sub readAsyncGroup(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItems() As String) Implements ICommunicationRemote.readAsyncGroup
            Static aReadAsyncGroup2Thunk As New readAsyncGroup2Delegate(AddressOf m_Communication.readAsyncGroup)
            Me.AsyncCompletedInvoke(aReadAsyncGroup2Thunk, New Object() {a_strRequestParameters, a_strRequestParameterValues, a_strItems}, Nothing)
        End Sub

        Public Sub readCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate) Implements ICommunicationRemote.readCompleteDeviceAsync
            Static aReadCompleteDeviceAsyncThunk As New readWriteCompleteDeviceAsyncDelegate(AddressOf m_Communication.readCompleteDeviceAsync)
            ' The progress delegate is passed through unchanged to the stub's
            ' readCompleteDeviceAsync.
            Me.AsyncCompletedInvoke(aReadCompleteDeviceAsyncThunk, New Object() {a_ProgressDelegate}, Nothing)
        End Sub

        Public Sub writeAsync(ByVal a_strItem As String, ByVal a_strValue As String) Implements ICommunicationRemote.writeAsync
            Static aWriteAsyncThunk As New SubStringStringDelegate(AddressOf m_Communication.writeAsync)
            Me.AsyncCompletedInvoke(aWriteAsyncThunk, New Object() {a_strItem, a_strValue}, Nothing)
        End Sub

        Public Sub writeAsyncGroup(ByVal a_strItems() As String, ByVal a_strValues() As String) Implements ICommunicationRemote.writeAsyncGroup
            Static aWriteAsyncGroupThunk As New writeAsyncGroupDelegate(AddressOf m_Communication.writeAsyncGroup)
            Me.AsyncCompletedInvoke(aWriteAsyncGroupThunk, New Object() {a_strItems, a_strValues}, Nothing)
        End Sub

        Public Sub writeCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate) Implements ICommunicationRemote.writeCompleteDeviceAsync
            Static aWriteCompleteDeviceAsyncThunk As New readWriteCompleteDeviceAsyncDelegate(AddressOf m_Communication.writeCompleteDeviceAsync)
            Me.AsyncCompletedInvoke(aWriteCompleteDeviceAsyncThunk, New Object() {a_ProgressDelegate}, Nothing)
        End Sub

        Public Function openConnection(ByVal anValidate As TValidateType) As Boolean Implements ICommunicationRemote.openConnection
            Static aOpenConnectionThunk As New OpenConnectionDelegate(AddressOf m_Communication.openConnection)
            ' False is passed as the third argument, and the boxed result is converted with CBool.
            Return CBool(Me.AsyncCompletedInvoke(aOpenConnectionThunk, New Object() {anValidate}, False))
        End Function

        Public Sub closeConnection() Implements ICommunicationRemote.closeConnection
            Static aCloseConnectionThunk As New MethodInvoker(AddressOf m_Communication.closeConnection)
            ' MethodInvoker fits because closeConnection takes no arguments and returns nothing.
            Me.AsyncCompletedInvoke(aCloseConnectionThunk, New Object() {}, Nothing)
        End Sub

    End Class

End Namespace
