' Client-side proxy for a property store that forwards calls to the attached stub through
' AsyncCompletedInvoke; Data alone is read directly. The stub is never given a caller's receiver:
' it gets OnNotify, while each caller's receiver is kept locally under its receiver id. OnNotify
' looks that id up and forwards the message. The Static delegates bind to m_PropertyStore on first
' use, so Attach must come first.
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.Remoting
Imports MIDETRA.DTM.PrivateFunctions

Namespace Presentation
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRemotePropertyStore
  Inherits CRemoteProxy
  Implements IPropertyStore

#Region "private objects"
  Private m_PropertyStore As IPropertyStore = Nothing
  ''' <summary>
  ''' Receiver id to caller's DAsyncReceiver; entries are added only after the stub accepts, and
  ''' removed by RemoveListener and UnMarshal.
  ''' </summary>
  Private m_Listeners As Hashtable = Nothing
#End Region

#Region "construction"
  Public Sub New(ByVal aCreator As CRemoteProxy)
    MyBase.New(aCreator)
    m_Listeners = New Hashtable
  End Sub
#End Region

#Region "private and secure methods"
  ''' <summary>
  ''' Stubs that do not implement IPropertyStore are refused without reaching the base class.
  ''' </summary>
  Protected Overrides Function Attach(ByVal aStub As CRemoteStub) As Boolean
    If TypeOf (aStub) Is IPropertyStore Then
      m_PropertyStore = CType(aStub, IPropertyStore)
      Return MyBase.Attach(aStub)
    End If
    Return False
  End Function

  ''' <summary>
  ''' After this the table is empty, so any late notification finds no receiver and is dropped.
  ''' </summary>
  Public Overrides Sub UnMarshal()
    MyBase.UnMarshal()
    m_Listeners.Clear()
    m_PropertyStore = Nothing
  End Sub

  Public Overrides ReadOnly Property DispatchInterface() As Object
    Get
      Return m_PropertyStore
    End Get
  End Property

  Public Overrides ReadOnly Property RemoteType() As System.Type
    Get
      Return GetType(IPropertyStore)
    End Get
  End Property
#End Region

#Region "protected, private callbacks"
  ''' <summary>
  ''' A missing key reads as Nothing from the Hashtable, so messages for unknown or removed ids are
  ''' ignored.
  ''' </summary>
  Public Sub OnNotify(ByVal aOriginatorId As String, ByVal aReceiverId As String, ByVal aMessage As String)
    Dim pAsyncReceiver As DAsyncReceiver = CType(m_Listeners(aReceiverId), DAsyncReceiver)
    If pAsyncReceiver Is Nothing Then
      Exit Sub
    End If
    pAsyncReceiver(aOriginatorId, aReceiverId, aMessage)
  End Sub
#End Region

#Region "IPropertyStore implementation"
  ''' <summary>
  ''' The receiver is stored only when the stub returns True; adding the same id again replaces the
  ''' earlier receiver.
  ''' </summary>
  Public Function AddListener(ByVal aReceiverId As String, ByVal aReceiver As DAsyncReceiver) As Boolean Implements IPropertyStore.AddListener
    'callback to get events from stub
    Static pNotifyReceiver As DAsyncReceiver = AddressOf OnNotify
    ' Both Static delegates are created on the first call and then reused for every later call on
    ' this instance.
    Static pAddListenerFunc As FuncStringDAsyncReceiverRetBooleanDelegate = AddressOf m_PropertyStore.AddListener
    Dim pRes As Object = AsyncCompletedInvoke(pAddListenerFunc, New Object() {aReceiverId, pNotifyReceiver}, False)
    If CBool(pRes) Then
      m_Listeners(aReceiverId) = aReceiver
      Return True
    Else
      Return False
    End If
  End Function

  Public ReadOnly Property Data() As System.Collections.IDictionary Implements IPropertyStore.Data
    Get
      Return m_PropertyStore.Data
    End Get
  End Property

  Public Sub Notify(ByVal aOriginatorId As String, ByVal aMsg As String) Implements IPropertyStore.Notify
    Static pNotifyProc As SubStringStringDelegate = AddressOf m_PropertyStore.Notify
    AsyncCompletedInvoke(pNotifyProc, New Object() {aOriginatorId, aMsg}, Nothing)
  End Sub

  ''' <summary>
  ''' The local entry is removed after the remote call whatever its outcome; removing an unknown id
  ''' is a no-op.
  ''' </summary>
  Public Sub RemoveListener(ByVal aReceiverId As String) Implements IPropertyStore.RemoveListener
    Static pRemoveListenerProc As SubStringDelegate = AddressOf m_PropertyStore.RemoveListener
    AsyncCompletedInvoke(pRemoveListenerProc, New Object() {aReceiverId}, Nothing)
    m_Listeners.Remove(aReceiverId)

  End Sub
#End Region

#Region "embedded"
  ''' <summary>
  ''' Matches AddListener's signature so it can be passed to AsyncCompletedInvoke.
  ''' </summary>
  Private Delegate Function FuncStringDAsyncReceiverRetBooleanDelegate(ByVal aStr1 As String, ByVal aArg2 As DAsyncReceiver) As Boolean
#End Region

End Class
End Namespace
