Imports System.Text.RegularExpressions

Public Class StaticMeshTests
    ''' <summary>
    ''' Each call opens the v129 sample anew and wraps its SM_Rock export. First throws if no export
    ''' has that name.
    ''' </summary>
    Private Shared Function RockMesh() As StaticMesh
        Dim pkg As New Package(PackageTests.Sample("v129.unr"))
        Return New StaticMesh(pkg.ExportTable.First(Function(e) e.ObjectNameStr = "SM_Rock"))
    End Function

    <Fact>
    Public Sub ToT3DWritesBoundsAndTrianglesWithSectionMaterials()
        Dim t3d As String = RockMesh().ToT3D

        ' The header puts the version and all six bounding-box values on one line after Begin
        ' StaticMesh.
        Assert.StartsWith("Begin StaticMesh Name=SM_Rock" & vbCrLf & "   Version=2.000000 BoundingBox.Min.X=-10.000000 BoundingBox.Min.Y=-20.000000 BoundingBox.Min.Z=0.000000 " &
                          "BoundingBox.Max.X=10.000000 BoundingBox.Max.Y=20.000000 BoundingBox.Max.Z=30.000000" & vbCrLf, t3d)
        ' There are four triangles, two per section, and each names its section's material by full
        ' path.
        Assert.Equal({"GenFX.Walls.Rock", "GenFX.Walls.Rock", "RockPkg.Shaders.Moss", "RockPkg.Shaders.Moss"},
                     Regex.Matches(t3d, "Begin Triangle\r\n +Texture (\S+)").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray())
        ' Each vertex line gives its corner number, then X Y Z, then U V.
        Assert.Contains("      Texture GenFX.Walls.Rock" & vbCrLf & "      SmoothingMask 0" & vbCrLf &
                        "      Vertex 0 -10.000000 -20.000000 0.000000 0.000000 0.000000" & vbCrLf &
                        "      Vertex 1 10.000000 -20.000000 0.000000 1.000000 0.000000" & vbCrLf &
                        "      Vertex 2 10.000000 20.000000 0.000000 1.000000 1.000000" & vbCrLf & "   End Triangle", t3d)
        Assert.Contains("      Vertex 2 10.000000 20.000000 30.000000 0.750000 0.500000" & vbCrLf, t3d)
        Assert.EndsWith("End StaticMesh" & vbCrLf, t3d)
    End Sub

    <Fact>
    Public Sub SaveASEWritesVerticesFacesFlippedUVsAndSubMaterials()
        Dim file As String = IO.Path.GetTempFileName
        RockMesh().SaveASE(file)
        Dim ase As String = IO.File.ReadAllText(file)

        Assert.StartsWith("*3DSMAX_ASCIIEXPORT 200", ase)
        ' Six shared vertices serve four faces, so vertices are not written once per triangle
        ' corner.
        Assert.Contains("*MESH_NUMVERTEX 6", ase)
        Assert.Contains("*MESH_NUMFACES 4", ase)
        Assert.Contains("*MESH_NUMTVERTEX 6", ase)
        Assert.Equal(6, Regex.Matches(ase, "\*MESH_VERTEX \d").Count)
        ' Material ids follow the sections: faces 0 and 1 use sub-material 0, and faces 2 and 3
        ' use sub-material 1.
        Assert.Equal({"0", "0", "1", "1"}, Regex.Matches(ase, "\*MESH_FACE \d: A: \d B: \d C: \d AB: 0 BC: 0 CA: 0 \*MESH_SMOOTHING 0 \*MESH_MTLID (\d)").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray())
        Assert.Contains("*MESH_FACE 2: A: 3 B: 2 C: 5 ", ase)
        ' Texture coordinates use four decimals and tab separators, unlike the six-decimal T3D
        ' output.
        Assert.Contains("*MESH_TVERT 0" & vbTab & "0.0000" & vbTab & "1.0000" & vbTab & "0.0000", ase)
        Assert.Contains("*MESH_TVERT 4" & vbTab & "0.2500" & vbTab & "0.5000" & vbTab & "0.0000", ase)
        Assert.Contains("*MESH_TFACE 3" & vbTab & "3" & vbTab & "5" & vbTab & "4", ase)
        Assert.Equal(2, Regex.Matches(ase, "\*SUBMATERIAL \d").Count)
        ' A sub-material's bitmap is a backslash plus the material's bare object name, Moss,
        ' without package or group.
        Assert.Contains("*BITMAP ""\Moss""", ase)
    End Sub
End Class
