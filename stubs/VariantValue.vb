' Stand-in for the host's value types: a typed value that parses text and holds results.
Imports System.Globalization

Namespace ICS.Libraries.ProcessModel

    Public Class CProcessValue
        Public Property DataType() As TypeCode
    End Class

End Namespace

Namespace ICS.Libraries.Core

    Public Class CVariantValue
        Inherits ICS.Libraries.ProcessModel.CProcessValue

        Private m_Value As Object = Nothing

        ''' <summary>
        ''' The type a text parses as in the current culture: Int32, Double, or String for any other text.
        ''' </summary>
        Public Shared Function TypeToParse(ByVal astrText As String) As TypeCode
            Dim nValue As Integer
            Dim dValue As Double
            If Integer.TryParse(astrText, nValue) Then Return TypeCode.Int32
            If Double.TryParse(astrText, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, dValue) Then Return TypeCode.Double
            Return TypeCode.String
        End Function

        Public Sub New(ByVal astrText As String, ByVal aType As TypeCode)
            DataType = aType
            m_Value = Convert.ChangeType(astrText, aType, CultureInfo.CurrentCulture)
        End Sub

        Public Sub New(ByVal aValue As Object)
            DataType = TypeCode.Object
            m_Value = aValue
        End Sub

        Public Function GetValue(ByRef adValue As Double) As Boolean
            Try
                adValue = Convert.ToDouble(m_Value, CultureInfo.CurrentCulture)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function GetValue(ByRef aValue As Object) As Boolean
            aValue = m_Value
            Return True
        End Function
    End Class

End Namespace
