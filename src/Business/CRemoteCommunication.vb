' Adapts an ICommunicationRemote object for remote use: calls made on it are forwarded unchanged
' to the wrapped object, while that object's error, read and write completion events are packed
' into a shared dictionary stream and handed on in batches. A batch is opened by CreateEventStream
' with its expected size, or on demand with size one. Each handled event is packed under a
' statement key and an argument key for its index, and once the count reaches the size a
' $RaiseEvents request goes to the inherited ProcessStream. Given a request whose $Method is one
' this class sends, ProcessPackedRequest appends the pending stream to that message. The shared
' Pack and Unpack functions are the two halves of the event encoding, turning event arguments into
' object arrays and back.
Imports MIDETRA.DTM.PrivateFunctions
Imports System.Runtime.InteropServices

Namespace Business
    <ComVisible(False)> Public Class CRemoteCommunication
        Inherits MIDETRA.DTM.Remoting.CRemoteStub
        Implements ICommunicationRemote

        ''' <summary>
        ''' $Method value of a request that delivers a batch of packed events; MTDDISCONNECTEVENT
        ''' below plays the same role for a disconnect, and ProcessPackedRequest accepts only these
        ''' two.
        ''' </summary>
        Public Const MTDRAISEEVENTS As String = "$RaiseEvents"
        ''' <summary>
        ''' Statement names stored per event index beside the argument array; PackArg accepts a name
        ''' only if it is listed in m_Events.
        ''' </summary>
        Public Const STMNTERRORASYNCEVENT As String = "$ErrorAsyncEvent"
        Public Const STMNTREADASYNCEVENT As String = "$ReadAsyncEvent"
        Public Const STMNTWRITEASYNCEVENT As String = "$WriteAsyncEvent"
        Public Const MTDDISCONNECTEVENT As String = "$DisconnectEvent"

        ' *****************************************************************************************
        ' *** Member Variables ********************************************************************
        ' *****************************************************************************************


        Private m_nCount As Integer = -1
        ''' <summary>
        ''' m_nSize is the number of events the open batch expects and 0 when no batch is open,
        ''' which each event handler tests; m_nCount is the next index to pack and sits at -1
        ''' between batches.
        ''' </summary>
        Private m_nSize As Integer = 0
        ''' <summary>
        ''' Holds the packed statements of the current batch; it is cleared when a batch opens and
        ''' on a notified disconnect, and appended to outgoing messages by ProcessPackedRequest.
        ''' </summary>
        Private m_Stream As New MIDETRA.DTM.Remoting.CDictionaryStream


        ' *****************************************************************************************
        ' *** Construction & Destruction **********************************************************
        ' *****************************************************************************************


        Public Sub New(ByVal aCommunication As ICommunicationRemote)
            ' Assigning the WithEvents field hooks the Handles methods below to aCommunication's
            ' events, so batching starts as soon as the stub exists.
            m_Communication = aCommunication
        End Sub


        ' *****************************************************************************************
        ' *** Private Functions *******************************************************************
        ' *****************************************************************************************


        Private Sub RaiseOnComplete()
            ' Called after each successfully packed event. With nSize = 3, events go to indices 0,
            ' 1 and 2; after the third, m_nCount is 3 and the batch is raised. An event that comes
            ' with no open batch opens a batch of one, so it is packed at index 0 and raised at once.
            m_nCount += 1
            If m_nCount < m_nSize Then Return

            ' The request itself carries only $Method; the packed events stay in m_Stream, which
            ' ProcessPackedRequest appends when it sees this method.
            Dim aRaiseEvents As New MIDETRA.DTM.Remoting.CPackedFormatter()
            aRaiseEvents.Add("$Method", MTDRAISEEVENTS)
            ProcessStream(aRaiseEvents)

            ' Back to the no-batch state; m_Stream keeps its contents and is only cleared when the
            ' next batch opens.
            m_nCount = -1
            m_nSize = 0
        End Sub


        ' *****************************************************************************************
        ' *** Private Communication Events ********************************************************
        ' *****************************************************************************************


        Private Sub m_Communication_CreateEventStream(ByVal nSize As Integer) Handles m_Communication.CreateEventStream
            ' Example: with nSize 2, m_Stream is reset to hold $StmntCount 2, a read event is
            ' packed at index 0, a write at index 1, and RaiseOnComplete then sends the batch.
            ' Calling this while a batch is still open discards the events already packed. With
            ' nSize 0 no batch counts as open, so the next event opens a batch of one.
            m_nCount = 0
            m_nSize = nSize

            m_Stream.Clear()
            m_Stream.Add("$StmntCount", m_nSize)
        End Sub


        Private Sub m_Communication_ErrorAsyncEvent(ByVal a_args As MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs) Handles m_Communication.ErrorAsyncEvent
            ' If packing fails, m_nCount is not advanced, so the same index is reused by the next
            ' event and the batch stays open.
            If m_nSize = 0 Then m_Communication_CreateEventStream(1)
            If PackArg(m_nCount, STMNTERRORASYNCEVENT, a_args, m_Stream) = False Then Return
            RaiseOnComplete()
        End Sub


        Private Sub m_Communication_ReadAsyncEvent(ByVal a_args As MIDETRA.DTM.PrivateFunctions.IReadItemEventArgs) Handles m_Communication.ReadAsyncEvent
            ' Same pattern as the error handler; PackReadArg also carries the read value slots.
            If m_nSize = 0 Then m_Communication_CreateEventStream(1)
            If PackReadArg(m_nCount, a_args, m_Stream) = False Then Return
            RaiseOnComplete()
        End Sub


        Private Sub m_Communication_WriteAsyncEvent(ByVal a_args As MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs) Handles m_Communication.WriteAsyncEvent
            ' Same pattern as the error handler, with the write statement name.
            If m_nSize = 0 Then m_Communication_CreateEventStream(1)
            If PackArg(m_nCount, STMNTWRITEASYNCEVENT, a_args, m_Stream) = False Then Return
            RaiseOnComplete()
        End Sub

        Private Sub m_Communication_OnDisconnect(ByVal bNotifyGUI As Boolean) Handles m_Communication.OnDisconnect
            If bNotifyGUI Then
                ' Pending packed events are dropped, so when ProcessPackedRequest sees this
                ' disconnect request it appends an empty stream; m_nCount and m_nSize are not
                ' reset here.
                m_Stream.Clear()
                Dim aDisconnect As New MIDETRA.DTM.Remoting.CPackedFormatter
                aDisconnect.Add("$Method", MTDDISCONNECTEVENT)
                ProcessStream(aDisconnect)
            End If

            ' Clearing the WithEvents field unhooks the handlers, so no further events are packed;
            ' the forwarding members below dereference this field and need it set.
            m_Communication = Nothing
        End Sub


        ' *****************************************************************************************
        ' *** Public Functions ********************************************************************
        ' *****************************************************************************************


        Public Shared Function PackArg(ByVal nIndex As Integer, ByVal astrStatement As String, ByVal aEventArg As MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs, ByVal aMessageStream As MIDETRA.DTM.Remoting.CMessageStream) As Boolean
            Try
                ' Only statement names listed in m_Events are packed; any other name returns False
                ' and adds nothing.
                If Array.IndexOf(m_Events, astrStatement) = -1 Then Return False

                Dim aArg As New CRemoteCommunicationArg(aEventArg)
                ' Keys come from CRemoteFormatter for nIndex, so UnpackArg must be called with the
                ' same index to find the argument array.
                aMessageStream.Add(MIDETRA.DTM.Remoting.CRemoteFormatter.StatementId(nIndex), astrStatement)
                aMessageStream.Add(MIDETRA.DTM.Remoting.CRemoteFormatter.ArgumentId(nIndex), aArg.ToStream)
                Return True
            Catch ex As Exception
            End Try
            ' Any exception is swallowed and reported as False, so the caller does not advance its
            ' count; an exception after the first Add leaves the statement key in the stream
            ' without its argument.
            Return False
        End Function


        ''' <summary>
        ''' Unlike PackArg, the statement name is fixed to STMNTREADASYNCEVENT and not checked
        ''' against m_Events, and the argument array has eight slots instead of six.
        ''' </summary>
        Public Shared Function PackReadArg(ByVal nIndex As Integer, ByVal aEventArg As MIDETRA.DTM.PrivateFunctions.IReadItemEventArgs, ByVal aMessageStream As MIDETRA.DTM.Remoting.CMessageStream) As Boolean
            Try
                Dim aArg As New CRemoteCommunicationReadArg(aEventArg)

                aMessageStream.Add(MIDETRA.DTM.Remoting.CRemoteFormatter.StatementId(nIndex), STMNTREADASYNCEVENT)
                aMessageStream.Add(MIDETRA.DTM.Remoting.CRemoteFormatter.ArgumentId(nIndex), aArg.ToStream)
                Return True
            Catch ex As Exception
            End Try
            Return False
        End Function


        ''' <summary>
        ''' Wraps the object array stored under the argument key for nIndex without checking its
        ''' length or element types; any exception, such as a stored value that is not an object
        ''' array, yields Nothing.
        ''' </summary>
        Public Shared Function UnpackArg(ByVal nIndex As Integer, ByVal aMessageStream As MIDETRA.DTM.Remoting.CMessageStream) As MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs
            Try
                Dim aArgs() As Object = aMessageStream.Items(MIDETRA.DTM.Remoting.CRemoteFormatter.ArgumentId(nIndex))
                Return New CRemoteCommunicationArg(aArgs)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function


        ''' <summary>
        ''' Read counterpart of UnpackArg; the array must follow CRemoteCommunicationReadArg's
        ''' eight-slot layout, which is only tested when a property is read.
        ''' </summary>
        Public Shared Function UnpackReadArg(ByVal nIndex As Integer, ByVal aMessageStream As MIDETRA.DTM.Remoting.CMessageStream) As MIDETRA.DTM.PrivateFunctions.IReadItemEventArgs
            Try
                Dim aArgs() As Object = aMessageStream.Items(MIDETRA.DTM.Remoting.CRemoteFormatter.ArgumentId(nIndex))
                Return New CRemoteCommunicationReadArg(aArgs)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function


        ' *****************************************************************************************
        ' *** Properties **************************************************************************
        ' *****************************************************************************************


        Private WithEvents m_Communication As ICommunicationRemote = Nothing


        Public Overrides Function ProcessPackedRequest(ByVal aMessageStream As MIDETRA.DTM.Remoting.CMessageStream) As Boolean
            Dim strMethod As String = aMessageStream.StringItem("$Method")
            ' Any other $Method returns False without touching the message.
            If (strMethod <> MTDRAISEEVENTS) AndAlso (strMethod <> MTDDISCONNECTEVENT) Then Return False
            ' Success means the count returned by Add equals m_Stream.Count.
            Return (aMessageStream.Add(m_Stream) = m_Stream.Count)
        End Function


        ''' <summary>
        ''' Exposes the wrapped object, not this stub.
        ''' </summary>
        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_Communication
            End Get
        End Property


        ' *****************************************************************************************
        ' *** Implements ICommunicationRemote *****************************************************
        ' *****************************************************************************************


        Private Shared m_Events() As String = {STMNTERRORASYNCEVENT, _
                                               STMNTREADASYNCEVENT, _
                                               STMNTWRITEASYNCEVENT, _
                                               MTDDISCONNECTEVENT}


        Public Event CreateEventStream(ByVal nSize As Integer) Implements ICommunicationRemote.CreateEventStream
        Public Event OnDisconnect(ByVal bNotifyGUI As Boolean) Implements ICommunicationRemote.OnDisconnect


        ''' <summary>
        ''' This and each ICommunication member below forward straight to the wrapped object and
        ''' return its result unchanged.
        ''' </summary>
        Public Sub abortAllAsync() Implements MIDETRA.DTM.PrivateFunctions.ICommunication.abortAllAsync
            m_Communication.abortAllAsync()
        End Sub

        Public Event ErrorAsyncEvent(ByVal a_args As MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.ErrorAsyncEvent
        ''' <summary>
        ''' Always reports Nothing; assigned values are discarded rather than passed to the wrapped
        ''' object.
        ''' </summary>
        Public Property invokeControl() As System.Windows.Forms.Control Implements MIDETRA.DTM.PrivateFunctions.ICommunication.invokeControl
            Get
                Return Nothing
            End Get
            Set(ByVal Value As System.Windows.Forms.Control)
            End Set
        End Property

        Public Sub readAsync(ByVal a_strItem As String) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.readAsync
            m_Communication.readAsync(a_strItem)
        End Sub

        Public Sub readAsync(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItem As String) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.readAsync
            m_Communication.readAsync(a_strRequestParameters, a_strRequestParameterValues, a_strItem)
        End Sub

        Public Event ReadAsyncEvent(ByVal a_args As MIDETRA.DTM.PrivateFunctions.IReadItemEventArgs) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.ReadAsyncEvent

        Public Sub readAsyncGroup(ByVal a_strItems() As String) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.readAsyncGroup
            m_Communication.readAsyncGroup(a_strItems)
        End Sub

        Public Sub readAsyncGroup(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItems() As String) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.readAsyncGroup
            m_Communication.readAsyncGroup(a_strRequestParameters, a_strRequestParameterValues, a_strItems)
        End Sub

        Public Sub readCompleteDeviceAsync(ByVal a_ProgressDelegate As MIDETRA.DTM.PrivateFunctions.ProgressDelegate) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.readCompleteDeviceAsync
            m_Communication.readCompleteDeviceAsync(a_ProgressDelegate)
        End Sub

        Public Sub writeAsync(ByVal a_strItem As String, ByVal a_strValue As String) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.writeAsync
            m_Communication.writeAsync(a_strItem, a_strValue)
        End Sub

        Public Event WriteAsyncEvent(ByVal a_args As MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.WriteAsyncEvent

        Public Sub writeAsyncGroup(ByVal a_strItems() As String, ByVal a_strValues() As String) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.writeAsyncGroup
            m_Communication.writeAsyncGroup(a_strItems, a_strValues)
        End Sub

        Public Sub writeCompleteDeviceAsync(ByVal a_ProgressDelegate As MIDETRA.DTM.PrivateFunctions.ProgressDelegate) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.writeCompleteDeviceAsync
            m_Communication.writeCompleteDeviceAsync(a_ProgressDelegate)
        End Sub

        Public Function openConnection(ByVal anValidate As MIDETRA.DTM.PrivateFunctions.TValidateType) As Boolean Implements MIDETRA.DTM.PrivateFunctions.ICommunication.openConnection
            Return m_Communication.openConnection(anValidate)
        End Function

        ''' <summary>
        ''' Only forwards the call; m_Communication stays set and its events stay hooked until
        ''' OnDisconnect clears it.
        ''' </summary>
        Public Sub closeConnection() Implements MIDETRA.DTM.PrivateFunctions.ICommunication.closeConnection
            m_Communication.closeConnection()
        End Sub
    End Class
End Namespace
