''' <summary>
''' A text writer for T3D files. Indent counts levels of three spaces; lines end with CR LF.
''' </summary>
Public Class UnStreamWriter
    Inherits IO.StreamWriter

    Public Indent As Integer

    Public Sub New(ByVal fileName As String)
        MyBase.New(fileName)
        NewLine = vbCrLf
    End Sub

    Public Sub WriteInd(ByVal s As String)
        Write(New String(" "c, Indent * 3) & s)
    End Sub

    ''' <summary>Writes every line of s indented, each followed by a line end.</summary>
    Public Sub WriteIndLine(ByVal s As String)
        For Each line As String In s.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
            WriteInd(line)
            WriteLine()
        Next
    End Sub
End Class
