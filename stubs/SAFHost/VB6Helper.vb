' Stand-in for the host application's helper library VB6Helper, which is not to be had: VB6's
' Format and Round for the forms the plug-in uses.
Imports System.Globalization

Namespace VB6Helper

    Public Module VB6Helper

        ''' <summary>
        ''' VB6's Format. Dates, or text that reads as one, take a case-insensitive VB6 mask
        ''' (YYYY-MM-DD). A number mask that ends in "." keeps the decimal separator, as VB6 does.
        ''' </summary>
        Public Function Vb6Format(ByVal Expression As Object, ByVal Style As String) As String
            If TypeOf Expression Is Date OrElse (Not IsNumeric(Expression) AndAlso IsDate(Expression)) Then
                Return CDate(Expression).ToString(Style.Replace("Y", "y").Replace("D", "d").Replace("m", "M"))
            End If
            Dim Number As Double = CDbl(Expression)
            If Style.EndsWith(".") Then
                Return Number.ToString(Style.TrimEnd("."c)) & CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            End If
            Return Number.ToString(Style)
        End Function

        ''' <summary>VB6's Round: a half goes to the even neighbour.</summary>
        Public Function Round(ByVal Number As Object, Optional ByVal NumDigitsAfterDecimal As Integer = 0) As Double
            Return Math.Round(CDbl(Number), NumDigitsAfterDecimal, MidpointRounding.ToEven)
        End Function

    End Module

End Namespace
