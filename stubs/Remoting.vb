' Stand-in for the remoting framework: proxy and stub live in one process, and message streams are
' handed over by reference.
Imports System.Threading

Namespace MIDETRA.DTM.Remoting

    Public Delegate Function FuncStringRetStringDelegate(ByVal astr As String) As String
    Public Delegate Sub SubStringDelegate(ByVal astr As String)
    Public Delegate Sub SubStringStringDelegate(ByVal astr1 As String, ByVal astr2 As String)

    ''' <summary>
    ''' Keyed entries of one message.
    ''' </summary>
    Public Class CMessageStream
        Private m_Entries As New Hashtable

        Public Sub Add(ByVal astrKey As String, ByVal aValue As Object)
            m_Entries(astrKey) = aValue
        End Sub

        ''' <summary>
        ''' Copies all entries of the other stream and returns how many it copied.
        ''' </summary>
        Public Function Add(ByVal aStream As CMessageStream) As Integer
            Add(aStream.m_Entries)
            Return aStream.m_Entries.Count
        End Function

        Public Sub Add(ByVal aEntries As IDictionary)
            For Each aEntry As DictionaryEntry In aEntries
                Add(CStr(aEntry.Key), aEntry.Value)
            Next
        End Sub

        Public ReadOnly Property Items(ByVal astrKey As String) As Object
            Get
                Return m_Entries(astrKey)
            End Get
        End Property

        Public ReadOnly Property StringItem(ByVal astrKey As String) As String
            Get
                Return CStr(m_Entries(astrKey))
            End Get
        End Property

        Public ReadOnly Property IntItem(ByVal astrKey As String) As Integer
            Get
                Return CInt(m_Entries(astrKey))
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Entries.Count
            End Get
        End Property

        Public Sub Clear()
            m_Entries.Clear()
        End Sub
    End Class

    Public Class CDictionaryStream
        Inherits CMessageStream
    End Class

    Public Class CPackedFormatter
        Inherits CMessageStream
    End Class

    Public Class CRemoteFormatter
        Public Shared Function StatementId(ByVal nIndex As Integer) As String
            Return "$Stmnt" & nIndex
        End Function

        Public Shared Function ArgumentId(ByVal nIndex As Integer) As String
            Return "$Arg" & nIndex
        End Function
    End Class

    ''' <summary>
    ''' Server side: wraps a local object and makes the stubs its proxies ask for.
    ''' </summary>
    Public MustInherit Class CRemoteStub
        Public Delegate Function CreatorDelegate(ByVal astrArgs() As String) As CRemoteStub

        Public Class TItem
            Public ReadOnly RemoteType As Type
            Public ReadOnly Creator As CreatorDelegate

            Public Sub New(ByVal aRemoteType As Type, ByVal aCreator As CreatorDelegate)
                RemoteType = aRemoteType
                Creator = aCreator
            End Sub
        End Class

        Friend m_Proxy As CRemoteProxy = Nothing

        Public MustOverride ReadOnly Property DispatchInterface() As Object

        Protected Overridable ReadOnly Property CreatorTable() As TItem()
            Get
                Return New TItem() {}
            End Get
        End Property

        Friend Function CreateStub(ByVal aRemoteType As Type, ByVal astrArgs() As String) As CRemoteStub
            For Each aItem As TItem In CreatorTable
                If aItem.RemoteType Is aRemoteType Then Return aItem.Creator(astrArgs)
            Next
            Return Nothing
        End Function

        Public Overridable Function ProcessPackedRequest(ByVal aMessageStream As CMessageStream) As Boolean
            Return True
        End Function

        Public Overridable Function ProcessPackedResponse(ByVal aMessageStream As CMessageStream) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Sends a message from this stub to its proxy and returns the proxy's answer.
        ''' </summary>
        Protected Function ProcessStream(ByVal aMessageStream As CMessageStream) As Boolean
            Dim aProxy As CRemoteProxy = m_Proxy
            If aProxy Is Nothing OrElse Not ProcessPackedRequest(aMessageStream) Then Return False
            Return aProxy.ProcessPackedRequest(aMessageStream)
        End Function
    End Class

    ''' <summary>
    ''' Client side: stands for the object behind one stub, created through the stub of its creator.
    ''' </summary>
    Public MustInherit Class CRemoteProxy
        Implements IDisposable

        Private m_Creator As CRemoteProxy = Nothing
        Private m_Stub As CRemoteStub = Nothing

        Public ReadOnly ChannelId As String

        Public Sub New(ByVal aCreator As CRemoteProxy)
            m_Creator = aCreator
            ChannelId = aCreator.ChannelId
        End Sub

        Protected Sub New(ByVal astrChannelId As String)
            ChannelId = astrChannelId
        End Sub

        Public MustOverride ReadOnly Property DispatchInterface() As Object
        Public MustOverride ReadOnly Property RemoteType() As Type

        Public Function CreateRemote() As Boolean
            Return CreateRemote(Nothing)
        End Function

        Public Function CreateRemote(ByVal astrArgs() As String) As Boolean
            Dim aStub As CRemoteStub = m_Creator.m_Stub.CreateStub(RemoteType, astrArgs)
            If aStub Is Nothing OrElse Not Attach(aStub) Then Return False
            Return CreateWellKnownObjects()
        End Function

        Protected Overridable Function Attach(ByVal aStub As CRemoteStub) As Boolean
            m_Stub = aStub
            aStub.m_Proxy = Me
            Return True
        End Function

        Protected Overridable Function CreateWellKnownObjects() As Boolean
            Return True
        End Function

        Public Overridable Function ProcessPackedRequest(ByVal aMessageStream As CMessageStream) As Boolean
            Return True
        End Function

        Public Overridable Function ProcessPackedResponse(ByVal aMessageStream As CMessageStream) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Sends a message from this proxy to its stub, which answers into the same stream.
        ''' </summary>
        Protected Function ProcessStream(ByVal aMessageStream As CMessageStream) As Boolean
            If Not ProcessPackedRequest(aMessageStream) Then Return False
            m_Stub.ProcessPackedResponse(aMessageStream)
            Return ProcessPackedResponse(aMessageStream)
        End Function

        Public Overridable Sub UnMarshal()
            If m_Stub IsNot Nothing Then m_Stub.m_Proxy = Nothing
            m_Stub = Nothing
        End Sub

        Protected Sub IDisposable_Dispose() Implements IDisposable.Dispose
            UnMarshal()
        End Sub

        Protected Sub TraceError(ByVal astrMessage As String)
            Trace.WriteLine(astrMessage, [GetType]().Name)
        End Sub

        ''' <summary>
        ''' Runs the delegate on a worker thread and waits for it only when bWait is True. An
        ''' exception is traced, and the result is then aDefault.
        ''' </summary>
        Private Function Invoke(ByVal aDelegate As [Delegate], ByVal aArgs() As Object, ByVal bWait As Boolean, ByVal aDefault As Object) As Object
            Dim aResult As Object = aDefault
            Dim aWorker As New Thread(Sub()
                                          Try
                                              aResult = aDelegate.DynamicInvoke(aArgs)
                                          Catch ex As Exception
                                              TraceError(If(ex.InnerException, ex).Message)
                                          End Try
                                      End Sub)
            aWorker.IsBackground = True
            aWorker.Start()
            If bWait Then aWorker.Join()
            Return aResult
        End Function

        Protected Sub AsyncInvoke(ByVal aDelegate As [Delegate], ByVal aArgs() As Object, ByVal bWait As Boolean)
            Invoke(aDelegate, aArgs, bWait, Nothing)
        End Sub

        Protected Function AsyncCompletedInvoke(ByVal aDelegate As [Delegate], ByVal aArgs() As Object, ByVal aDefault As Object) As Object
            Return Invoke(aDelegate, aArgs, True, aDefault)
        End Function
    End Class

    ''' <summary>
    ''' The start of a channel: a root proxy over a root stub that creates what its table names.
    ''' </summary>
    Public Class CRemoteChannel
        Inherits CRemoteProxy

        Public Sub New(ByVal astrChannelId As String, ByVal aCreatorTable() As CRemoteStub.TItem)
            MyBase.New(astrChannelId)
            Attach(New CRootStub(aCreatorTable))
        End Sub

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property RemoteType() As Type
            Get
                Return Nothing
            End Get
        End Property

        Private Class CRootStub
            Inherits CRemoteStub

            Private m_CreatorTable() As TItem

            Public Sub New(ByVal aCreatorTable() As TItem)
                m_CreatorTable = aCreatorTable
            End Sub

            Protected Overrides ReadOnly Property CreatorTable() As TItem()
                Get
                    Return m_CreatorTable
                End Get
            End Property

            Public Overrides ReadOnly Property DispatchInterface() As Object
                Get
                    Return Nothing
                End Get
            End Property
        End Class
    End Class

End Namespace
