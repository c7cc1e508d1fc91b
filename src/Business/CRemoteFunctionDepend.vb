' Exposes an IFunctionDepend through the remoting stub. The interface members forward straight to
' the wrapped object, while ProcessPackedResponse serves requests that arrive as message streams,
' chosen by their "$Method" entry. The shared PackArgs and UnpackArgs define how an argument list
' is laid out in a stream: a "$ArgCount" entry, one object array per argument under
' CRemoteFormatter.ArgumentId(i), then the client name under the id one past the last argument. An
' attach request packs the wrapped object's arguments into the stream. A detach request copies the
' sent values onto freshly attached local arguments and passes them back through DetachArgs.
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Remoting

Namespace Business
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRemoteFunctionDepend
    Inherits CRemoteStub
    Implements IFunctionDepend

    Public Const MTDGETFUNCTION As String = "$GetFunction"

    Public Const MTDATTACHARGS As String = "$AttachArgs"

    Public Const MTDDETACHARGS As String = "$DetachArgs"

    ''' <summary>
    ''' The count is added before the Try block, so a Nothing array throws out of the method. If
    ''' converting an argument fails, the method returns False after the count and any earlier
    ''' arguments are already in the stream.
    ''' </summary>
    Public Shared Function PackArgs(ByVal aFuncArgs() As IFunctionArgument, ByVal astrClient As String, ByVal aMessageStream As CMessageStream) As Boolean
        aMessageStream.Add("$ArgCount", aFuncArgs.Length)
        Try
            Dim i As Integer
            Dim funcArg As IFunctionArgument
            Dim remoteArg As CRemoteFunctionArgument
            For i = 0 To aFuncArgs.Length - 1
                funcArg = aFuncArgs(i)
                remoteArg = New CRemoteFunctionArgument(funcArg)
                aMessageStream.Add(CRemoteFormatter.ArgumentId(i), remoteArg.ToStream)
            Next
            ' The client name follows the arguments: with three arguments at ids 0 to 2, it goes
            ' under ArgumentId(3), where UnpackArgs looks for it.
            aMessageStream.Add(CRemoteFormatter.ArgumentId(aFuncArgs.Length), astrClient)
        Catch e As Exception
            Return False
        End Try
        Return True
    End Function


    Public Shared Function UnpackArgs(ByVal aMessageStream As CMessageStream, ByRef astrClient As String) As IFunctionArgumentEx()
        ' The count is read outside the Try block. A count of 0 gives an empty array, the loop is
        ' skipped, and the client name is read from ArgumentId(0).
        Dim argCount As Integer = aMessageStream.IntItem("$ArgCount")
        Dim funcArgs(argCount - 1) As IFunctionArgumentEx
        Try
            Dim funcArg() As Object
            Dim i As Integer
            For i = 0 To funcArgs.Length - 1
                funcArg = aMessageStream.Items(CRemoteFormatter.ArgumentId(i))
                funcArgs(i) = New CRemoteFunctionArgument(funcArg)
            Next
            astrClient = aMessageStream.StringItem(CRemoteFormatter.ArgumentId(funcArgs.Length))
            Return funcArgs
        Catch e As Exception
            ' On any failure Nothing is returned and astrClient keeps whatever it held before.
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Pairs unpacked arguments with the caller's arguments by position, copies the writable
    ''' fields, and returns the caller's own array. It returns Nothing if the counts differ, or if
    ''' the inner unpack returned Nothing, because then the Length access throws inside the Try
    ''' block.
    ''' </summary>
    Public Shared Function UnpackArgs(ByVal aMessageStream As CMessageStream, ByVal aFuncArgs() As IFunctionArgumentEx, ByRef astrClient As String) As IFunctionArgumentEx()

        Dim funcArgs() As IFunctionArgument = UnpackArgs(aMessageStream, astrClient)
        Try
            If funcArgs.Length <> aFuncArgs.Length Then Return Nothing
            Dim i As Integer
            For i = 0 To funcArgs.Length - 1
                CRemoteFunctionArgument.Copy(funcArgs(i), aFuncArgs(i))

            Next
            Return aFuncArgs
        Catch e As Exception

        End Try
        Return Nothing
    End Function

    Public Sub New(ByVal aFunctionDepend As IFunctionDepend)
        m_FunctionDepend = aFunctionDepend
    End Sub

    ''' <summary>
    ''' The string arguments are ignored; the stub wraps whatever Environment the wrapped object
    ''' returns at the time of the call.
    ''' </summary>
    Private Function CreateAppEnvironment(ByVal astrArgs() As String) As CRemoteStub
        Return New CRemoteFuncAppEnvironment(m_FunctionDepend.Environment)
    End Function

    Protected Overrides ReadOnly Property CreatorTable() As TItem()
        Get
            Return m_CreatorTable
        End Get

    End Property

    ''' <summary>
    ''' The table is built per instance because AddressOf binds CreateAppEnvironment to this object;
    ''' it maps IAppEnvironment requests to that factory.
    ''' </summary>
    Private m_CreatorTable() As TItem = New TItem() _
    {New TItem(GetType(IAppEnvironment), AddressOf CreateAppEnvironment)}

    Private m_FunctionDepend As IFunctionDepend = Nothing


    Public Overrides Function ProcessPackedResponse(ByVal aMessageStream As CMessageStream) As Boolean
        Dim str As String = aMessageStream.StringItem("$Method")
        If str = MTDATTACHARGS Then
            Dim funcArgs() As IFunctionArgument
            funcArgs = m_FunctionDepend.AttachArgs()
            ' An attach reply carries an empty client name.
            PackArgs(funcArgs, String.Empty, aMessageStream)
        ElseIf str = MTDDETACHARGS Then
            Dim funcArgs() As IFunctionArgumentEx
            Dim client As String = String.Empty
            ' Fresh local arguments are fetched so the received values can be copied onto them by
            ' position; if the counts differ, DetachArgs receives Nothing.
            funcArgs = m_FunctionDepend.AttachArgs()
            funcArgs = UnpackArgs(aMessageStream, funcArgs, client)
            m_FunctionDepend.DetachArgs(funcArgs, client)
        ElseIf str = MTDGETFUNCTION Then
            ' The function info dictionary is added to the reply stream as a whole.
            aMessageStream.Add(m_FunctionDepend.GetFunctionInfo)
        End If
    End Function

    Public Overrides ReadOnly Property DispatchInterface() As Object
        Get
            Return m_FunctionDepend
        End Get
    End Property


    ''' <summary>
    ''' From here on, each interface member forwards unchanged to the wrapped object, with no
    ''' packing.
    ''' </summary>
    Public ReadOnly Property ModuleName() As String Implements IFunctionDepend.ModuleName
        Get
            Return m_FunctionDepend.ModuleName
        End Get
    End Property
    Public ReadOnly Property FuncName() As String Implements IFunctionDepend.FuncName
        Get
            Return m_FunctionDepend.FuncName
        End Get
    End Property

    Public Function Execute(ByVal astrClient As String) As Object Implements IFunctionDepend.Execute
        Return m_FunctionDepend.Execute(astrClient)
    End Function

    Public Function Update(ByVal apUpdate As CPrivateFunction.PrivFuncDelegate, ByVal aAction As CCallContext.eAction, ByVal astrClient As String) As Boolean Implements IFunctionDepend.Update
        Return m_FunctionDepend.Update(apUpdate, aAction, astrClient)
    End Function


    Public Function GetFunctionInfo() As IDictionary Implements IFunctionDepend.GetFunctionInfo

        Return m_FunctionDepend.GetFunctionInfo()

    End Function


    Public ReadOnly Property Environment() As IAppEnvironment Implements IFunctionDepend.Environment
        Get
            Return m_FunctionDepend.Environment
        End Get
    End Property

    Public Sub RefreshEnvironmentFromAction(ByVal anGlobalAction As CCallContext.eAction) Implements IFunctionDepend.RefreshEnvironmentFromAction
        m_FunctionDepend.RefreshEnvironmentFromAction(anGlobalAction)
    End Sub


    Public Function AttachArgs() As IFunctionArgumentEx() Implements IFunctionDepend.AttachArgs
        Return m_FunctionDepend.AttachArgs()
    End Function

    Public Sub DetachArgs(ByVal aFuncArgs() As IFunctionArgumentEx, ByVal astrClient As String) Implements IFunctionDepend.DetachArgs
        m_FunctionDepend.DetachArgs(aFuncArgs, astrClient)
    End Sub


End Class
End Namespace
