Imports System.Globalization

Public Class pelritoMaths

    Public Class dPT3d
        Public X As Double
        Public Y As Double
        Public Z As Double

        Public Sub New(ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double)
            X = dX
            Y = dY
            Z = dZ
        End Sub
    End Class

    ''' <summary>
    ''' Reads a WKT point with "." as the decimal point whatever the culture: "POINT(100.5 200.25 3)"
    ''' gives 100.5, 200.25, 3, and "POINT(7 8)" gives 7, 8 with Z 0.
    ''' </summary>
    Public Shared Function WKTtoPT(ByVal sWKT As String) As dPT3d
        Dim iOpen As Integer = sWKT.IndexOf("(")
        Dim iClose As Integer = sWKT.IndexOf(")", iOpen + 1)
        Dim sParts() As String = sWKT.Substring(iOpen + 1, iClose - iOpen - 1).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim dZ As Double = 0
        If sParts.Length > 2 Then dZ = Double.Parse(sParts(2), CultureInfo.InvariantCulture)
        Return New dPT3d(Double.Parse(sParts(0), CultureInfo.InvariantCulture), Double.Parse(sParts(1), CultureInfo.InvariantCulture), dZ)
    End Function

End Class
