' Exposes an IPropertyStore through the remoting stub, which dispatches to the wrapped store. The
' class also implements IPropertyStore by forwarding each member unchanged to that store. These
' members are Private, so callers can reach them only through the interface.
Option Strict On

Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Remoting

Namespace Business

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemotePropertyStore
        Inherits CRemoteStub
        Implements IPropertyStore

        Private m_PropertyStore As IPropertyStore = Nothing

        Public Sub New(ByVal aPropertyStore As IPropertyStore)
            m_PropertyStore = aPropertyStore
        End Sub


        ''' <summary>
        ''' Returns the wrapped store rather than this wrapper, so dispatch goes straight to the
        ''' underlying object.
        ''' </summary>
        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_PropertyStore
            End Get
        End Property

        Private Function AddListener(ByVal aReceiverId As String, ByVal aReceiver As DAsyncReceiver) As Boolean Implements IPropertyStore.AddListener
            Return m_PropertyStore.AddListener(aReceiverId, aReceiver)
        End Function

        Private ReadOnly Property Data() As System.Collections.IDictionary Implements IPropertyStore.Data
            Get
                Return m_PropertyStore.Data
            End Get
        End Property

        Private Sub Notify(ByVal aOriginatorId As String, ByVal aMsg As String) Implements IPropertyStore.Notify
            m_PropertyStore.Notify(aOriginatorId, aMsg)
        End Sub

        Private Sub RemoveListener(ByVal aReceiverId As String) Implements IPropertyStore.RemoveListener
            m_PropertyStore.RemoveListener(aReceiverId)
        End Sub
    End Class




End Namespace
