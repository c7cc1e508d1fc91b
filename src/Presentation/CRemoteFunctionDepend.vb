' Client-side proxy for a function dependency whose function runs locally while its arguments live
' on the remote side. CreateWellKnownObjects builds a remote app environment and sends a
' get-function request; the response's module name, function name and app path build the local
' CPrivateFunction. Execute and Update fetch the argument array with an attach request, run the
' function against m_Environment, then send the array back with a detach request. The $Method item
' picks the branch in ProcessPackedRequest and ProcessPackedResponse, and m_FuncArgs and
' m_strClient carry data between the public calls and those handlers.
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.CallContext
Imports MIDETRA.DTM.Remoting
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Model.PrivateFunctions.Remoting.Business

Namespace Presentation
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRemoteFunctionDepend : Inherits CRemoteProxy : Implements IFunctionDepend

#Region "private objects"
  ''' <summary>
  ''' Built from the get-function response; ModuleName, FuncName and Execute use it directly, so the
  ''' well-known objects must have been created first.
  ''' </summary>
  Private m_Function As CPrivateFunction = Nothing
  ''' <summary>
  ''' Buffer shared with the packed handlers: DetachArgs fills it before the request is packed, and
  ''' an attach response overwrites it.
  ''' </summary>
  Private m_FuncArgs() As IFunctionArgumentEx = Nothing
  ''' <summary>
  ''' Last client passed to DetachArgs, also handed to UnpackArgs; it stays empty until the first
  ''' detach.
  ''' </summary>
  Private m_strClient As String = String.Empty
  ''' <summary>
  ''' Stays Nothing when the remote environment could not be created.
  ''' </summary>
  Private m_Environment As IAppEnvironment = Nothing
  ''' <summary>
  ''' Set only by Attach; RefreshEnvironmentFromAction binds its delegate to this stub.
  ''' </summary>
  Private m_FunctionDepend As IFunctionDepend = Nothing
#End Region

#Region "constructor"
  Public Sub New(ByVal aCreator As CRemoteProxy)
    MyBase.New(aCreator)
  End Sub
#End Region

#Region "create"
  ''' <summary>
  ''' Returns Nothing when CreateRemote fails, so a caller never gets an environment without its
  ''' remote counterpart.
  ''' </summary>
  Private Function CreateAppEnvironment() As CRemoteFuncAppEnvironment
    Dim pEnvironment As New CRemoteFuncAppEnvironment(Me)
    If pEnvironment.CreateRemote Then
      Return pEnvironment
    Else
      Return Nothing
    End If
  End Function
#End Region

#Region "protected and private methods"
  ''' <summary>
  ''' A stub that does not implement IFunctionDepend is refused with False, and the base class never
  ''' sees it.
  ''' </summary>
  Protected Overrides Function Attach(ByVal aStub As CRemoteStub) As Boolean
    If TypeOf (aStub) Is IFunctionDepend Then
      m_FunctionDepend = CType(aStub, IFunctionDepend)
      Return MyBase.Attach(aStub)
    End If
    Return False
  End Function

  ''' <summary>
  ''' The result reflects only the get-function round trip; a failed environment leaves
  ''' m_Environment Nothing but does not make this False.
  ''' </summary>
  Protected Overrides Function CreateWellKnownObjects() As Boolean
    m_Environment = CreateAppEnvironment()
    Dim pStream As New CPackedFormatter
    pStream.Add("$Method", Business.CRemoteFunctionDepend.MTDGETFUNCTION)
    Return Me.ProcessStream(pStream)
  End Function

  ''' <summary>
  ''' Only a detach request writes into the stream; every other method passes through with True.
  ''' </summary>
  Public Overrides Function ProcessPackedRequest(ByVal aMessageStream As CMessageStream) As Boolean
    Select Case aMessageStream.StringItem("$Method")
      Case Business.CRemoteFunctionDepend.MTDDETACHARGS
        Return Business.CRemoteFunctionDepend.PackArgs(m_FuncArgs, m_strClient, aMessageStream)
    End Select
    Return True
  End Function

  ''' <summary>
  ''' For an attach, success means an argument array could be unpacked. For get-function, a fresh
  ''' CPrivateFunction replaces any earlier one, and success requires Create to return exactly 1.
  ''' </summary>
  Public Overrides Function ProcessPackedResponse(ByVal aMessageStream As CMessageStream) As Boolean
    Select Case aMessageStream.StringItem("$Method")
      Case Business.CRemoteFunctionDepend.MTDATTACHARGS
        m_FuncArgs = Business.CRemoteFunctionDepend.UnpackArgs(aMessageStream, m_strClient)
        Return m_FuncArgs IsNot Nothing
      Case Business.CRemoteFunctionDepend.MTDGETFUNCTION
        Dim pModuleName As String = aMessageStream.StringItem("ModuleName")
        Dim pFuncName As String = aMessageStream.StringItem("Name")
        Dim pAppPath As String = aMessageStream.StringItem("AppPath")
        m_Function = New CPrivateFunction()
        Return m_Function.Create(pModuleName, pFuncName, pAppPath) = 1
    End Select
    Return True
  End Function

  Public Overrides ReadOnly Property DispatchInterface() As Object
    Get
      Return m_Function
    End Get
  End Property

  Public Overrides ReadOnly Property RemoteType() As System.Type
    Get
      Return GetType(IFunctionDepend)
    End Get
  End Property
#End Region

#Region "IFunctionDepend implementation"
  ''' <summary>
  ''' Returns Nothing when the round trip fails, otherwise the array the response handler stored in
  ''' m_FuncArgs.
  ''' </summary>
  Public Function AttachArgs() As IFunctionArgumentEx() Implements IFunctionDepend.AttachArgs
    Dim pStream As New CPackedFormatter
    pStream.Add("$Method", Business.CRemoteFunctionDepend.MTDATTACHARGS)
    If Me.ProcessStream(pStream) Then
      Return m_FuncArgs
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' The fields are set before ProcessStream because the request handler packs them; the round
  ''' trip's result is discarded, so a failed detach is not reported.
  ''' </summary>
  Public Sub DetachArgs(ByVal aFuncArgs() As IFunctionArgumentEx, ByVal astrClient As String) Implements IFunctionDepend.DetachArgs
    m_FuncArgs = aFuncArgs
    m_strClient = astrClient
    Dim pStream As New CPackedFormatter
    pStream.Add("$Method", Business.CRemoteFunctionDepend.MTDDETACHARGS)
    Me.ProcessStream(pStream)
  End Sub

  Public ReadOnly Property ModuleName() As String Implements IFunctionDepend.ModuleName
    Get
      Return m_Function.ModuleName
    End Get
  End Property

  Public ReadOnly Property FuncName() As String Implements IFunctionDepend.FuncName
    Get
      Return m_Function.Name
    End Get
  End Property

  ''' <summary>
  ''' Returns Nothing when no arguments come back, when the result's DataType is not Object, or when
  ''' GetValue fails; Object-typed results are read through CVariantValue.
  ''' </summary>
  Public Function Execute(ByVal astrClient As String) As Object Implements IFunctionDepend.Execute
    Dim pAttachedArgs() As IFunctionArgumentEx = Me.AttachArgs
    If pAttachedArgs Is Nothing Then
      Return Nothing
    End If
    ' The arguments are handed back as soon as the function has run, so they go back also when
    ' an early return below gives Nothing.
    Dim pRes As CProcessValue = Me.m_Function.Execute(pAttachedArgs, Me.m_Environment)
    Me.DetachArgs(pAttachedArgs, astrClient)
    If Not pRes.DataType = TypeCode.Object Then
      Return Nothing
    End If
    Dim pValue As Object = Nothing
    If Not CType(pRes, CVariantValue).GetValue(pValue) Then
      Return Nothing
    End If
    Return pValue
  End Function

  ''' <summary>
  ''' The environment is refreshed for the action before the arguments are fetched; the result is
  ''' that of CPrivateFunction.Update.
  ''' </summary>
  Public Function Update(ByVal apUpdate As CPrivateFunction.PrivFuncDelegate, ByVal aAction As CCallContext.eAction, ByVal astrClient As String) As Boolean Implements IFunctionDepend.Update
    Me.RefreshEnvironmentFromAction(aAction)
    Dim pArguments() As IFunctionArgumentEx = Me.AttachArgs
    Dim pRes As Boolean = CPrivateFunction.Update(apUpdate, pArguments, Me.m_Environment)
    Me.DetachArgs(pArguments, astrClient)
    Return pRes
  End Function

  Public Function GetFunctionInfo() As System.Collections.IDictionary Implements IFunctionDepend.GetFunctionInfo
    Return Nothing
  End Function

  ''' <summary>
  ''' Each read creates a new remote environment, separate from m_Environment, and may return
  ''' Nothing.
  ''' </summary>
  Public ReadOnly Property Environment() As IAppEnvironment Implements IFunctionDepend.Environment
    Get
      Return CreateAppEnvironment()
    End Get
  End Property

  Private Delegate Sub RefreshEnvironmentFromActionDelegate(ByVal anAction As CCallContext.eAction)

  Public Sub RefreshEnvironmentFromAction(ByVal anAction As CCallContext.eAction) Implements IFunctionDepend.RefreshEnvironmentFromAction
    ' The Static delegate is bound on the first call to whatever stub is attached then, and reused
    ' for all later calls on this instance.
    Static pRefreshProc As RefreshEnvironmentFromActionDelegate = AddressOf m_FunctionDepend.RefreshEnvironmentFromAction
    AsyncCompletedInvoke(pRefreshProc, New Object() {anAction}, Nothing)
  End Sub

#End Region

End Class
End Namespace
