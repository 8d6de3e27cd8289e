''' <summary>
''' Small helpers shared by the package classes. Names in packages are case-insensitive, so both
''' comparisons ignore case.
''' </summary>
Public Class Utils
    Public Shared Function StrEq(ByVal a As String, ByVal b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function NameEq(ByVal a As String, ByVal b As String) As Boolean
        Return StrEq(a, b)
    End Function

    Public Shared Sub Assert(ByVal condition As Boolean, ByVal message As String)
        If Not condition Then Throw New Exception("Assertion failed: " & message)
    End Sub

    ''' <summary>A number in the "0.000000" form of the text formats, whatever the culture.</summary>
    Friend Shared Function FormatFloat(ByVal v As Single) As String
        Return v.ToString("0.000000", Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
