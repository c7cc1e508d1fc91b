' Stand-in for the host's private-function interfaces, delegates and enums: only what this library
' and its tests use.
Imports System.Windows.Forms

Namespace MIDETRA.DTM.PrivateFunctions

    Public Delegate Sub CommunicationResultEventHandler(ByVal a_args As ICommunicationItemEventArgs)
    Public Delegate Sub ReadResultEventHandler(ByVal a_args As IReadItemEventArgs)
    Public Delegate Sub ProgressDelegate(ByVal a_nPercent As Integer)
    Public Delegate Sub DAsyncReceiver(ByVal aOriginatorId As String, ByVal aReceiverId As String, ByVal aMessage As String)

    Public Enum TResponseCodeClass
        Success
        [Error]
    End Enum

    Public Enum TValidateType
        None
        Validate
    End Enum

    Public Enum TCurrentAction
        Idle
        Online
    End Enum

    Public Enum TOperationPhase
        Engineering
        Operation
    End Enum

    Public Enum TSeverity
        Info
        Warning
        [Error]
    End Enum

    Public Enum TArgumentClass
        Input
        Output
    End Enum

    Public Enum TDataSource
        None
        Device
    End Enum

    <Flags()> Public Enum TDirectoryFlags
        None = 0
        Hidden = 1
    End Enum

    <Flags()> Public Enum TParameterFlags
        None = 0
        [ReadOnly] = 1
    End Enum

    <Flags()> Public Enum TSeparatorFlags
        None = 0
        Before = 1
    End Enum

    <Flags()> Public Enum TTreeItemFlags
        None = 0
        Expanded = 1
    End Enum

    Public Interface ICommunicationItemEventArgs
        ReadOnly Property Item() As String
        ReadOnly Property ResponseCode() As Integer()
        ReadOnly Property ResponseCodeClass() As TResponseCodeClass
        ReadOnly Property ResponseCodeText() As String
        ReadOnly Property CommunicationStatus() As Integer
        ReadOnly Property DeviceStatus() As Integer
    End Interface

    Public Interface IReadItemEventArgs
        Inherits ICommunicationItemEventArgs
        ReadOnly Property DoubleValue() As Double
        ReadOnly Property IntValue() As Integer
        ReadOnly Property Value() As String
    End Interface

    Public Interface ICommunication
        Event ErrorAsyncEvent As CommunicationResultEventHandler
        Event ReadAsyncEvent As ReadResultEventHandler
        Event WriteAsyncEvent As CommunicationResultEventHandler
        Property invokeControl() As Control
        Sub abortAllAsync()
        Sub readAsync(ByVal a_strItem As String)
        Sub readAsync(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItem As String)
        Sub readAsyncGroup(ByVal a_strItems() As String)
        Sub readAsyncGroup(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItems() As String)
        Sub readCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate)
        Sub writeAsync(ByVal a_strItem As String, ByVal a_strValue As String)
        Sub writeAsyncGroup(ByVal a_strItems() As String, ByVal a_strValues() As String)
        Sub writeCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate)
        Function openConnection(ByVal anValidate As TValidateType) As Boolean
        Sub closeConnection()
    End Interface

    Public Interface ICommunicationRemote
        Inherits ICommunication
        Event CreateEventStream(ByVal nSize As Integer)
        Event OnDisconnect(ByVal bNotifyGUI As Boolean)
    End Interface

    Public Interface IApplicationRemoteControl
    End Interface

    Public Interface IPropertyStore
        ReadOnly Property Data() As IDictionary
        Function AddListener(ByVal aReceiverId As String, ByVal aReceiver As DAsyncReceiver) As Boolean
        Sub Notify(ByVal aOriginatorId As String, ByVal aMsg As String)
        Sub RemoveListener(ByVal aReceiverId As String)
    End Interface

    Public Interface IAppEnvironment
        ReadOnly Property ApplicationRemoteControl() As IApplicationRemoteControl
        ReadOnly Property AppPath() As String
        ReadOnly Property Communication() As ICommunication
        ReadOnly Property CurrentAction() As TCurrentAction
        ReadOnly Property Language() As String
        ReadOnly Property OperationPhase() As TOperationPhase
        ReadOnly Property PrivateDialogEnabled() As Boolean
        ReadOnly Property AppropriateGuiLabel() As String
        ReadOnly Property SystemTag() As String
        ReadOnly Property UserLevel() As Integer
        ReadOnly Property VersionInformationName() As String
        Function GetPropertyStore(ByVal a_strName As String, ByVal a_bPersistent As Boolean) As IPropertyStore
        Function GetRawTable(ByVal a_strTableName As String) As String(,)
        Function GetDictionaryText(ByVal a_strKey As String) As String
        Function GetObjectFromToken(ByVal a_strToken As String) As Object
        Function ShowMessage(ByVal a_strMessage As String, ByVal a_strCaption As String, ByVal a_buttons As MessageBoxButtons, ByVal a_Icon As MessageBoxIcon, ByVal a_defaultButton As MessageBoxDefaultButton) As DialogResult
        Sub TraceMessage(ByVal a_strMessage As String, ByVal a_severity As TSeverity)
        Function GetConfigValue(ByVal astrKey As String, ByVal aDefaultValue As Object) As Object
    End Interface

    Public Interface IFunctionNotify
        Enum ftEvent
            None
            Changed
        End Enum
    End Interface

    Public Interface IFunctionArgument
        ReadOnly Property [Class]() As TArgumentClass
        ReadOnly Property Edit() As String
        ReadOnly Property Conversion() As String
        ReadOnly Property DisplayValue() As String
        ReadOnly Property RawDisplayList() As String()
        ReadOnly Property SelectedRow() As IDictionary
        ReadOnly Property HelpID() As String
        ReadOnly Property Comment() As String
        ReadOnly Property CommunicationItem() As String
        ReadOnly Property DataSource() As TDataSource
        ReadOnly Property DefaultValue() As String
        ReadOnly Property ID() As String
        ReadOnly Property Name() As String
        ReadOnly Property Range() As String
        ReadOnly Property ShortName() As String
        ReadOnly Property Unit() As String
        Property DirectoryFlags() As TDirectoryFlags
        Property DoubleValue() As Double
        Property ErrorMessage() As String
        Property IconIndex() As Integer
        Property IntValue() As Integer
        Property ParameterFlags() As TParameterFlags
        Property SeparatorFlags() As TSeparatorFlags
        Property TreeItemFlags() As TTreeItemFlags
        Property Value() As String
        Property TimeStamp() As DateTime
        Function GetObjectFromToken(ByVal a_strToken As String) As Object
    End Interface

    Public Interface IFunctionArgumentEx
        Inherits IFunctionArgument
        Sub Attach(ByVal anUserLevel As Integer)
        Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent
    End Interface

    Public Interface IFunctionDepend
        ReadOnly Property ModuleName() As String
        ReadOnly Property FuncName() As String
        ReadOnly Property Environment() As IAppEnvironment
        Function Execute(ByVal astrClient As String) As Object
        Function Update(ByVal apUpdate As CPrivateFunction.PrivFuncDelegate, ByVal aAction As MIDETRA.DTM.CallContext.CCallContext.eAction, ByVal astrClient As String) As Boolean
        Function GetFunctionInfo() As IDictionary
        Sub RefreshEnvironmentFromAction(ByVal anGlobalAction As MIDETRA.DTM.CallContext.CCallContext.eAction)
        Function AttachArgs() As IFunctionArgumentEx()
        Sub DetachArgs(ByVal aFuncArgs() As IFunctionArgumentEx, ByVal astrClient As String)
    End Interface

End Namespace
