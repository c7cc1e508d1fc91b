Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Remoting
Imports Xunit

''' <summary>
''' The rules of the packed arguments and events that every job rests on.
''' </summary>
Public Class RuleTests

    Private Shared Function RemoteArgument(ByVal astrValue As String, ByVal dValue As Double) As Business.CRemoteFunctionArgument
        ' Wraps a host argument named "X" whose text and number are set independently, so the
        ' tests can tell which of the two the wrapper reads.
        Return New Business.CRemoteFunctionArgument(New Host.CArgument With {.Name = "X", .Value = astrValue, .DoubleValue = dValue})
    End Function

    <Fact>
    Public Sub ValueSetsTheNumberAndItsParseType()
        Dim aArg As Business.CRemoteFunctionArgument = RemoteArgument("nonsense", 5)
        ' The host's number 5 is ignored: the wrapper derives its number from the text, and
        ' "nonsense" gives 0.
        Assert.Equal(0.0, aArg.DoubleValue)
        Assert.Equal(0, aArg.IntValue)
        aArg.Value = "12"
        Assert.Equal(12.0, aArg.DoubleValue)
        Assert.Equal(TypeCode.Int32, CType(aArg.ToStream()(17), TypeCode))
        aArg.Value = (2.5).ToString()
        Assert.Equal(2.5, aArg.DoubleValue)
        Assert.Equal(TypeCode.Double, CType(aArg.ToStream()(17), TypeCode))
        ' IntValue is expected to be 2 for 2.5 and 4 for 3.5, which is rounding halves to the even
        ' number, as CInt does in Visual Basic.
        Assert.Equal(2, aArg.IntValue)
        aArg.DoubleValue = 3.5
        ' Setting the number writes its current-culture text into Value, which then decides the
        ' parse type again.
        Assert.Equal((3.5).ToString(), aArg.Value)
        Assert.Equal(4, aArg.IntValue)
        aArg.Value = "text"
        Assert.Equal(0.0, aArg.DoubleValue)
        Assert.Equal(TypeCode.String, CType(aArg.ToStream()(17), TypeCode))
    End Sub

    <Fact>
    Public Sub CopyWritesOnlyTheWritableValuesAndTheStringWins()
        Dim aSource As New Host.CArgument With {.Name = "Source", .Range = "0..9", .Value = "7", .DoubleValue = 99, .ErrorMessage = "too high", .IconIndex = 3, .TimeStamp = New DateTime(2026, 1, 2)}
        Dim aDestination As Business.CRemoteFunctionArgument = RemoteArgument("1", 1)
        ' Copy leaves the destination's Name and Range alone. The destination's number is expected
        ' to be 7, taken from the text "7", not the source's 99, so the string decides the number.
        Business.CRemoteFunctionArgument.Copy(aSource, aDestination)
        Assert.Equal("X", aDestination.Name)
        Assert.Null(aDestination.Range)
        Assert.Equal("7", aDestination.Value)
        Assert.Equal(7.0, aDestination.DoubleValue)
        Assert.Equal("too high", aDestination.ErrorMessage)
        Assert.Equal(3, aDestination.IconIndex)
        Assert.Equal(New DateTime(2026, 1, 2), aDestination.TimeStamp)
    End Sub

    <Fact>
    Public Sub EventArgumentsRoundTripAndUnknownStatementsAreRefused()
        Dim aStream As New CDictionaryStream
        Dim aError As New Host.CItemResult With {.Item = "Level", .ResponseCode = {7}, .ResponseCodeClass = TResponseCodeClass.Error, .ResponseCodeText = "unknown item", .CommunicationStatus = 1, .DeviceStatus = 2}
        ' Packs an error event as statement 0 and unpacks it. Every field is expected back, and
        ' the statement id is expected under "$Stmnt0".
        Assert.True(Business.CRemoteCommunication.PackArg(0, Business.CRemoteCommunication.STMNTERRORASYNCEVENT, aError, aStream))
        Dim aBack As ICommunicationItemEventArgs = Business.CRemoteCommunication.UnpackArg(0, aStream)
        Assert.Equal({"Level", "unknown item"}, {aBack.Item, aBack.ResponseCodeText})
        Assert.Equal({7}, aBack.ResponseCode)
        Assert.Equal(TResponseCodeClass.Error, aBack.ResponseCodeClass)
        Assert.Equal({1, 2}, {aBack.CommunicationStatus, aBack.DeviceStatus})
        Assert.Equal(Business.CRemoteCommunication.STMNTERRORASYNCEVENT, aStream.StringItem(CRemoteFormatter.StatementId(0)))

        Dim aRead As New Host.CItemResult With {.Item = "Pressure", .Value = "2.5", .DoubleValue = 2.5}
        ' Index -1 is used for the read statement in the same stream. The unpacked IntValue of 2.5
        ' is expected to be 2.
        Assert.True(Business.CRemoteCommunication.PackReadArg(-1, aRead, aStream))
        Dim aReadBack As IReadItemEventArgs = Business.CRemoteCommunication.UnpackReadArg(-1, aStream)
        Assert.Equal({"Pressure", "2.5"}, {aReadBack.Item, aReadBack.Value})
        Assert.Equal(2.5, aReadBack.DoubleValue)
        Assert.Equal(2, aReadBack.IntValue)

        Dim nCount As Integer = aStream.Count
        ' A method id is not a statement, so PackArg is expected to refuse it and leave the
        ' stream's entry count unchanged.
        Assert.False(Business.CRemoteCommunication.PackArg(1, Business.CRemoteCommunication.MTDRAISEEVENTS, aError, aStream))
        Assert.Equal(nCount, aStream.Count)
    End Sub

    <Fact>
    Public Sub ArgumentsRoundTripWithTheClientAndACountMismatchAnswersNothing()
        Dim aStream As New CPackedFormatter
        Dim aArgs() As IFunctionArgument = {New Host.CArgument With {.Name = "A", .Value = "2", .DoubleValue = 2}, New Host.CArgument With {.Name = "B", .Value = "text"}}
        ' The client name travels with the arguments and comes back through the ByRef parameter. B
        ' has no number set, yet its text survives the round trip.
        Assert.True(Business.CRemoteFunctionDepend.PackArgs(aArgs, "client", aStream))
        Dim strClient As String = Nothing
        Dim aBack() As IFunctionArgumentEx = Business.CRemoteFunctionDepend.UnpackArgs(aStream, strClient)
        Assert.Equal("client", strClient)
        Assert.Equal({"A", "B"}, {aBack(0).Name, aBack(1).Name})
        Assert.Equal({"2", "text"}, {aBack(0).Value, aBack(1).Value})
        Assert.Equal(2.0, aBack(0).DoubleValue)

        Dim aDestination() As IFunctionArgumentEx = {New Host.CArgument, New Host.CArgument}
        ' This overload fills the given array and returns that same array. The destination's names
        ' stay Nothing, matching Copy. A destination of one element against two packed arguments
        ' gives Nothing.
        Assert.Same(aDestination, Business.CRemoteFunctionDepend.UnpackArgs(aStream, aDestination, strClient))
        Assert.Equal("text", aDestination(1).Value)
        Assert.Null(aDestination(1).Name)
        Assert.Null(Business.CRemoteFunctionDepend.UnpackArgs(aStream, {New Host.CArgument}, strClient))
    End Sub

    <Fact>
    Public Sub AProxyRefusesAStubOfTheWrongType()
        ' The channel's table maps IFunctionDepend to a property store stub, and CreateStub
        ' matches by type and calls that creator. The False must therefore come from Attach or
        ' CreateWellKnownObjects, the other steps of CreateRemote that can refuse.
        Dim aChannel As New CRemoteChannel("wrong type", {New CRemoteStub.TItem(GetType(IFunctionDepend), Function(astrArgs) New Business.CRemotePropertyStore(New Host.CPropertyStore))})
        Assert.False(New Presentation.CRemoteFunctionDepend(aChannel).CreateRemote())
    End Sub

End Class
