' Presentation-side proxy for an application environment reached through an attached stub. Attach
' stores the typed stub, and then members reach it in one of two ways. Simple properties read it
' directly on the calling thread. Calls such as GetRawTable, ShowMessage, TraceMessage and
' GetConfigValue go through the base class's AsyncCompletedInvoke using per-instance Static
' delegates. Child proxies are made on demand: Communication reuses the per-channel cache in
' CRemoteCommunication.Create, while each GetPropertyStore call builds a new CRemotePropertyStore.
Imports System.Runtime.InteropServices
Imports MIDETRA.DTM.PrivateFunctions
Imports System.Windows.Forms
Imports MIDETRA.DTM.Remoting

Namespace Presentation

    <ComVisible(False)> _
    Public Class CRemoteFuncAppEnvironment
        Inherits CRemoteProxy
        Implements IAppEnvironment

        ''' <summary>
        ''' Nothing until Attach succeeds; every direct property read and every delegate binding
        ''' depends on it.
        ''' </summary>
        Private m_AppEnvironment As IAppEnvironment = Nothing

        Public Sub New(ByVal aCreator As CRemoteProxy)
            MyBase.New(aCreator)
        End Sub

        ''' <summary>
        ''' Passes this proxy as creator, so the communication proxy is keyed by this environment's
        ''' channel id. Repeat calls return the same cached instance, or Nothing if remote creation
        ''' fails.
        ''' </summary>
        Private Function CreateCommunication() As CRemoteCommunication
            Return (CRemoteCommunication.Create(Me))
        End Function

        ''' <summary>
        ''' Builds a new store every call with no caching. The flag is sent as text, so ("Settings",
        ''' True) becomes {"Settings", "True"}. Returns Nothing if CreateRemote fails.
        ''' </summary>
        Private Function CreatePropertyStore(ByVal a_strName As String, ByVal a_bPersistent As Boolean) As CRemotePropertyStore
            Dim aPropertyStore As New CRemotePropertyStore(Me)

            If aPropertyStore.CreateRemote(New String() {a_strName, a_bPersistent.ToString}) Then
                Return aPropertyStore
            End If

            Return (Nothing)
        End Function

        ''' <summary>
        ''' A stub lacking IAppEnvironment is refused with False before the base Attach runs.
        ''' </summary>
        Protected Overrides Function Attach(ByVal aStub As CRemoteStub) As Boolean
            Dim aOK As Boolean

            aOK = (TypeOf (aStub) Is IAppEnvironment)
            If (Not aOK) Then
                Return (aOK)
            End If

            m_AppEnvironment = CType(aStub, IAppEnvironment)
            Return (MyBase.Attach(aStub))
        End Function

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return (m_AppEnvironment)
            End Get
        End Property

        Public Overrides ReadOnly Property RemoteType() As System.Type
            Get
                Return (GetType(IAppEnvironment))
            End Get
        End Property

        Public ReadOnly Property ApplicationRemoteControl() As IApplicationRemoteControl Implements IAppEnvironment.ApplicationRemoteControl
            Get
                ' Direct reads like this run on the caller's thread and bypass
                ' AsyncCompletedInvoke. They need Attach to have succeeded first.
                Return m_AppEnvironment.ApplicationRemoteControl
            End Get
        End Property

        Public ReadOnly Property AppPath() As String Implements IAppEnvironment.AppPath
            Get
                Return m_AppEnvironment.AppPath
            End Get
        End Property

        Public ReadOnly Property Communication() As ICommunication Implements IAppEnvironment.Communication
            Get
                ' Not a stored value: each read goes through CreateCommunication and the channel
                ' cache.
                Return (Me.CreateCommunication)
            End Get
        End Property

        Public ReadOnly Property CurrentAction() As TCurrentAction Implements IAppEnvironment.CurrentAction
            Get
                Return m_AppEnvironment.CurrentAction
            End Get
        End Property

        Public Function GetPropertyStore(ByVal a_strName As String, ByVal a_bPersistent As Boolean) As IPropertyStore Implements IAppEnvironment.GetPropertyStore
            Return Me.CreatePropertyStore(a_strName, a_bPersistent)
        End Function

        Private Delegate Function GetRawTableDelegate(ByVal a_strTableName As String) As String(,)
        Public Function GetRawTable(ByVal a_strTableName As String) As String(,) Implements IAppEnvironment.GetRawTable
            ' The thunk captures m_AppEnvironment on first call, so a later re-attach does not
            ' redirect it. The boxed result is cast back to a two-dimensional string array.
            Static aGetRawTableThunk As New GetRawTableDelegate(AddressOf Me.m_AppEnvironment.GetRawTable)
            Return CType(Me.AsyncCompletedInvoke(aGetRawTableThunk, New Object() {a_strTableName}, Nothing), String(,))
        End Function

        Public Function GetDictionaryText(ByVal a_strKey As String) As String Implements IAppEnvironment.GetDictionaryText
            Static aGetDictionaryTextThunk As New FuncStringRetStringDelegate(AddressOf Me.m_AppEnvironment.GetDictionaryText)
            ' Nothing is passed as the third argument, and the result must be a String or Nothing
            ' for DirectCast to succeed.
            Return (DirectCast(Me.AsyncCompletedInvoke(aGetDictionaryTextThunk, New Object() {a_strKey}, Nothing), String))
        End Function

        Public Function GetObjectFromToken(ByVal a_strToken As String) As Object Implements IAppEnvironment.GetObjectFromToken
            ' Unlike the dictionary lookup, this goes straight to the stub without
            ' AsyncCompletedInvoke.
            Return (Me.m_AppEnvironment.GetObjectFromToken(a_strToken))
        End Function

        Public ReadOnly Property Language() As String Implements IAppEnvironment.Language
            Get
                Return (Me.m_AppEnvironment.Language)
            End Get
        End Property

        Public ReadOnly Property OperationPhase() As TOperationPhase Implements IAppEnvironment.OperationPhase
            Get
                Return (Me.m_AppEnvironment.OperationPhase)
            End Get
        End Property


        ''' <summary>
        ''' Signature used by ShowMessage below to bind the stub's ShowMessage.
        ''' </summary>
        Private Delegate Function ShowMessageDelegate(ByVal aMsgText As String, _
                                                      ByVal aTitle As String, _
                                                      ByVal aButtons As MessageBoxButtons, _
                                                      ByVal aIcon As MessageBoxIcon, _
                                                      ByVal aDefButton As MessageBoxDefaultButton) As DialogResult
        Public ReadOnly Property PrivateDialogEnabled() As Boolean Implements IAppEnvironment.PrivateDialogEnabled
            Get
                Return m_AppEnvironment.PrivateDialogEnabled
            End Get
        End Property


        Public ReadOnly Property AppropriateGuiLabel() As String Implements IAppEnvironment.AppropriateGuiLabel
            Get
                Return m_AppEnvironment.AppropriateGuiLabel
            End Get
        End Property

        Public Function ShowMessage(ByVal a_strMessage As String, _
                                    ByVal a_strCaption As String, _
                                    ByVal a_buttons As System.Windows.Forms.MessageBoxButtons, _
                                    ByVal a_Icon As System.Windows.Forms.MessageBoxIcon, _
                                    ByVal a_defaultButton As System.Windows.Forms.MessageBoxDefaultButton) As System.Windows.Forms.DialogResult Implements IAppEnvironment.ShowMessage
            Static aShowMessageThunk As New ShowMessageDelegate(AddressOf Me.m_AppEnvironment.ShowMessage)
            ' DialogResult.Cancel is passed as the third argument. DirectCast then unboxes the
            ' returned object as a DialogResult.
            Return DirectCast(Me.AsyncCompletedInvoke(aShowMessageThunk, _
                                                 New Object() {a_strMessage, a_strCaption, a_buttons, a_Icon, a_defaultButton}, _
                                                  DialogResult.Cancel), DialogResult)
        End Function

        Private Delegate Sub TraceMessageDelegate(ByVal a_strMessage As String, ByVal a_severity As TSeverity)
        Public Sub TraceMessage(ByVal a_strMessage As String, ByVal a_severity As TSeverity) Implements IAppEnvironment.TraceMessage
            ' No result is used, so Nothing is passed as the third argument.
            Static aTraceMessageThunk As New TraceMessageDelegate(AddressOf Me.m_AppEnvironment.TraceMessage)
            Me.AsyncCompletedInvoke(aTraceMessageThunk, _
                                     New Object() {a_strMessage, a_severity}, Nothing)
        End Sub


        Public ReadOnly Property SystemTag() As String Implements IAppEnvironment.SystemTag
            Get
                Return (Me.m_AppEnvironment.SystemTag)
            End Get
        End Property

        Public ReadOnly Property UserLevel() As Integer Implements IAppEnvironment.UserLevel
            Get
                Return m_AppEnvironment.UserLevel
            End Get
        End Property

        Public ReadOnly Property VersionInformationName() As String Implements IAppEnvironment.VersionInformationName
            Get
                Return m_AppEnvironment.VersionInformationName
            End Get
        End Property

        Private Delegate Function GetConfigValueDelegate(ByVal aKey As String, ByVal aDefaultValue As Object) As Object
        Public Function GetConfigValue(ByVal astrKey As String, ByVal aDefaultValue As Object) As Object Implements IAppEnvironment.GetConfigValue
            ' The caller's default value is forwarded to the stub as an argument. The returned
            ' object is passed back uncast, so callers must convert it themselves.
            Static aGetConfigValueThunk As New GetConfigValueDelegate(AddressOf Me.m_AppEnvironment.GetConfigValue)
            Return (Me.AsyncCompletedInvoke(aGetConfigValueThunk, _
                                            New Object() {astrKey, aDefaultValue}, Nothing))
        End Function


    End Class

End Namespace
