' Stand-in for the device behind the host's communication: named items with values, answering each
' call at once with one event per item.
Imports System.Windows.Forms
Imports MIDETRA.DTM.PrivateFunctions

Namespace Host

    Public Class CDevice
        Implements ICommunicationRemote

        Public ReadOnly Items As New Dictionary(Of String, String)
        Public IsOpen As Boolean = False

        Public Event CreateEventStream(ByVal nSize As Integer) Implements ICommunicationRemote.CreateEventStream
        Public Event OnDisconnect(ByVal bNotifyGUI As Boolean) Implements ICommunicationRemote.OnDisconnect
        Public Event ErrorAsyncEvent As CommunicationResultEventHandler Implements ICommunicationRemote.ErrorAsyncEvent
        Public Event ReadAsyncEvent As ReadResultEventHandler Implements ICommunicationRemote.ReadAsyncEvent
        Public Event WriteAsyncEvent As CommunicationResultEventHandler Implements ICommunicationRemote.WriteAsyncEvent

        Public Property invokeControl() As Control Implements ICommunicationRemote.invokeControl

        ''' <summary>
        ''' Announces the number of results, then answers each item: a read with its stored value, a
        ''' write by storing the value, an unknown item with an error. Progress goes to aProgress.
        ''' </summary>
        Private Sub Process(ByVal astrItems() As String, ByVal astrValues() As String, ByVal aProgress As ProgressDelegate)
            RaiseEvent CreateEventStream(astrItems.Length)
            For i As Integer = 0 To astrItems.Length - 1
                Dim aResult As New CItemResult With {.Item = astrItems(i)}
                If Not Items.ContainsKey(aResult.Item) Then
                    aResult.ResponseCodeClass = TResponseCodeClass.Error
                    aResult.ResponseCodeText = "unknown item"
                    RaiseEvent ErrorAsyncEvent(aResult)
                ElseIf astrValues Is Nothing Then
                    aResult.Value = Items(aResult.Item)
                    Double.TryParse(aResult.Value, aResult.DoubleValue)
                    RaiseEvent ReadAsyncEvent(aResult)
                Else
                    Items(aResult.Item) = astrValues(i)
                    RaiseEvent WriteAsyncEvent(aResult)
                End If
                If aProgress IsNot Nothing Then aProgress((i + 1) * 100 \ astrItems.Length)
            Next
        End Sub

        Private Function AllItems() As String()
            Return Items.Keys.ToArray()
        End Function

        Public Function openConnection(ByVal anValidate As TValidateType) As Boolean Implements ICommunicationRemote.openConnection
            IsOpen = True
            Return True
        End Function

        Public Sub closeConnection() Implements ICommunicationRemote.closeConnection
            IsOpen = False
            RaiseEvent OnDisconnect(True)
        End Sub

        Public Sub abortAllAsync() Implements ICommunicationRemote.abortAllAsync
        End Sub

        Public Sub readAsync(ByVal a_strItem As String) Implements ICommunicationRemote.readAsync
            Process({a_strItem}, Nothing, Nothing)
        End Sub

        Public Sub readAsync(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItem As String) Implements ICommunicationRemote.readAsync
            readAsync(a_strItem)
        End Sub

        Public Sub readAsyncGroup(ByVal a_strItems() As String) Implements ICommunicationRemote.readAsyncGroup
            Process(a_strItems, Nothing, Nothing)
        End Sub

        Public Sub readAsyncGroup(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItems() As String) Implements ICommunicationRemote.readAsyncGroup
            readAsyncGroup(a_strItems)
        End Sub

        Public Sub readCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate) Implements ICommunicationRemote.readCompleteDeviceAsync
            Process(AllItems(), Nothing, a_ProgressDelegate)
        End Sub

        Public Sub writeAsync(ByVal a_strItem As String, ByVal a_strValue As String) Implements ICommunicationRemote.writeAsync
            Process({a_strItem}, {a_strValue}, Nothing)
        End Sub

        Public Sub writeAsyncGroup(ByVal a_strItems() As String, ByVal a_strValues() As String) Implements ICommunicationRemote.writeAsyncGroup
            Process(a_strItems, a_strValues, Nothing)
        End Sub

        ''' <summary>
        ''' Writes every item with the value it holds.
        ''' </summary>
        Public Sub writeCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate) Implements ICommunicationRemote.writeCompleteDeviceAsync
            Process(AllItems(), Items.Values.ToArray(), a_ProgressDelegate)
        End Sub
    End Class

    ''' <summary>
    ''' The result of one item, as the device reports it.
    ''' </summary>
    Public Class CItemResult
        Implements IReadItemEventArgs

        Public Property Item() As String Implements ICommunicationItemEventArgs.Item
        Public Property ResponseCode() As Integer() Implements ICommunicationItemEventArgs.ResponseCode
        Public Property ResponseCodeClass() As TResponseCodeClass Implements ICommunicationItemEventArgs.ResponseCodeClass
        Public Property ResponseCodeText() As String Implements ICommunicationItemEventArgs.ResponseCodeText
        Public Property CommunicationStatus() As Integer Implements ICommunicationItemEventArgs.CommunicationStatus
        Public Property DeviceStatus() As Integer Implements ICommunicationItemEventArgs.DeviceStatus
        Public Property DoubleValue() As Double Implements IReadItemEventArgs.DoubleValue
        Public Property Value() As String Implements IReadItemEventArgs.Value

        Public ReadOnly Property IntValue() As Integer Implements IReadItemEventArgs.IntValue
            Get
                Return CInt(DoubleValue)
            End Get
        End Property
    End Class

End Namespace
