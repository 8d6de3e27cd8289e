''' <summary>
''' Opens committed sample packages of three versions and checks the header version, the first
''' export names and classes, and how object references resolve to full names. A separate test reads
''' compact indexes from a raw buffer.
''' </summary>
Public Class PackageTests
    ''' <summary>A committed sample package under data/, beside the test assembly.</summary>
    Friend Shared Function Sample(ByVal name As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name)
    End Function

    <Theory>
    <InlineData("v62.unr", 62)>
    <InlineData("v69.unr", 69)>
    <InlineData("v129.unr", 129)>
    Public Sub OpensSamplesWithBothNameTableForms(ByVal file As String, ByVal version As Integer)
        Dim pkg As New Package(Sample(file))
        ' Imports are referenced by negative numbers, with import i as -1 - i, so an import at
        ' position 2 gives -3. A missing Rock would give 0, which resolves to None.
        Dim rock As Integer = -1 - pkg.ImportTable.FindIndex(Function(i) i.ObjectNameStr = "Rock")

        Assert.Equal(version, pkg.PackageVersion)
        Assert.Equal({"MyLevel", "LevelInfo0", "Brush0", "Model0", "Polys0", "Light0", "Light1"}, pkg.ExportTable.Take(7).Select(Function(e) e.ObjectNameStr))
        Assert.Equal({"Level", "LevelInfo", "Brush", "Model", "Polys", "Light", "Light"}, pkg.ExportTable.Take(7).Select(Function(e) e.ClassNameStr))
        Assert.Equal("Texture'GenFX.Walls.Rock'", pkg.GetFullObjectName(rock, True))
        Assert.Equal("GenFX.Walls.Rock", pkg.GetFullObjectName(rock, False))
        ' Positive references are one-based: 6 names export entry 5, which is Light0.
        Assert.Equal("Light'MyLevel.Light0'", pkg.GetFullObjectName(6, True))
        Assert.Equal("None", pkg.GetFullObjectName(0, True))
    End Sub

    <Fact>
    Public Sub ReadsCompactIndexOfOneToFiveBytesAndNegative()
        Dim r As UReader = New BinaryBuffer(New Byte() {&H0, &H3F, &H40, &H1, &H81, &HC0, &H80, &H1, &H7F, &HFF, &HFF, &HFF, &HF}, False).R

        Assert.Equal({0, 63, 64, -1, -8192, Integer.MaxValue}, Enumerable.Range(0, 6).Select(Function(i) r.ReadCompact()).ToArray())
    End Sub
End Class
