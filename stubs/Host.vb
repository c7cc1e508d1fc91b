' Stand-in for the host program: its private function, that function's arguments, its application
' environment and its property stores, holding what they are given and doing no more than that.
Imports System.Windows.Forms
Imports MIDETRA.DTM.CallContext
Imports MIDETRA.DTM.PrivateFunctions

Namespace Host

    ''' <summary>
    ''' The host's function: its module, name, application folder, arguments and environment.
    ''' </summary>
    Public Class CFunction
        Implements IFunctionDepend

        Private m_strModule, m_strName As String
        Private m_Args() As IFunctionArgumentEx
        Private m_Environment As CAppEnvironment

        ''' <summary>
        ''' The client last handed to DetachArgs, Execute or Update.
        ''' </summary>
        Public Client As String = Nothing

        Public Sub New(ByVal astrModule As String, ByVal astrName As String, ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As CAppEnvironment)
            m_strModule = astrModule
            m_strName = astrName
            m_Args = aArgs
            m_Environment = aEnvironment
        End Sub

        Public ReadOnly Property ModuleName() As String Implements IFunctionDepend.ModuleName
            Get
                Return m_strModule
            End Get
        End Property

        Public ReadOnly Property FuncName() As String Implements IFunctionDepend.FuncName
            Get
                Return m_strName
            End Get
        End Property

        Public ReadOnly Property Environment() As IAppEnvironment Implements IFunctionDepend.Environment
            Get
                Return m_Environment
            End Get
        End Property

        Public Function GetFunctionInfo() As IDictionary Implements IFunctionDepend.GetFunctionInfo
            Return New Hashtable From {{"ModuleName", m_strModule}, {"Name", m_strName}, {"AppPath", m_Environment.AppPath}}
        End Function

        Public Function AttachArgs() As IFunctionArgumentEx() Implements IFunctionDepend.AttachArgs
            Return m_Args
        End Function

        Public Sub DetachArgs(ByVal aFuncArgs() As IFunctionArgumentEx, ByVal astrClient As String) Implements IFunctionDepend.DetachArgs
            Client = astrClient
        End Sub

        Public Sub RefreshEnvironmentFromAction(ByVal anGlobalAction As CCallContext.eAction) Implements IFunctionDepend.RefreshEnvironmentFromAction
            m_Environment.Action = anGlobalAction
        End Sub

        Public Function Execute(ByVal astrClient As String) As Object Implements IFunctionDepend.Execute
            Dim aFunction As New CPrivateFunction
            Dim aValue As Object = Nothing
            If aFunction.Create(m_strModule, m_strName, m_Environment.AppPath) <> 1 Then Return Nothing
            CType(aFunction.Execute(m_Args, m_Environment), ICS.Libraries.Core.CVariantValue).GetValue(aValue)
            Client = astrClient
            Return aValue
        End Function

        Public Function Update(ByVal apUpdate As CPrivateFunction.PrivFuncDelegate, ByVal aAction As CCallContext.eAction, ByVal astrClient As String) As Boolean Implements IFunctionDepend.Update
            RefreshEnvironmentFromAction(aAction)
            Client = astrClient
            Return CPrivateFunction.Update(apUpdate, m_Args, m_Environment)
        End Function
    End Class

    ''' <summary>
    ''' One argument of the host's function, with plain values.
    ''' </summary>
    Public Class CArgument
        Implements IFunctionArgumentEx

        Public Property [Class]() As TArgumentClass Implements IFunctionArgument.Class
        Public Property Edit() As String Implements IFunctionArgument.Edit
        Public Property Conversion() As String Implements IFunctionArgument.Conversion
        Public Property DisplayValue() As String Implements IFunctionArgument.DisplayValue
        Public Property RawDisplayList() As String() Implements IFunctionArgument.RawDisplayList
        Public Property SelectedRow() As IDictionary Implements IFunctionArgument.SelectedRow
        Public Property HelpID() As String Implements IFunctionArgument.HelpID
        Public Property Comment() As String Implements IFunctionArgument.Comment
        Public Property CommunicationItem() As String Implements IFunctionArgument.CommunicationItem
        Public Property DataSource() As TDataSource Implements IFunctionArgument.DataSource
        Public Property DefaultValue() As String Implements IFunctionArgument.DefaultValue
        Public Property ID() As String Implements IFunctionArgument.ID
        Public Property Name() As String Implements IFunctionArgument.Name
        Public Property Range() As String Implements IFunctionArgument.Range
        Public Property ShortName() As String Implements IFunctionArgument.ShortName
        Public Property Unit() As String Implements IFunctionArgument.Unit
        Public Property DirectoryFlags() As TDirectoryFlags Implements IFunctionArgument.DirectoryFlags
        Public Property DoubleValue() As Double Implements IFunctionArgument.DoubleValue
        Public Property ErrorMessage() As String Implements IFunctionArgument.ErrorMessage
        Public Property IconIndex() As Integer Implements IFunctionArgument.IconIndex
        Public Property IntValue() As Integer Implements IFunctionArgument.IntValue
        Public Property ParameterFlags() As TParameterFlags Implements IFunctionArgument.ParameterFlags
        Public Property SeparatorFlags() As TSeparatorFlags Implements IFunctionArgument.SeparatorFlags
        Public Property TreeItemFlags() As TTreeItemFlags Implements IFunctionArgument.TreeItemFlags
        Public Property Value() As String Implements IFunctionArgument.Value
        Public Property TimeStamp() As DateTime Implements IFunctionArgument.TimeStamp

        Public Function GetObjectFromToken(ByVal a_strToken As String) As Object Implements IFunctionArgument.GetObjectFromToken
            Return Nothing
        End Function

        Public Sub Attach(ByVal anUserLevel As Integer) Implements IFunctionArgumentEx.Attach
        End Sub

        Public Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent Implements IFunctionArgumentEx.Detach
            Return IFunctionNotify.ftEvent.None
        End Function
    End Class

    ''' <summary>
    ''' The host's application environment: the values, tables, texts and settings it is given.
    ''' </summary>
    Public Class CAppEnvironment
        Implements IAppEnvironment

        Public Property ApplicationRemoteControl() As IApplicationRemoteControl Implements IAppEnvironment.ApplicationRemoteControl
        Public Property AppPath() As String Implements IAppEnvironment.AppPath
        Public Property Communication() As ICommunication Implements IAppEnvironment.Communication
        Public Property CurrentAction() As TCurrentAction Implements IAppEnvironment.CurrentAction
        Public Property Language() As String Implements IAppEnvironment.Language
        Public Property OperationPhase() As TOperationPhase Implements IAppEnvironment.OperationPhase
        Public Property PrivateDialogEnabled() As Boolean Implements IAppEnvironment.PrivateDialogEnabled
        Public Property AppropriateGuiLabel() As String Implements IAppEnvironment.AppropriateGuiLabel
        Public Property SystemTag() As String Implements IAppEnvironment.SystemTag
        Public Property UserLevel() As Integer Implements IAppEnvironment.UserLevel
        Public Property VersionInformationName() As String Implements IAppEnvironment.VersionInformationName

        ''' <summary>
        ''' The action the environment was last refreshed from.
        ''' </summary>
        Public Property Action() As CCallContext.eAction

        Public ReadOnly RawTables As New Dictionary(Of String, String(,))
        Public ReadOnly Texts As New Dictionary(Of String, String)
        Public ReadOnly Tokens As New Dictionary(Of String, Object)
        Public ReadOnly Config As New Dictionary(Of String, Object)
        Public ReadOnly Messages As New List(Of String)
        Private m_PropertyStores As New Dictionary(Of String, CPropertyStore)

        Public Function GetPropertyStore(ByVal a_strName As String, ByVal a_bPersistent As Boolean) As IPropertyStore Implements IAppEnvironment.GetPropertyStore
            If Not m_PropertyStores.ContainsKey(a_strName) Then m_PropertyStores(a_strName) = New CPropertyStore
            Return m_PropertyStores(a_strName)
        End Function

        Public Function GetRawTable(ByVal a_strTableName As String) As String(,) Implements IAppEnvironment.GetRawTable
            Return RawTables(a_strTableName)
        End Function

        Public Function GetDictionaryText(ByVal a_strKey As String) As String Implements IAppEnvironment.GetDictionaryText
            Return Texts(a_strKey)
        End Function

        Public Function GetObjectFromToken(ByVal a_strToken As String) As Object Implements IAppEnvironment.GetObjectFromToken
            Return Tokens(a_strToken)
        End Function

        Public Function GetConfigValue(ByVal astrKey As String, ByVal aDefaultValue As Object) As Object Implements IAppEnvironment.GetConfigValue
            If Config.ContainsKey(astrKey) Then Return Config(astrKey)
            Return aDefaultValue
        End Function

        Public Sub TraceMessage(ByVal a_strMessage As String, ByVal a_severity As TSeverity) Implements IAppEnvironment.TraceMessage
            Messages.Add(a_strMessage)
        End Sub

        ''' <summary>
        ''' Shows no dialog: keeps the message and answers what the default button stands for.
        ''' </summary>
        Public Function ShowMessage(ByVal a_strMessage As String, ByVal a_strCaption As String, ByVal a_buttons As MessageBoxButtons, ByVal a_Icon As MessageBoxIcon, ByVal a_defaultButton As MessageBoxDefaultButton) As DialogResult Implements IAppEnvironment.ShowMessage
            Dim aResults() As DialogResult
            Select Case a_buttons
                Case MessageBoxButtons.OKCancel : aResults = {DialogResult.OK, DialogResult.Cancel}
                Case MessageBoxButtons.AbortRetryIgnore : aResults = {DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore}
                Case MessageBoxButtons.YesNoCancel : aResults = {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
                Case MessageBoxButtons.YesNo : aResults = {DialogResult.Yes, DialogResult.No}
                Case MessageBoxButtons.RetryCancel : aResults = {DialogResult.Retry, DialogResult.Cancel}
                Case Else : aResults = {DialogResult.OK}
            End Select
            Messages.Add(a_strMessage)
            Return aResults(Math.Min(a_defaultButton \ MessageBoxDefaultButton.Button2, aResults.Length - 1))
        End Function
    End Class

    ''' <summary>
    ''' One of the host's property stores: its data and the receivers that listen to it.
    ''' </summary>
    Public Class CPropertyStore
        Implements IPropertyStore

        Private m_Data As New Hashtable
        Private m_Listeners As New Dictionary(Of String, DAsyncReceiver)

        Public ReadOnly Property Data() As IDictionary Implements IPropertyStore.Data
            Get
                Return m_Data
            End Get
        End Property

        Public Function AddListener(ByVal aReceiverId As String, ByVal aReceiver As DAsyncReceiver) As Boolean Implements IPropertyStore.AddListener
            m_Listeners(aReceiverId) = aReceiver
            Return True
        End Function

        Public Sub Notify(ByVal aOriginatorId As String, ByVal aMsg As String) Implements IPropertyStore.Notify
            For Each aListener As KeyValuePair(Of String, DAsyncReceiver) In m_Listeners.ToArray()
                aListener.Value.Invoke(aOriginatorId, aListener.Key, aMsg)
            Next
        End Sub

        Public Sub RemoveListener(ByVal aReceiverId As String) Implements IPropertyStore.RemoveListener
            m_Listeners.Remove(aReceiverId)
        End Sub
    End Class

End Namespace
