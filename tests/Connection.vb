Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Remoting

''' <summary>
''' Joins the host stand-ins and the library as the example does, with the example's private function: a channel whose root creates the
''' business stub of the host's function, and the presentation proxy connected to it.
''' </summary>
Public Class Connection
    Public ReadOnly Device As ICommunicationRemote
    Public ReadOnly Environment As New Host.CAppEnvironment
    Public ReadOnly Args() As Host.CArgument
    Public ReadOnly HostFunction As Host.CFunction
    Public ReadOnly Channel As CRemoteChannel
    Public ReadOnly Proxy As Presentation.CRemoteFunctionDepend

    Public Sub New(ByVal astrChannelId As String, Optional ByVal aDevice As ICommunicationRemote = Nothing)
        Device = If(aDevice, New Host.CDevice)
        Environment = New Host.CAppEnvironment With {.AppPath = Path.GetDirectoryName(GetType(Connection).Assembly.Location), .Language = "de", .SystemTag = "TT-1", .UserLevel = 3, .Communication = Device}
        Args = {New Host.CArgument With {.Name = "A", .Value = "2", .DoubleValue = 2, .DefaultValue = "1"},
                New Host.CArgument With {.Name = "B", .Value = "5", .DoubleValue = 5, .DefaultValue = "0"}}
        HostFunction = New Host.CFunction(Path.GetFileName(GetType(Example).Assembly.Location), "Twice", Args, Environment)
        Channel = New CRemoteChannel(astrChannelId, {New CRemoteStub.TItem(GetType(IFunctionDepend), Function(astrArgs) New Business.CRemoteFunctionDepend(HostFunction))})
        Proxy = New Presentation.CRemoteFunctionDepend(Channel)
        Proxy.CreateRemote()
    End Sub

    ''' <summary>
    ''' Pumps this thread's messages until the condition holds or the time is up.
    ''' </summary>
    Public Shared Function WaitFor(ByVal aCondition As Func(Of Boolean), Optional ByVal nMilliseconds As Integer = 5000) As Boolean
        Dim aWatch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        While Not aCondition() AndAlso aWatch.ElapsedMilliseconds < nMilliseconds
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Return aCondition()
    End Function
End Class
