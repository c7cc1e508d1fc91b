' Carries communication event arguments as a flat object array so they can be added to a message
' stream and rebuilt from it. The interface constructor copies an ICommunicationItemEventArgs into
' six fixed slots, ToStream hands that array out, and the array constructor wraps a received array
' so each property reads back its slot. CRemoteCommunicationReadArg extends the layout with two
' read-result slots at indices 6 and 7.
Imports System.Runtime.InteropServices

Namespace Business
    <ComVisible(False)> Public Class CRemoteCommunicationArg
        Implements MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs

        ''' <summary>
        ''' Slot order: 0 Item, 1 ResponseCode, 2 ResponseCodeClass, 3 ResponseCodeText, 4
        ''' CommunicationStatus, 5 DeviceStatus; the copying constructors and the property getters
        ''' both depend on it.
        ''' </summary>
        Protected m_Args() As Object = Nothing
        ''' <summary>
        ''' Leaves m_Args Nothing for a derived constructor to fill; CRemoteCommunicationReadArg's
        ''' interface constructor relies on it.
        ''' </summary>
        Protected Sub New()
        End Sub
        Public Sub New(ByVal communicationArg As MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs)
            m_Args = New Object() {communicationArg.Item, _
                                   communicationArg.ResponseCode, _
                                   communicationArg.ResponseCodeClass, _
                                   communicationArg.ResponseCodeText, _
                                   communicationArg.CommunicationStatus, _
                                   communicationArg.DeviceStatus}
        End Sub
        ''' <summary>
        ''' Keeps the received array as is, without checking length or element types; a short or
        ''' mistyped array fails only when the property for that slot is read.
        ''' </summary>
        Public Sub New(ByVal aArgs() As Object)
            m_Args = aArgs
        End Sub
        ''' <summary>
        ''' Returns the array this object holds, not a copy, so changes to it show through the
        ''' properties.
        ''' </summary>
        Public Function ToStream() As Object()
            Return m_Args
        End Function

        '************************************************
        '*** implements ICommunicationItemEventArgs
        '************************************************

        Public ReadOnly Property Item() As String Implements MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs.Item
            Get
                Return DirectCast(m_Args(0), String)
            End Get
        End Property

        Public ReadOnly Property ResponseCode() As Integer() Implements MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs.ResponseCode
            Get
                ' DirectCast needs the slot to hold an Integer array exactly; any other type
                ' throws InvalidCastException.
                Return DirectCast(m_Args(1), Integer())
            End Get
        End Property

        Public ReadOnly Property ResponseCodeClass() As MIDETRA.DTM.PrivateFunctions.TResponseCodeClass Implements MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs.ResponseCodeClass
            Get
                Return DirectCast(m_Args(2), MIDETRA.DTM.PrivateFunctions.TResponseCodeClass)
            End Get
        End Property

        Public ReadOnly Property ResponseCodeText() As String Implements MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs.ResponseCodeText
            Get
                Return DirectCast(m_Args(3), String)
            End Get
        End Property

        Public ReadOnly Property CommunicationStatus() As Integer Implements MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs.CommunicationStatus
            Get
                ' The slot must hold a boxed Integer; a boxed Long or Short throws
                ' InvalidCastException even when its value fits.
                Return DirectCast(m_Args(4), Integer)
            End Get
        End Property

        Public ReadOnly Property DeviceStatus() As Integer Implements MIDETRA.DTM.PrivateFunctions.ICommunicationItemEventArgs.DeviceStatus
            Get
                Return DirectCast(m_Args(5), Integer)
            End Get
        End Property
    End Class

    <ComVisible(False)> Public Class CRemoteCommunicationReadArg
        Inherits CRemoteCommunicationArg
        Implements MIDETRA.DTM.PrivateFunctions.IReadItemEventArgs

        ''' <summary>
        ''' Same six slots as the base, plus DoubleValue at 6 and Value at 7; the base's protected
        ''' parameterless constructor runs first and leaves m_Args for this assignment.
        ''' </summary>
        Public Sub New(ByVal communicationArg As MIDETRA.DTM.PrivateFunctions.IReadItemEventArgs)
            m_Args = New Object() {communicationArg.Item, _
                                   communicationArg.ResponseCode, _
                                   communicationArg.ResponseCodeClass, _
                                   communicationArg.ResponseCodeText, _
                                   communicationArg.CommunicationStatus, _
                                   communicationArg.DeviceStatus, _
                                   communicationArg.DoubleValue, _
                                   communicationArg.Value}
        End Sub
        Public Sub New(ByVal aArgs() As Object)
            MyBase.New(aArgs)
        End Sub
        ' *****************************************************************************************
        ' *** implements IReadItemEventArgs *******************************************************
        ' *****************************************************************************************

        Public ReadOnly Property DoubleValue() As Double Implements MIDETRA.DTM.PrivateFunctions.IReadItemEventArgs.DoubleValue
            Get
                Return DirectCast(m_Args(6), Double)
            End Get
        End Property

        Public ReadOnly Property IntValue() As Integer Implements MIDETRA.DTM.PrivateFunctions.IReadItemEventArgs.IntValue
            Get
                ' Reads the DoubleValue slot through CInt, which rounds halves to even, so 2.5
                ' gives 2 and 3.5 gives 4, and a value outside the Integer range throws
                ' OverflowException.
                Return CInt(m_Args(6))
            End Get
        End Property

        Public ReadOnly Property Value() As String Implements MIDETRA.DTM.PrivateFunctions.IReadItemEventArgs.Value
            Get
                Return DirectCast(m_Args(7), String)
            End Get
        End Property
    End Class
End Namespace
