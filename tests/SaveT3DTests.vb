Imports System.Text.RegularExpressions

''' <summary>The Export T3D job through Form1.SaveT3D, in its modes, and the rules it rests on.</summary>
Public Class SaveT3DTests
    ''' <summary>
    ''' Runs the export with a fresh form and package into a temporary file and returns its text.
    ''' When the caller asks for them, the form's messages come back through messages.
    ''' </summary>
    Private Shared Function Export(ByVal file As String, ByVal beautify As Boolean, ByVal undelete As Boolean, Optional ByRef messages As String = Nothing) As String
        Dim target As String = IO.Path.GetTempFileName

        Using f As New UnrToT3D.Form1
            Assert.False(f.Controls("btnExportT3D").Enabled) ' until a package is opened
            ' The modes are set on the check boxes before the call, since the call itself takes
            ' only the package, the target path and the progress callback.
            CType(f.Controls("cbBeautifySomeEnums"), CheckBox).Checked = beautify
            CType(f.Controls("cbUndeleteActors"), CheckBox).Checked = undelete
            f.SaveT3D(New Package(PackageTests.Sample(file)), target, AddressOf f.Progress)
            messages = f.Controls("tbMessages").Text
            Assert.Equal(100, CType(f.Controls("pbProgress"), ProgressBar).Value)
        End Using

        Return IO.File.ReadAllText(target)
    End Function

    Private Shared Function ActorNames(ByVal t3d As String) As String()
        ' In Multiline mode $ matches only before the LF, so the CR of each CRLF line end is
        ' matched explicitly.
        Return Regex.Matches(t3d, "^Begin Actor Class=\w+ Name=(\w+)\r$", RegexOptions.Multiline).Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Private Shared Sub AssertLines(ByVal text As String, ByVal ParamArray lines() As String)
        For Each line As String In lines
            ' Requiring an LF before and a CRLF after makes each expected text a whole line, so a
            ' longer or differently indented line does not count.
            Assert.Contains(vbLf & line & vbCrLf, text)
        Next
    End Sub

    <Fact>
    Public Sub WritesActorListWithBrushPolysAndProperties()
        Dim t3d As String = Export("v69.unr", False, False)

        ' Light1 is an export of the package but is absent from the map's actor list, so a plain
        ' export leaves it out.
        Assert.Equal({"LevelInfo0", "Brush0", "Light0"}, ActorNames(t3d))
        Assert.StartsWith("Begin Map" & vbCrLf, t3d)
        Assert.EndsWith(vbCrLf & "End Actor" & vbCrLf & "End Map" & vbCrLf, t3d)
        ' Nesting uses three spaces per level: the brush at one, the poly list at two, polygons at
        ' three and their vertex data at four. Without beautify, CsgOper and SheerAxis stay
        ' numeric.
        AssertLines(t3d, "   Begin Brush Name=Model0", "      Begin PolyList",
                    "         Begin Polygon Item=Sheet Texture=GenFX.Walls.Rock Flags=264 Link=0",
                    "            Origin   +00128.000000,+00128.000000,+00000.000000",
                    "            Pan      U=4 V=-8", "         Begin Polygon", "      End PolyList", "   End Brush",
                    "   CsgOper=2", "   MainScale=(Scale=(X=2.000000,Y=2.000000,Z=1.000000),SheerRate=0.000000,SheerAxis=5)",
                    "   Location=(X=256.000000,Y=-128.000000,Z=64.000000)", "   Rotation=(Pitch=0,Yaw=16384,Roll=-200)",
                    "   bSelected=True", "   Tag=Wall", "   Title=""Test Map""",
                    "   LightColor=(R=255,G=128,B=0,A=0)", "   MultiSkins(2)=Texture'GenFX.Walls.Rock'")
        ' There are seven vertex lines across the two polygons, and each coordinate carries an
        ' explicit sign.
        Assert.Equal(7, Regex.Matches(t3d, "^ +Vertex   [-+]", RegexOptions.Multiline).Count)
        Assert.DoesNotContain("Surface", t3d)
    End Sub

    <Fact>
    Public Sub Version129WritesEmittersArraysStructsAndEnumNames()
        Dim messages As String = Nothing
        Dim t3d As String = Export("v129.unr", True, False, messages)

        ' The emitter sub-object is written as its own Begin Object block. The Ω lines check that
        ' non-ASCII text is read and written intact.
        AssertLines(t3d, "   CsgOper=CSG_Subtract", "   MainScale=(Scale=(X=2.000000,Y=2.000000,Z=1.000000),SheerAxis=SHEER_ZX)",
                    "   LightType=LT_Steady", "   LightColor=(R=255,G=128,B=0,A=0)", "   StaticMesh=StaticMesh'SM_Rock'",
                    "   Skins=(Shader'RockPkg.Shaders.Moss',None)", "   Style=STY_Translucent", "   Title=""Test Map Ω""",
                    "   Begin Object Class=SpriteEmitter Name=SpriteEmitter0 Outer=MyLevel.MyLevel",
                    "   DrawStyle=PTDS_Translucent", "   LifetimeRange=(Min=1.000000,Max=2.500000)",
                    "   ColorScale=((RelativeTime=0.000000,Color=(R=255,G=0,B=0,A=255)),(RelativeTime=1.000000,Color=(R=0,G=0,B=255,A=255)))",
                    "   Sounds=((Sound=Shader'RockPkg.Shaders.Moss',Radius=64.000000),(Sound=Shader'RockPkg.Shaders.Moss',Radius=128.000000))",
                    "   End Object", "   Emitters=(SpriteEmitter'MyLevel.Emitter0.SpriteEmitter0')",
                    "   QuadVisibilityBitmap=(7,-1)", "   LoadLipSincWithPrefix=(""ab"",""Ωx"")", "   RandomEvents=(Wall,Cave)",
                    "   Sounds=(Texture'GenFX.Walls.Rock',None)")
        ' Version 129 closes with an empty surface block before End Map.
        Assert.EndsWith(vbCrLf & "Begin Surface" & vbCrLf & "End Surface" & vbCrLf & "End Map" & vbCrLf, t3d)
        Assert.DoesNotContain("ForcedVisibilityZoneTag", t3d)
        ' An unrecognised array is left out of the output but reported. Each message ends in CRLF,
        ' in this order.
        Assert.Equal("Possible unknown enum: LightBrightness" & vbCrLf & "Possible unknown enum: LightRadius" & vbCrLf &
                     "Unknown array: ForcedVisibilityZoneTag" & vbCrLf, messages)
    End Sub

    <Fact>
    Public Sub UndeleteWritesOnlyListedClassesMissingFromActorList()
        ' With undelete on, Light1, the export missing from the actor list, is the only actor
        ' written. The three listed actors are not repeated.
        Assert.Equal({"Light1"}, ActorNames(Export("v69.unr", False, True)))
    End Sub

    <Theory>
    <InlineData("v62.unr")>
    <InlineData("v69.unr")>
    <InlineData("v129.unr")>
    Public Sub ReadsModelAndPolysInEachVersionsLayout(ByVal file As String)
        Dim pkg As New Package(PackageTests.Sample(file))

        ' 5 is Polys0, which is export 4, in the one-based reference form, and it is the same in
        ' all three layouts.
        Assert.Equal(5, Models.GetModel(pkg.ExportTable(3)).Polys)
        Assert.Equal(2, Models.GetPolys(pkg.ExportTable(4)).Items.Count)
        Assert.Contains("   Begin Polygon Item=Sheet Texture=GenFX.Walls.Rock Flags=264 Link=0" & vbCrLf, Models.GetPolys(pkg.ExportTable(4)).ToString)
    End Sub

    <Fact>
    Public Sub ReadsTagSizeCodesArrayIndexFormsAndBoolValues()
        Dim pkg As New Package(PackageTests.Sample("v69.unr"))
        ' Names go into the stream as their table index in a single byte. One byte holds a compact
        ' index only up to 63, as &H3F reads as 63 in the compact-index test.
        Dim n As Func(Of String, Integer) = AddressOf pkg.Names.IndexOf
        Dim data As New List(Of Integer)
        data.AddRange({n("PolyFlags"), &HA2, &H81, &H2, 7, 0, 0, 0})                    ' Int, 2-byte index 258
        data.AddRange({n("PolyFlags"), &HA2, &HC0, &H1, &H0, &H2, 8, 0, 0, 0})        ' Int, 4-byte index 65538
        data.AddRange({n("Title"), &H5D, 3, 2, Asc("a"), 0})                          ' Str, size in a u8
        data.AddRange({n("Title"), &H6D, 3, 0, 2, Asc("b"), 0})                       ' Str, size in a u16
        data.AddRange({n("Title"), &H7D, 3, 0, 0, 0, 2, Asc("c"), 0})                 ' Str, size in an i32
        data.AddRange({n("bSelected"), &H83, n("bSelected"), &H3})                    ' Bool True, then False
        data.AddRange({n("Location"), &HBA, n("Vector"), &H1, 0, 0, &HC0, &H3F, 0, 0, 0, 0, 0, 0, 0, 0}) ' Vector 1.5, 0, 0
        data.Add(n("None"))
        Dim r As UReader = New BinaryBuffer(data.Select(Function(b) CByte(b)).ToArray, False).R
        ' The reader needs the package to turn these name indexes into property and struct names.
        r.Pkg = pkg

        ' The bool tags carry no value bytes, so True and False come from the info byte alone.
        ' Location shows (1) because its tag carries array index 1.
        Assert.Equal("PolyFlags(258)=7" & vbCrLf & "PolyFlags(65538)=8" & vbCrLf & "Title=""a""" & vbCrLf & "Title=""b""" & vbCrLf &
                     "Title=""c""" & vbCrLf & "bSelected=True" & vbCrLf & "bSelected=False" & vbCrLf &
                     "Location(1)=(X=1.500000,Y=0.000000,Z=0.000000)", r.ReadProperties().ToString(False, Function(p, ByRef s) False))
    End Sub

    <Fact>
    Public Sub SkipsStateFrameWithAndWithoutNode()
        Dim file As String = PackageTests.Sample("v69.unr")
        Dim light1 As ExportTableItem = New Package(file).ExportTable(6)
        Dim bytes() As Byte = IO.File.ReadAllBytes(file)
        Dim patched As String = IO.Path.GetTempFileName
        ' Node 0, so no Offset: StateNode as a two-byte 0 keeps the frame's length.
        Dim frame() As Byte = {0, &H40, 0, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, 0, 0, 0, 0}
        ' The new frame overwrites the start of Light1's serial data, and the properties after it
        ' are left untouched.
        Array.Copy(frame, 0, bytes, light1.SerialOffset, frame.Length)
        IO.File.WriteAllBytes(patched, bytes)

        ' The original and the patched file must give identical property text, so the frame has to
        ' be skipped correctly in both forms.
        For Each exp As ExportTableItem In {light1, New Package(patched).ExportTable(6)}
            Assert.Equal("LightType=3" & vbCrLf & "Location=(X=-512.000000,Y=0.000000,Z=32.000000)" & vbCrLf & "Level=Level'MyLevel'",
                         exp.GetProperties.ToString(False, Function(p, ByRef s) False))
        Next
    End Sub
End Class
