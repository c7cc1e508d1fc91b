Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Windows.Forms
Imports MIDETRA.DTM.CallContext
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Remoting
Imports Xunit

''' <summary>
''' One test a job, from the presentation proxy, then the rules those jobs rest on.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' Reads the communication object afresh from the proxy's environment on each call, so tests
    ''' call it twice to check whether the proxy still hands out the same object or a new one after
    ''' a disconnect.
    ''' </summary>
    Private Shared Function Communication(ByVal aConnection As Connection) As ICommunicationRemote
        Return CType(aConnection.Proxy.Environment.Communication, ICommunicationRemote)
    End Function

    ''' <summary>
    ''' Records each event of the proxy as text.
    ''' </summary>
    Private Shared Function Listen(ByVal aCommunication As ICommunicationRemote) As ConcurrentQueue(Of String)
        ' The concurrent queue keeps the arrival order of the entries, which the tests compare as
        ' a whole. Entries read as "read Item=Value", "wrote Item" or "error Item". The handlers
        ' are never removed, so every later event of this communication object is recorded too.
        Dim aEvents As New ConcurrentQueue(Of String)
        AddHandler aCommunication.ReadAsyncEvent, Sub(e) aEvents.Enqueue("read " & e.Item & "=" & e.Value)
        AddHandler aCommunication.WriteAsyncEvent, Sub(e) aEvents.Enqueue("wrote " & e.Item)
        AddHandler aCommunication.ErrorAsyncEvent, Sub(e) aEvents.Enqueue("error " & e.Item)
        Return aEvents
    End Function

    <Fact>
    Public Sub ConnectBuildsTheEnvironmentAndThePrivateFunction()
        ' The module name comes from the file name of the Example type's assembly and the system
        ' tag from the environment that Connection builds. These checks pass only with that
        ' assembly named Example.exe and the tag TT-1.
        Dim aConnection As New Connection("connect")
        Assert.IsType(Of CPrivateFunction)(aConnection.Proxy.DispatchInterface)
        Assert.Equal("Example.exe", aConnection.Proxy.ModuleName)
        Assert.Equal("Twice", aConnection.Proxy.FuncName)
        Assert.Equal("TT-1", aConnection.Proxy.Environment.SystemTag)
    End Sub

    <Fact>
    Public Sub ArgumentsComeAcrossAndTheChangedValuesGoBack()
        Dim aConnection As New Connection("arguments")
        ' Connection gives the host A=2 and B=5. The test changes only B's text and its error
        ' message. After DetachArgs it expects the host's number to read 8.0, so the number must
        ' follow the text on the way back, and the client name must reach the host function.
        Dim aArgs() As IFunctionArgumentEx = aConnection.Proxy.AttachArgs()
        Assert.Equal({"A", "B"}, {aArgs(0).Name, aArgs(1).Name})
        Assert.Equal({"2", "5"}, {aArgs(0).Value, aArgs(1).Value})
        aArgs(1).Value = "8"
        aArgs(1).ErrorMessage = "checked"
        aConnection.Proxy.DetachArgs(aArgs, "client")
        Assert.Equal("8", aConnection.Args(1).Value)
        Assert.Equal(8.0, aConnection.Args(1).DoubleValue)
        Assert.Equal("checked", aConnection.Args(1).ErrorMessage)
        Assert.Equal("client", aConnection.HostFunction.Client)
    End Sub

    <Fact>
    Public Sub ExecuteRunsThePrivateFunctionAndWritesTheArgumentsBack()
        Dim aConnection As New Connection("execute")
        ' Worked example: with A=2 and B=5, the result 14 is 4 plus 10. Those are the doubled
        ' arguments the host is then expected to hold, so Execute has to write the changed
        ' arguments back as well as return the value.
        Assert.Equal(14.0, aConnection.Proxy.Execute("client"))
        Assert.Equal({4.0, 10.0}, {aConnection.Args(0).DoubleValue, aConnection.Args(1).DoubleValue})
        Assert.Equal("client", aConnection.HostFunction.Client)
    End Sub

    <Fact>
    Public Sub UpdateRefreshesTheEnvironmentAndWritesTheUpdatedArgumentsBack()
        Dim aConnection As New Connection("update")
        ' Passes Example.Reset with the Write action. Afterwards the host environment's action is
        ' expected to be Write, and the values "1" and "0", which are the defaults Connection gave
        ' A and B.
        Assert.True(aConnection.Proxy.Update(AddressOf Example.Reset, CCallContext.eAction.Write, "client"))
        Assert.Equal(CCallContext.eAction.Write, aConnection.Environment.Action)
        Assert.Equal({"1", "0"}, {aConnection.Args(0).Value, aConnection.Args(1).Value})
        Assert.Equal("client", aConnection.HostFunction.Client)
    End Sub

    <Fact>
    Public Sub TheEnvironmentReachesTheHost()
        Dim aConnection As New Connection("environment")
        ' Fills the host environment directly and reads everything back through the proxy's
        ' environment. The token must give back the very same argument object, not an equal one.
        ' GetConfigValue must return the stored 30 for a known key and the passed default 3 for an
        ' unknown one.
        aConnection.Environment.RawTables("Units") = New String(,) {{"bar", "1"}}
        aConnection.Environment.Texts("Greeting") = "Hallo"
        aConnection.Environment.Tokens("Token") = aConnection.Args(0)
        aConnection.Environment.Config("Timeout") = 30
        Dim aEnvironment As IAppEnvironment = aConnection.Proxy.Environment
        Assert.Equal({aConnection.Environment.AppPath, "de", "TT-1"}, {aEnvironment.AppPath, aEnvironment.Language, aEnvironment.SystemTag})
        Assert.Equal(3, aEnvironment.UserLevel)
        Assert.Same(aConnection.Args(0), aEnvironment.GetObjectFromToken("Token"))
        Assert.Equal("bar", aEnvironment.GetRawTable("Units")(0, 0))
        Assert.Equal("Hallo", aEnvironment.GetDictionaryText("Greeting"))
        Assert.Equal(DialogResult.No, aEnvironment.ShowMessage("Save?", "Test", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2))
        aEnvironment.TraceMessage("traced", TSeverity.Warning)
        Assert.Equal({"Save?", "traced"}, aConnection.Environment.Messages)
        Assert.Equal({30, 3}, {aEnvironment.GetConfigValue("Timeout", 10), aEnvironment.GetConfigValue("Retries", 3)})
    End Sub

    <Fact>
    Public Sub PropertyStoresShareDataAndDeliverNotificationsToTheirListeners()
        Dim aConnection As New Connection("property store")
        ' Two proxy handles on the same store name, the second opened with False, and the host's
        ' own handle must all share one set of data and one set of listeners.
        Dim aStore As IPropertyStore = aConnection.Proxy.Environment.GetPropertyStore("Settings", True)
        Dim aOther As IPropertyStore = aConnection.Proxy.Environment.GetPropertyStore("Settings", False)
        Dim aHostStore As IPropertyStore = aConnection.Environment.GetPropertyStore("Settings", True)
        Dim aHeard As New List(Of String)
        aStore.Data("Unit") = "bar"
        Assert.Equal("bar", aHostStore.Data("Unit"))
        ' Each entry is originator>receiver:message. The two expected entries show that
        ' notifications from the host and from the other proxy handle both reach the listener
        ' "me". They also show that nothing arrives after RemoveListener, or after the store is
        ' disposed, even for the listener "again" added before Dispose.
        Assert.True(aStore.AddListener("me", Sub(aOriginatorId, aReceiverId, aMessage) aHeard.Add(aOriginatorId & ">" & aReceiverId & ":" & aMessage)))
        aHostStore.Notify("host", "changed")
        aOther.Notify("other", "saved")
        aStore.RemoveListener("me")
        aHostStore.Notify("host", "unheard")
        Assert.True(aStore.AddListener("again", Sub(aOriginatorId, aReceiverId, aMessage) aHeard.Add(aMessage)))
        CType(aStore, IDisposable).Dispose()
        aHostStore.Notify("host", "after dispose")
        Assert.Equal({"host>me:changed", "other>me:saved"}, aHeard)
    End Sub

    <Fact>
    Public Sub CommunicationReachesTheDeviceAndRaisesItsResultsOnTheInvokeControlsThread()
        Dim aConnection As New Connection("communication")
        Dim aDevice As Host.CDevice = CType(aConnection.Device, Host.CDevice)
        aDevice.Items("Pressure") = "1.5"
        aDevice.Items("Mode") = "Auto"
        Dim aCommunication As ICommunicationRemote = Communication(aConnection)
        Assert.Same(aCommunication, Communication(aConnection))
        Dim aEvents As ConcurrentQueue(Of String) = Listen(aCommunication)
        Dim aThreads As New ConcurrentBag(Of Integer)
        AddHandler aCommunication.ReadAsyncEvent, Sub(e) aThreads.Add(Thread.CurrentThread.ManagedThreadId)
        Dim aControl As New Control
        ' CreateControl gives the control a window handle on this thread, which Windows Forms
        ' needs before calls can be marshalled to the control. The last assertion checks that
        ' every read event ran on this thread.
        aControl.CreateControl()
        aCommunication.invokeControl = aControl
        Dim aProgress As New List(Of Integer)

        ' The control belongs to this thread, so the message pumping inside WaitFor is what lets
        ' work marshalled to it run. Each Expect waits, pumping, until the running total of
        ' recorded events reaches the given count, and fails after the default five seconds.
        Dim Expect As Action(Of Integer) = Sub(nCount) Assert.True(Connection.WaitFor(Function() aEvents.Count = nCount))

        Assert.True(aCommunication.openConnection(TValidateType.Validate))
        Assert.True(aDevice.IsOpen)
        aCommunication.readAsync({"unit"}, {"bar"}, "Pressure")
        Expect(1)
        aCommunication.writeAsync("Mode", "Manual")
        Expect(2)
        aCommunication.readAsync("Mode")
        Expect(3)
        ' A group write of Pressure and Level counts two events, "wrote Pressure" and "error
        ' Level", so the total jumps from 3 to 5. Pressure then reads 2.5 because the write went
        ' through to the device.
        aCommunication.writeAsyncGroup({"Pressure", "Level"}, {"2.5", "3"})
        Expect(5)
        aCommunication.readAsyncGroup({"Pressure"})
        Expect(6)
        aCommunication.readAsyncGroup({"unit"}, {"bar"}, {"Level"})
        Expect(7)
        ' A complete-device transfer reports one event per stored item, Pressure then Mode, so
        ' each transfer adds 2 to the total. Progress steps 50 then 100 for the two items, giving
        ' 50, 100, 50, 100 over both calls.
        aCommunication.writeCompleteDeviceAsync(Sub(nPercent) aProgress.Add(nPercent))
        Expect(9)
        aCommunication.readCompleteDeviceAsync(Sub(nPercent) aProgress.Add(nPercent))
        Expect(11)
        aCommunication.abortAllAsync()
        Assert.Equal({"read Pressure=1.5", "wrote Mode", "read Mode=Manual", "wrote Pressure", "error Level", "read Pressure=2.5",
                      "error Level", "wrote Pressure", "wrote Mode", "read Pressure=2.5", "read Mode=Manual"}, aEvents)
        Assert.Equal({50, 100, 50, 100}, aProgress)
        Assert.Equal({Thread.CurrentThread.ManagedThreadId}, aThreads.Distinct())
    End Sub

    <Fact>
    Public Sub CloseConnectionDisconnectsTheProxyAndTheNextCommunicationIsFresh()
        Dim aConnection As New Connection("disconnect")
        Dim aCommunication As ICommunicationRemote = Communication(aConnection)
        Dim aNotified As New List(Of Boolean)
        AddHandler aCommunication.OnDisconnect, Sub(bNotifyGUI) aNotified.Add(bNotifyGUI)
        ' Closing is expected to raise OnDisconnect once, with True. The next Communication call
        ' is expected to return a different object, so the old one must not be reused after a
        ' close.
        aCommunication.closeConnection()
        Assert.Equal({True}, aNotified)
        Assert.NotSame(aCommunication, Communication(aConnection))
    End Sub

    ''' <summary>
    ''' A device the test drives by hand, to raise what the device stand-in never does.
    ''' </summary>
    Private Class CScriptedDevice
        Implements ICommunicationRemote

        ''' <summary>
        ''' These are the events the proxy listens to. The helper methods below raise them directly
        ''' on the calling thread, while every request member does nothing and openConnection
        ''' answers False.
        ''' </summary>
        Public Event CreateEventStream(ByVal nSize As Integer) Implements ICommunicationRemote.CreateEventStream
        Public Event OnDisconnect(ByVal bNotifyGUI As Boolean) Implements ICommunicationRemote.OnDisconnect
        Public Event ErrorAsyncEvent As CommunicationResultEventHandler Implements ICommunicationRemote.ErrorAsyncEvent
        Public Event ReadAsyncEvent As ReadResultEventHandler Implements ICommunicationRemote.ReadAsyncEvent
        Public Event WriteAsyncEvent As CommunicationResultEventHandler Implements ICommunicationRemote.WriteAsyncEvent
        Public Property invokeControl() As Control Implements ICommunicationRemote.invokeControl

        Public Sub StartBatch(ByVal nSize As Integer)
            ' Announces a batch of nSize events. The batch test expects the proxy to hold the
            ' following reads back until that many have arrived.
            RaiseEvent CreateEventStream(nSize)
        End Sub

        Public Sub Read(ByVal astrItem As String)
            ' Every scripted read reports the value "1", which is why the tests expect entries
            ' such as "read First=1".
            RaiseEvent ReadAsyncEvent(New Host.CItemResult With {.Item = astrItem, .Value = "1"})
        End Sub

        Public Sub Disconnect(ByVal bNotifyGUI As Boolean)
            RaiseEvent OnDisconnect(bNotifyGUI)
        End Sub

        Public Sub abortAllAsync() Implements ICommunicationRemote.abortAllAsync
        End Sub
        Public Sub readAsync(ByVal a_strItem As String) Implements ICommunicationRemote.readAsync
        End Sub
        Public Sub readAsync(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItem As String) Implements ICommunicationRemote.readAsync
        End Sub
        Public Sub readAsyncGroup(ByVal a_strItems() As String) Implements ICommunicationRemote.readAsyncGroup
        End Sub
        Public Sub readAsyncGroup(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItems() As String) Implements ICommunicationRemote.readAsyncGroup
        End Sub
        Public Sub readCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate) Implements ICommunicationRemote.readCompleteDeviceAsync
        End Sub
        Public Sub writeAsync(ByVal a_strItem As String, ByVal a_strValue As String) Implements ICommunicationRemote.writeAsync
        End Sub
        Public Sub writeAsyncGroup(ByVal a_strItems() As String, ByVal a_strValues() As String) Implements ICommunicationRemote.writeAsyncGroup
        End Sub
        Public Sub writeCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate) Implements ICommunicationRemote.writeCompleteDeviceAsync
        End Sub
        Public Function openConnection(ByVal anValidate As TValidateType) As Boolean Implements ICommunicationRemote.openConnection
            Return False
        End Function
        Public Sub closeConnection() Implements ICommunicationRemote.closeConnection
        End Sub
    End Class

    <Fact>
    Public Sub ADisconnectWithoutNoticeTellsTheClientNothing()
        Dim aDevice As New CScriptedDevice
        Dim aConnection As New Connection("quiet disconnect", aDevice)
        Dim aCommunication As ICommunicationRemote = Communication(aConnection)
        Dim aNotified As New List(Of Boolean)
        AddHandler aCommunication.OnDisconnect, Sub(bNotifyGUI) aNotified.Add(bNotifyGUI)
        ' After a disconnect with False, nothing is expected to reach the client's handler, and
        ' the proxy is expected to keep the same communication object.
        aDevice.Disconnect(False)
        Assert.Empty(aNotified)
        Assert.Same(aCommunication, Communication(aConnection))
    End Sub

    <Fact>
    Public Sub ABatchIsRaisedOnlyWhenCompleteAndALaterEventOnItsOwn()
        Dim aDevice As New CScriptedDevice
        Dim aConnection As New Connection("batch", aDevice)
        Dim aEvents As ConcurrentQueue(Of String) = Listen(Communication(aConnection))
        aDevice.StartBatch(2)
        aDevice.Read("First")
        ' With a batch of two announced, the first read must not appear within 300 ms. This
        ' negative wait only proves that nothing arrived within that window. No invokeControl is
        ' set in this test.
        Assert.False(Connection.WaitFor(Function() aEvents.Count > 0, 300))
        aDevice.Read("Second")
        Assert.True(Connection.WaitFor(Function() aEvents.Count = 2))
        Assert.Equal({"read First=1", "read Second=1"}, aEvents)
        ' The third read comes after the batch is complete and must arrive alone, with nothing
        ' extra in the following 300 ms.
        aDevice.Read("Third")
        Assert.True(Connection.WaitFor(Function() aEvents.Count = 3))
        Assert.False(Connection.WaitFor(Function() aEvents.Count > 3, 300))
        Assert.Equal({"read First=1", "read Second=1", "read Third=1"}, aEvents)
    End Sub

    <Fact>
    Public Sub AStatementTheProxyDoesNotKnowStopsTheRestOfTheBatch()
        Dim aCommunication As ICommunicationRemote = Communication(New Connection("unknown statement"))
        Dim aEvents As ConcurrentQueue(Of String) = Listen(aCommunication)
        Dim aControl As New Control
        aControl.CreateControl()
        aCommunication.invokeControl = aControl
        Dim aBatch As New CPackedFormatter
        ' Builds the raise-events request by hand as three statements. Statement ids come from
        ' CRemoteFormatter, so index 1 is keyed "$Stmnt1" and holds the unknown statement
        ' "$Unknown" between two valid read statements.
        aBatch.Add("$Method", Business.CRemoteCommunication.MTDRAISEEVENTS)
        aBatch.Add("$StmntCount", 3)
        Business.CRemoteCommunication.PackReadArg(0, New Host.CItemResult With {.Item = "First", .Value = "1"}, aBatch)
        aBatch.Add(CRemoteFormatter.StatementId(1), "$Unknown")
        Business.CRemoteCommunication.PackReadArg(2, New Host.CItemResult With {.Item = "Third", .Value = "3"}, aBatch)
        ' The request as a whole still answers True, but only the first read is expected:
        ' statement 1 stops the batch, so statement 2 is never raised. The extra DoEvents lets any
        ' further queued event run before the final check.
        Assert.True(CType(aCommunication, Presentation.CRemoteCommunication).ProcessPackedRequest(aBatch))
        Assert.True(Connection.WaitFor(Function() aEvents.Count > 0))
        Application.DoEvents()
        Assert.Equal({"read First=1"}, aEvents)
    End Sub

    <Fact>
    Public Sub APropertyStoreNeedsTheNameAndTheFlag()
        Dim aConnection As New Connection("store arguments")
        ' Creates an environment proxy by hand on the function proxy, so that the property store
        ' can be created with explicit arguments. The store name alone is refused; the name plus
        ' "true" is accepted.
        Dim aEnvironment As New Presentation.CRemoteFuncAppEnvironment(aConnection.Proxy)
        Assert.True(aEnvironment.CreateRemote())
        Assert.False(New Presentation.CRemotePropertyStore(aEnvironment).CreateRemote({"Settings"}))
        Assert.True(New Presentation.CRemotePropertyStore(aEnvironment).CreateRemote({"Settings", "true"}))
    End Sub

    <Fact>
    Public Sub ARoutedCallAnswersItsDefaultWhenTheHostThrows()
        ' Neither key is held by the host environment. The test expects Nothing from both calls,
        ' the default answer when the host call fails.
        Dim aEnvironment As IAppEnvironment = New Connection("host throws").Proxy.Environment
        Assert.Null(aEnvironment.GetDictionaryText("Missing"))
        Assert.Null(aEnvironment.GetRawTable("Missing"))
    End Sub

End Class
