' Holds every property of a function argument in one flat object array so it can be placed in a
' message stream and rebuilt on the other side. The first constructor snapshots an
' IFunctionArgument into that array in the order of the Fields enum. The second wraps an array
' taken from a stream, and ToStream hands the same array back. Getters cast the slot at the enum's
' index, and setters write back into it; the numeric and text value setters also keep Value,
' DoubleValue and TypeCode in step. Copy moves the writable fields of one argument onto another,
' which is how unpacked values reach local arguments.
Option Strict On

Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Remoting
Imports ICS.Libraries.Core

Namespace Business
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRemoteFunctionArgument
    Implements IFunctionArgumentEx

    ''' <summary>
    ''' The only state of the class; every property indexes it through Fields, so its length and
    ''' element order must match that enum.
    ''' </summary>
    Private m_Args() As Object = Nothing

    ''' <summary>
    ''' Each member's ordinal is an array index, so this order must match the initializer in the
    ''' first constructor and any array built by a sender; inserting or reordering a member shifts
    ''' every later slot.
    ''' </summary>
    Private Enum Fields
        Comment
        CommunicationItem
        DataSource
        DefaultValue
        DirectoryFlags
        DoubleValue
        ErrorMessage
        ID
        IconIndex
        Name
        ParameterFlags
        Range
        SeparatorFlags
        ShortName
        TreeItemFlags
        Unit
        Value
        ''' <summary>
        ''' This slot has no property of its own; it holds the classification from
        ''' CVariantValue.TypeToParse, which DoubleValue and IntValue check before reading the
        ''' numeric slot.
        ''' </summary>
        TypeCode
        [Class]
        Edit
        Conversion
        DisplayValue
        RawDisplayList
        SelectedRow
        HelpID
        TimeStamp
    End Enum

    Public Sub New(ByVal aFunctionArgument As IFunctionArgument)
        ' The element order mirrors Fields one for one, except that the TypeCode slot is computed
        ' from Value rather than read from the source.
        m_Args = New Object() _
        {aFunctionArgument.Comment, _
        aFunctionArgument.CommunicationItem, _
        aFunctionArgument.DataSource, _
        aFunctionArgument.DefaultValue, _
        aFunctionArgument.DirectoryFlags, _
        aFunctionArgument.DoubleValue, _
        aFunctionArgument.ErrorMessage, _
        aFunctionArgument.ID, _
        aFunctionArgument.IconIndex, _
        aFunctionArgument.Name, _
        aFunctionArgument.ParameterFlags, _
        aFunctionArgument.Range, _
        aFunctionArgument.SeparatorFlags, _
        aFunctionArgument.ShortName, _
        aFunctionArgument.TreeItemFlags, _
        aFunctionArgument.Unit, _
        aFunctionArgument.Value, _
        CVariantValue.TypeToParse(aFunctionArgument.Value), _
        aFunctionArgument.Class, _
        aFunctionArgument.Edit, _
        aFunctionArgument.Conversion, _
        aFunctionArgument.DisplayValue, _
        aFunctionArgument.RawDisplayList, _
        aFunctionArgument.SelectedRow, _
        aFunctionArgument.HelpID, _
        aFunctionArgument.TimeStamp}
    End Sub

    ''' <summary>
    ''' The array is wrapped as given, with no length or type check, and is not copied, so setters
    ''' change the caller's array; a short or mistyped array only fails later, in a getter.
    ''' </summary>
    Public Sub New(ByVal aArgs() As Object)
        m_Args = aArgs
    End Sub

    ''' <summary>
    ''' Returns the live array, so changes to it change this argument and the reverse.
    ''' </summary>
    Public Function ToStream() As Object()
        Return m_Args
    End Function

    ''' <summary>
    ''' Only fields settable through IFunctionArgument are copied, so ID, Name, Range and the other
    ''' read-only fields keep the destination's values. When the destination is this class, Value is
    ''' set after DoubleValue and re-derives DoubleValue and TypeCode from the text, so the text
    ''' decides the final numeric value.
    ''' </summary>
    Public Shared Sub Copy(ByVal afuncArgSrc As IFunctionArgument, ByVal afuncArgDst As IFunctionArgument)
        With afuncArgSrc
            afuncArgDst.DirectoryFlags = .DirectoryFlags
            afuncArgDst.DoubleValue = .DoubleValue
            afuncArgDst.ErrorMessage = .ErrorMessage
            afuncArgDst.IconIndex = .IconIndex
            afuncArgDst.ParameterFlags = .ParameterFlags
            afuncArgDst.SeparatorFlags = .SeparatorFlags
            afuncArgDst.TreeItemFlags = .TreeItemFlags
            afuncArgDst.Value = .Value
            afuncArgDst.TimeStamp = .TimeStamp
        End With
    End Sub


    Public ReadOnly Property [Class]() As TArgumentClass Implements IFunctionArgument.Class
        Get
            Return DirectCast(m_Args(Fields.Class), TArgumentClass)
        End Get
    End Property
    Public ReadOnly Property Edit() As String Implements IFunctionArgument.Edit
        Get
            Return DirectCast(m_Args(Fields.Edit), String)
        End Get
    End Property
    Public ReadOnly Property Conversion() As String Implements IFunctionArgument.Conversion
        Get
            Return DirectCast(m_Args(Fields.Conversion), String)
        End Get
    End Property
    Public ReadOnly Property DisplayValue() As String Implements IFunctionArgument.DisplayValue
        Get
            Return DirectCast(m_Args(Fields.DisplayValue), String)
        End Get
    End Property
    Public ReadOnly Property RawDisplayList() As String() Implements IFunctionArgument.RawDisplayList
        Get
            Return DirectCast(m_Args(Fields.RawDisplayList), String())
        End Get
    End Property
    Public ReadOnly Property SelectedRow() As IDictionary Implements IFunctionArgument.SelectedRow
        Get
            Return DirectCast(m_Args(Fields.SelectedRow), IDictionary)
        End Get
    End Property
    Public ReadOnly Property HelpID() As String Implements IFunctionArgument.HelpID
        Get
            Return DirectCast(m_Args(Fields.HelpID), String)
        End Get
    End Property

    Public ReadOnly Property Comment() As String Implements IFunctionArgument.Comment
        Get
            Return DirectCast(m_Args(Fields.Comment), String)
        End Get
    End Property

    Public ReadOnly Property CommunicationItem() As String Implements IFunctionArgument.CommunicationItem
        Get
            Return DirectCast(m_Args(Fields.CommunicationItem), String)
        End Get
    End Property
    Public ReadOnly Property DataSource() As TDataSource Implements IFunctionArgument.DataSource
        Get
            Return DirectCast(m_Args(Fields.DataSource), TDataSource)
        End Get

    End Property
    Public ReadOnly Property DefaultValue() As String Implements IFunctionArgument.DefaultValue
        Get
            Return DirectCast(m_Args(Fields.DefaultValue), String)
        End Get
    End Property
    Public Property DirectoryFlags() As TDirectoryFlags Implements IFunctionArgument.DirectoryFlags
        Get
            Return DirectCast(m_Args(Fields.DirectoryFlags), TDirectoryFlags)
        End Get
        Set(ByVal Value As TDirectoryFlags)
            m_Args(Fields.DirectoryFlags) = Value
        End Set
    End Property
    Public Property DoubleValue() As Double Implements IFunctionArgument.DoubleValue
        Get
            ' When the last value set was non-numeric text, TypeCode is String and 0 is returned
            ' instead of unboxing. Otherwise the slot must hold a boxed Double, since DirectCast
            ' does not convert other boxed types.
            Select Case CType(m_Args(Fields.TypeCode), TypeCode)
                Case TypeCode.String
                    Return 0 ' This does not make sense try: DoubleValue = "nonsense"
                Case Else
                    Return DirectCast(m_Args(Fields.DoubleValue), Double)
            End Select
        End Get
        Set(ByVal Value As Double)
            ' All three slots are written together so the text, the number and the type code
            ' agree: setting 2.5 stores 2.5, its ToString text and TypeCode.Double.
            m_Args(Fields.DoubleValue) = Value
            m_Args(Fields.Value) = Value.ToString
            m_Args(Fields.TypeCode) = TypeCode.Double
        End Set
    End Property
    Public Property ErrorMessage() As String Implements IFunctionArgument.ErrorMessage
        Get
            Return DirectCast(m_Args(Fields.ErrorMessage), String)
        End Get
        Set(ByVal Value As String)
            m_Args(Fields.ErrorMessage) = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing for every token.
    ''' </summary>
    Public Function GetObjectFromToken(ByVal a_strToken As String) As Object Implements IFunctionArgument.GetObjectFromToken
        Return Nothing
    End Function

    Public Property IconIndex() As Integer Implements IFunctionArgument.IconIndex
        Get
            Return DirectCast(m_Args(Fields.IconIndex), Integer)
        End Get
        Set(ByVal Value As Integer)
            m_Args(Fields.IconIndex) = Value
        End Set
    End Property
    Public ReadOnly Property ID() As String Implements IFunctionArgument.ID
        Get
            Return DirectCast(m_Args(Fields.ID), String)
        End Get
    End Property

    Public Property IntValue() As Integer Implements IFunctionArgument.IntValue
        Get
            ' Same guard as DoubleValue. CInt rounds half to even (2.5 becomes 2, 3.5 becomes 4)
            ' and throws OverflowException outside the Int32 range.
            Select Case CType(m_Args(Fields.TypeCode), TypeCode)
                Case TypeCode.String
                    Return 0 ' This does not make sense try: IntValue = "nonsense"
                Case Else
                    Return CInt(m_Args(Fields.DoubleValue))
            End Select
        End Get
        Set(ByVal Value As Integer)
            ' Stored as a Double so the DoubleValue getter can still unbox it: setting 7 stores
            ' 7.0, "7" and TypeCode.Int32.
            m_Args(Fields.DoubleValue) = CDbl(Value)
            m_Args(Fields.Value) = Value.ToString
            m_Args(Fields.TypeCode) = TypeCode.Int32
        End Set
    End Property
    Public ReadOnly Property Name() As String Implements IFunctionArgument.Name
        Get
            Return DirectCast(m_Args(Fields.Name), String)
        End Get

    End Property
    Public Property ParameterFlags() As TParameterFlags Implements IFunctionArgument.ParameterFlags
        Get
            Return DirectCast(m_Args(Fields.ParameterFlags), TParameterFlags)
        End Get
        Set(ByVal Value As TParameterFlags)
            m_Args(Fields.ParameterFlags) = Value
        End Set
    End Property
    Public ReadOnly Property Range() As String Implements IFunctionArgument.Range
        Get
            Return DirectCast(m_Args(Fields.Range), String)
        End Get
    End Property
    Public Property SeparatorFlags() As TSeparatorFlags Implements IFunctionArgument.SeparatorFlags
        Get
            Return DirectCast(m_Args(Fields.SeparatorFlags), TSeparatorFlags)
        End Get
        Set(ByVal Value As TSeparatorFlags)
            m_Args(Fields.SeparatorFlags) = Value
        End Set
    End Property
    Public ReadOnly Property ShortName() As String Implements IFunctionArgument.ShortName
        Get
            Return DirectCast(m_Args(Fields.ShortName), String)
        End Get
    End Property

    Public Property TreeItemFlags() As TTreeItemFlags Implements IFunctionArgument.TreeItemFlags
        Get
            Return DirectCast(m_Args(Fields.TreeItemFlags), TTreeItemFlags)
        End Get
        Set(ByVal Value As TTreeItemFlags)
            m_Args(Fields.TreeItemFlags) = Value
        End Set
    End Property

    Public ReadOnly Property Unit() As String Implements IFunctionArgument.Unit
        Get
            Return DirectCast(m_Args(Fields.Unit), String)
        End Get
    End Property
    Public Property Value() As String Implements IFunctionArgument.Value
        Get
            Return DirectCast(m_Args(Fields.Value), String)
        End Get
        Set(ByVal Value As String)
            Dim dValue As Double
            ' The text is classified first, and only an Int32 or Double classification is parsed
            ' into the numeric slot, always as Double; any other classification leaves 0. Text
            ' classified as String therefore makes DoubleValue and IntValue return 0.
            Dim t As TypeCode = CVariantValue.TypeToParse(Value)
            dValue = 0
            If (t = TypeCode.Int32 OrElse t = TypeCode.Double) Then
                With New CVariantValue(Value, TypeCode.Double)
                    .GetValue(dValue)
                End With
            End If
            m_Args(Fields.DoubleValue) = dValue
            m_Args(Fields.Value) = Value
            ' The classification is stored unchanged, so text classified as Int32 keeps
            ' TypeCode.Int32 even though its number is held as a Double.
            m_Args(Fields.TypeCode) = t
        End Set

    End Property

    Public Property TimeStamp() As DateTime Implements IFunctionArgument.TimeStamp
        Get
            Return DirectCast(m_Args(Fields.TimeStamp), DateTime)
        End Get
        Set(ByVal Value As DateTime)
            m_Args(Fields.TimeStamp) = Value
        End Set
    End Property

    ''' <summary>
    ''' Both members have empty bodies; Detach returns the default value of its return type.
    ''' </summary>
    Public Sub Attach(ByVal anUserLevel As Integer) Implements IFunctionArgumentEx.Attach
    End Sub
    Public Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent Implements IFunctionArgumentEx.Detach
    End Function


End Class
End Namespace
