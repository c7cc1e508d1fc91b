Imports System.Collections.Concurrent
Imports System.IO
Imports System.Windows.Forms
Imports MIDETRA.DTM.CallContext
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Remoting

''' <summary>
''' Does the caller's part: builds the host stand-ins and a channel whose root creates the business
''' stub of the host's function, connects the presentation proxy and runs each job from it.
''' </summary>
Public Class Example

    ''' <summary>
    ''' Carries communication results from the event handlers to PrintEvents, which blocks in Take
    ''' until each expected result has arrived, so results print in the order they were added.
    ''' Asking for more results than a call produces blocks Main for good.
    ''' </summary>
    Private Shared m_Events As New BlockingCollection(Of String)

    ''' <summary>
    ''' The private function: doubles each argument and returns their new sum.
    ''' </summary>
    Public Shared Function Twice(ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment) As Object
        ' CPrivateFunction.Create, called by Host.CFunction.Execute, finds this method by its
        ' name, Public Shared, and exact parameter types (IFunctionArgumentEx(), IAppEnvironment)
        ' in a public type of the module's assembly. Changing any of these makes Execute return
        ' Nothing. Only DoubleValue is doubled and Value stays as it was. With Main's arguments, 2
        ' and 3.5 become 4 and 7 and the result is 11. An empty array gives 0.
        Dim dSum As Double = 0
        For Each aArg As IFunctionArgumentEx In aArgs
            aArg.DoubleValue = aArg.DoubleValue * 2
            dSum += aArg.DoubleValue
        Next
        Return dSum
    End Function

    ''' <summary>
    ''' The update: sets each argument back to its default value.
    ''' </summary>
    Public Shared Function Reset(ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment) As Boolean
        ' Matches CPrivateFunction.PrivFuncDelegate, so Main can pass it with AddressOf. With
        ' Main's arguments, A's Value goes back to "1" and B's to "0", while DoubleValue is left
        ' as it was.
        For Each aArg As IFunctionArgumentEx In aArgs
            aArg.Value = aArg.DefaultValue
        Next
        Return True
    End Function

    ''' <summary>
    ''' The values are joined with ", " after the job name, and a Nothing value shows as an empty
    ''' string.
    ''' </summary>
    Private Shared Sub Print(ByVal astrJob As String, ByVal ParamArray aValues() As Object)
        Console.WriteLine(astrJob & ": " & String.Join(", ", aValues))
    End Sub

    ''' <summary>
    ''' Prints exactly nCount queued results, waiting for each one in turn.
    ''' </summary>
    Private Shared Sub PrintEvents(ByVal nCount As Integer)
        For i As Integer = 1 To nCount
            Print("Communication", m_Events.Take())
        Next
    End Sub

    Public Shared Sub Main()
        Dim aDevice As New Host.CDevice
        aDevice.Items("Pressure") = "1.5"
        aDevice.Items("Mode") = "Auto"
        ' The host's Communication is this CDevice itself, so the items set above are the ones
        ' step 7 reads and writes.
        Dim aEnvironment As New Host.CAppEnvironment With {.AppPath = AppDomain.CurrentDomain.BaseDirectory, .Language = "en", .SystemTag = "PT-101", .UserLevel = 2, .Communication = aDevice}
        ' Row 1, column 0 of this table is "psi", which step 5 reads back.
        aEnvironment.RawTables("Units") = New String(,) {{"bar", "1"}, {"psi", "0.0689"}}
        aEnvironment.Texts("Greeting") = "Hello"
        aEnvironment.Config("Timeout") = 30
        ' DoubleValue is set to match Value because Twice works only on DoubleValue and Reset only
        ' on Value.
        Dim aArgs() As IFunctionArgumentEx = {New Host.CArgument With {.Name = "A", .Value = "2", .DoubleValue = 2, .DefaultValue = "1"},
                                              New Host.CArgument With {.Name = "B", .Value = "3.5", .DoubleValue = 3.5, .DefaultValue = "0"}}
        ' The module is this program's own assembly file name. The host loads it from AppPath (the
        ' base directory) and looks for Twice there.
        Dim aHostFunction As New Host.CFunction(Path.GetFileName(GetType(Example).Assembly.Location), "Twice", aArgs, aEnvironment)
        ' The factory ignores its string arguments and always wraps the one host function built
        ' above.
        Dim aChannel As New CRemoteChannel("example", {New CRemoteStub.TItem(GetType(IFunctionDepend), Function(astrArgs) New Business.CRemoteFunctionDepend(aHostFunction))})

        ' 1. Connect
        Dim aFunction As New Presentation.CRemoteFunctionDepend(aChannel)
        Print("Connect", aFunction.CreateRemote(), aFunction.ModuleName, aFunction.FuncName)

        ' 2. Arguments
        Dim aAttached() As IFunctionArgumentEx = aFunction.AttachArgs()
        Print("Arguments", aAttached(0).Name & "=" & aAttached(0).Value, aAttached(1).Name & "=" & aAttached(1).Value)
        aAttached(0).Value = "4"
        ' CFunction.DetachArgs records only the client name and ignores the array it is given, so
        ' host A changes only if the attached arguments are the host's own objects.
        aFunction.DetachArgs(aAttached, "example")
        Print("Arguments", "host A=" & aArgs(0).Value, "client " & aHostFunction.Client)

        ' 3. Execute
        Print("Execute", aFunction.Execute("example"), "host A=" & aArgs(0).Value, "host B=" & aArgs(1).Value)

        ' 4. Update
        Print("Update", aFunction.Update(AddressOf Reset, CCallContext.eAction.Write, "example"), "action " & aEnvironment.Action.ToString(), "host A=" & aArgs(0).Value, "host B=" & aArgs(1).Value)

        ' 5. Environment
        Dim aRemoteEnvironment As IAppEnvironment = aFunction.Environment
        aRemoteEnvironment.TraceMessage("traced", TSeverity.Info)
        ' Arguments are evaluated left to right, so ShowMessage has run before the host's Messages
        ' are joined at the end. The host CAppEnvironment answers with the default button: YesNo
        ' gives {Yes, No}, and Button2 (256) \ Button2 = 1 picks No. "Timeout" is set to 30, while
        ' "Retries" is missing, so its default of 3 comes back.
        Print("Environment", aRemoteEnvironment.AppPath, aRemoteEnvironment.Language, aRemoteEnvironment.SystemTag, aRemoteEnvironment.UserLevel,
              aRemoteEnvironment.GetRawTable("Units")(1, 0), aRemoteEnvironment.GetDictionaryText("Greeting"),
              aRemoteEnvironment.ShowMessage("Save?", "Example", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2),
              aRemoteEnvironment.GetConfigValue("Timeout", 10), aRemoteEnvironment.GetConfigValue("Retries", 3), String.Join("|", aEnvironment.Messages))

        ' 6. Property store
        Dim aStore As IPropertyStore = aRemoteEnvironment.GetPropertyStore("Settings", False)
        aStore.Data("Unit") = "bar"
        aStore.AddListener("example", Sub(aOriginatorId, aReceiverId, aMessage) Print("Property store", "from " & aOriginatorId & " to " & aReceiverId & ": " & aMessage))
        ' CAppEnvironment makes one CPropertyStore per name on first request and returns that same
        ' one afterwards, so this reaches the host store named "Settings". Each listener gets the
        ' originator, its own receiver id and the message.
        aEnvironment.GetPropertyStore("Settings", False).Notify("host", "changed")
        aStore.Notify("example", "saved")
        aStore.RemoveListener("example")
        ' Sent after RemoveListener("example"), and the host store calls only the listeners still
        ' in its list.
        aStore.Notify("example", "not heard")
        ' Hashtable gives Nothing for a missing key, so ToString throws here if "Unit" did not
        ' reach the host store.
        Print("Property store", "host Unit=" & aEnvironment.GetPropertyStore("Settings", False).Data("Unit").ToString())
        ' CType throws InvalidCastException if the store does not implement IDisposable.
        CType(aStore, IDisposable).Dispose()

        ' 7. Communication
        Dim aCommunication As ICommunicationRemote = CType(aRemoteEnvironment.Communication, ICommunicationRemote)
        AddHandler aCommunication.ReadAsyncEvent, Sub(e) m_Events.Add("read " & e.Item & "=" & e.Value & " (" & e.DoubleValue & ")")
        AddHandler aCommunication.WriteAsyncEvent, Sub(e) m_Events.Add("wrote " & e.Item)
        AddHandler aCommunication.ErrorAsyncEvent, Sub(e) m_Events.Add("error " & e.Item & ": " & e.ResponseCodeText)
        ' CDevice.closeConnection raises OnDisconnect(True), and this handler prints at once
        ' rather than going through the queue.
        AddHandler aCommunication.OnDisconnect, Sub(bNotifyGUI) Print("Disconnect", "OnDisconnect(" & bNotifyGUI & ")")
        ' CDevice.openConnection only sets IsOpen and returns True, and the read and write calls
        ' below don't check it.
        Print("Communication", "open " & aCommunication.openConnection(TValidateType.None))
        ' Pressure holds "1.5", giving one read result with DoubleValue 1.5.
        aCommunication.readAsync("Pressure")
        PrintEvents(1)
        aCommunication.writeAsync("Mode", "Manual")
        PrintEvents(1)
        ' Mode was written as "Manual", which Double.TryParse can't read, so its DoubleValue shows
        ' 0. Level is not a device item and gives an error, so two results come.
        aCommunication.readAsyncGroup({"Mode", "Level"})
        PrintEvents(2)
        aCommunication.writeAsyncGroup({"Pressure"}, {"2.5"})
        PrintEvents(1)
        ' Reads every device item (Pressure and Mode), so two results come. Progress is (i + 1) *
        ' 100 \ 2, which gives 50 and then 100.
        aCommunication.readCompleteDeviceAsync(Sub(nPercent) Print("Communication", "progress " & nPercent & "%"))
        PrintEvents(2)

        ' 8. Disconnect
        aCommunication.closeConnection()
        ' IsNot compares references, so this prints whether the remote environment now hands out a
        ' different communication object than before closeConnection.
        Print("Disconnect", "fresh proxy " & (aRemoteEnvironment.Communication IsNot aCommunication))
    End Sub

End Class
