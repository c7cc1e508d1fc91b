' Exposes an IAppEnvironment to remote callers: every IAppEnvironment member is forwarded
' unchanged to the wrapped environment, and CreatorTable lists factories that build further stubs
' for objects the environment hands out. A communication stub is built from the environment's
' Communication object, and a property-store stub from GetPropertyStore, using a name and a
' persistence flag passed as strings. The forwarding members, Communication and GetPropertyStore
' included, return the wrapped environment's own objects, not stubs.
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Remoting
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports System.Runtime.InteropServices

Namespace Business
    <ComVisible(False)> Public Class CRemoteFuncAppEnvironment
        Inherits CRemoteStub
        Implements IAppEnvironment

        ''' <summary>
        ''' Pairs each interface type with the function that builds its stub, handed to CRemoteStub
        ''' through the CreatorTable override. The delegates are bound in the field initializer,
        ''' before the constructor sets m_AppEnvironment; this works because the factories read that
        ''' field only when invoked.
        ''' </summary>
        Private m_CreatorTable() As TItem = {New TItem(GetType(ICommunicationRemote), AddressOf CreateCommunication), _
                                             New TItem(GetType(IPropertyStore), AddressOf CreatePropertyStore)}

        Public Sub New(ByVal aAppEnvironment As IAppEnvironment)
            m_AppEnvironment = aAppEnvironment
        End Sub

        Private Function CreateCommunication(ByVal astrArgs() As String) As CRemoteStub
            ' Returns Nothing when the environment's communication object does not implement
            ' ICommunicationRemote; otherwise each call builds a new CRemoteCommunication, which
            ' hooks its events when constructed.
            If TypeOf m_AppEnvironment.Communication Is ICommunicationRemote = False Then Return Nothing
            Return New CRemoteCommunication(m_AppEnvironment.Communication)
        End Function

        Private Function CreatePropertyStore(ByVal astrArgs() As String) As CRemoteStub
            ' Expects exactly two strings, a store name and a persistence flag; Nothing or any
            ' other count yields Nothing.
            If (astrArgs Is Nothing) OrElse (astrArgs.Length <> 2) Then Return Nothing
            ' Case-insensitive match against Boolean.TrueString: "true" or "TRUE" gives a
            ' persistent store, while "1" or "yes" give a non-persistent one.
            Dim bPersistent As Boolean = (String.Compare(astrArgs(1), Boolean.TrueString, True) = 0)
            Dim astore As IPropertyStore = m_AppEnvironment.GetPropertyStore(astrArgs(0), bPersistent)
            ' Wraps whatever GetPropertyStore returned in a CRemotePropertyStore, with no check
            ' for Nothing.
            Return New CRemotePropertyStore(astore)
        End Function

        Protected Overrides ReadOnly Property CreatorTable() As TItem()
            Get
                Return m_CreatorTable
            End Get
        End Property

        ''' <summary>
        ''' Exposes the wrapped environment, not this stub.
        ''' </summary>
        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_AppEnvironment
            End Get
        End Property

        ''' <summary>
        ''' Set only by the constructor; a class-level Dim makes the field Private.
        ''' </summary>
        Dim m_AppEnvironment As IAppEnvironment = Nothing

        ''' <summary>
        ''' This and each member below forward the call to the wrapped environment and return its
        ''' result unchanged.
        ''' </summary>
        Public ReadOnly Property ApplicationRemoteControl() As IApplicationRemoteControl Implements IAppEnvironment.ApplicationRemoteControl
            Get
                Return m_AppEnvironment.ApplicationRemoteControl
            End Get
        End Property

        Public ReadOnly Property AppPath() As String Implements IAppEnvironment.AppPath
            Get
                Return m_AppEnvironment.AppPath
            End Get
        End Property

        ''' <summary>
        ''' Returns the environment's own communication object; remote callers get a
        ''' CRemoteCommunication wrapper only through the CreatorTable factory.
        ''' </summary>
        Public ReadOnly Property Communication() As ICommunication Implements IAppEnvironment.Communication
            Get
                Return m_AppEnvironment.Communication
            End Get
        End Property

        Public ReadOnly Property CurrentAction() As TCurrentAction Implements IAppEnvironment.CurrentAction
            Get
                Return m_AppEnvironment.CurrentAction
            End Get
        End Property

        ''' <summary>
        ''' Unlike CreatePropertyStore, this takes a real Boolean flag and returns the environment's
        ''' store without wrapping it.
        ''' </summary>
        Public Function GetPropertyStore(ByVal a_strName As String, ByVal a_bPersistent As Boolean) As IPropertyStore Implements IAppEnvironment.GetPropertyStore
            Return m_AppEnvironment.GetPropertyStore(a_strName, a_bPersistent)
        End Function

        Public Function GetRawTable(ByVal a_strTableName As String) As String(,) Implements IAppEnvironment.GetRawTable
            Return m_AppEnvironment.GetRawTable(a_strTableName)
        End Function

        Public Function GetDictionaryText(ByVal a_strKey As String) As String Implements IAppEnvironment.GetDictionaryText
            Return m_AppEnvironment.GetDictionaryText(a_strKey)
        End Function

        Public Function GetObjectFromToken(ByVal a_strToken As String) As Object Implements IAppEnvironment.GetObjectFromToken
            Return m_AppEnvironment.GetObjectFromToken(a_strToken)
        End Function

        Public ReadOnly Property Language() As String Implements IAppEnvironment.Language
            Get
                Return m_AppEnvironment.Language
            End Get
        End Property

        Public ReadOnly Property OperationPhase() As TOperationPhase Implements IAppEnvironment.OperationPhase
            Get
                Return m_AppEnvironment.OperationPhase
            End Get
        End Property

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

        ''' <summary>
        ''' The message box is shown by the wrapped environment, and its DialogResult is passed back
        ''' unchanged.
        ''' </summary>
        Public Function ShowMessage(ByVal a_strMessage As String, ByVal a_strCaption As String, ByVal a_buttons As System.Windows.Forms.MessageBoxButtons, ByVal a_Icon As System.Windows.Forms.MessageBoxIcon, ByVal a_defaultButton As System.Windows.Forms.MessageBoxDefaultButton) As System.Windows.Forms.DialogResult Implements IAppEnvironment.ShowMessage
            Return m_AppEnvironment.ShowMessage(a_strMessage, a_strCaption, a_buttons, a_Icon, a_defaultButton)
        End Function

        Public Sub TraceMessage(ByVal a_strMessage As String, ByVal a_severity As TSeverity) Implements IAppEnvironment.TraceMessage
            m_AppEnvironment.TraceMessage(a_strMessage, a_severity)
        End Sub

        Public ReadOnly Property SystemTag() As String Implements IAppEnvironment.SystemTag
            Get
                Return m_AppEnvironment.SystemTag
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

        ''' <summary>
        ''' aDefaultValue is passed through untouched, so the wrapped environment alone decides when
        ''' it is returned.
        ''' </summary>
        Public Function GetConfigValue(ByVal astrKey As String, ByVal aDefaultValue As Object) As Object Implements IAppEnvironment.GetConfigValue
            Return m_AppEnvironment.GetConfigValue(astrKey, aDefaultValue)
        End Function
    End Class
End Namespace
