' Stand-in for the host application's service library ServFunctions, which is not to be had.
Imports System.Globalization

Public Module ServFunctions

    ''' <summary>
    ''' A date as an SQL literal in the form the database stand-in stores dates in: yyyy-MM-dd,
    ''' with the time when WithTime is set, in quotes when Quoted is set.
    ''' </summary>
    Public Function SQLDate(ByVal Value As Date, ByVal WithTime As Boolean, ByVal Quoted As Boolean) As String
        Dim Text As String = Value.ToString(If(WithTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), CultureInfo.InvariantCulture)
        Return If(Quoted, "'" & Text & "'", Text)
    End Function

End Module
