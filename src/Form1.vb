' Loads a package file and writes its actors as a T3D map text file, optionally also writing each
' static mesh to its own file. Opening a file sets the shared package field and enables export, so
' opening must happen before exporting. Saving walks either the package's actor list or, in
' undelete mode, the export table, and hands each chosen object to the per-actor writer. That
' writer emits brush polygons, emitter sub-objects and properties, and formats the properties
' through a hint callback. For packages of version 129 and up, the callback overrides how arrays,
' structs, byte enums and static mesh references are printed. Two name lists shared across these
' methods make sure each unrecognised array or enum name is reported only once per save.
Imports UPLib.PackageClasses
Imports UPLib

Public Class Form1

    ''' <summary>
    ''' Package opened most recently; btnOpen_Click sets it and enables the export button at the
    ''' same time.
    ''' </summary>
    Private pkg As Package
    ''' <summary>
    ''' Path of the opened package; its base name becomes the default name in the save dialog.
    ''' </summary>
    Private file As String
    ''' <summary>
    ''' Names already written to tbMessages, so each unknown array or byte property is reported
    ''' once; both lists are cleared on every open and every save.
    ''' </summary>
    Private shownUnknownArrays As New List(Of String), shownUnknownEnums As New List(Of String)

    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        If OpenDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            shownUnknownArrays.Clear()
            shownUnknownEnums.Clear()
            tbMessages.Text = ""

            pkg = New Package(OpenDlg.FileName)
            file = OpenDlg.FileName
            btnExportT3D.Enabled = True
            pbProgress.Value = 0

            ' Testing Enabled applies these defaults only the first time a version 129+ package is
            ' opened; later opens keep the user's choices, and the controls stay enabled even if
            ' an older package is opened afterwards.
            If Not cbBeautifySomeEnums.Enabled And pkg.PackageVersion >= 129 Then
                cbBeautifySomeEnums.Enabled = True
                cbBeautifySomeEnums.Checked = True
                cbExportStaticMeshesAs.Enabled = True
                ' Index 2 selects T3D mesh export in btnExportT3D_Click; index 1 is ASE and index
                ' 0 exports no meshes.
                cbExportStaticMeshesAs.SelectedIndex = 2
            End If
        End If

    End Sub

    Private Sub btnExportT3D_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExportT3D.Click
        SaveDlg.FileName = IO.Path.GetFileNameWithoutExtension(file)

        If SaveDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Progress is passed as the callback, so the bar tracks the actor loop in SaveT3D.
            SaveT3D(pkg, SaveDlg.FileName, AddressOf Progress)

            If cbExportStaticMeshesAs.SelectedIndex > 0 Then
                For Each item As ExportTableItem In pkg.ExportTable
                    If Utils.StrEq(item.ClassNameStr, "StaticMesh") Then
                        Dim sm As New StaticMesh(item)
                        ' Builds a folder named after the save file, next to it: saving
                        ' C:\maps\DM-Foo.t3d gives GetDirectoryName "C:\maps", then Combine with
                        ' "DM-Foo" gives C:\maps\DM-Foo.
                        Dim meshFolder As String = IO.Path.Combine(IO.Path.GetDirectoryName(SaveDlg.FileName) & "\", IO.Path.GetFileNameWithoutExtension(SaveDlg.FileName))

                        ' CreateDirectory does nothing when the folder already exists, so calling
                        ' it once per mesh is harmless.
                        IO.Directory.CreateDirectory(meshFolder)
                        If cbExportStaticMeshesAs.SelectedIndex = 1 Then
                            Dim target As String = meshFolder & "\" & item.ObjectNameStr & ".ASE"
                            ' Object names come from the package file; a name containing ".." or a
                            ' separator could resolve outside meshFolder, and such a mesh is
                            ' skipped without any message.
                            If IsInsideFolder(meshFolder, target) Then
                                sm.SaveASE(target)
                            End If
                        ElseIf cbExportStaticMeshesAs.SelectedIndex = 2 Then
                            Dim target As String = meshFolder & "\" & item.ObjectNameStr & ".T3D"
                            If IsInsideFolder(meshFolder, target) Then
                                IO.File.WriteAllText(target, sm.ToT3D)
                            End If
                        End If
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Normalises the folder and appends exactly one separator, so a sibling such as
    ''' C:\maps\DM-Foo2 does not pass as a prefix match for C:\maps\DM-Foo. For example,
    ''' C:\maps\DM-Foo\..\x.ASE resolves to C:\maps\x.ASE, which does not start with
    ''' C:\maps\DM-Foo\, so the result is False. The comparison ignores case.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal folder As String, ByVal path As String) As Boolean
        Dim baseDir As String = IO.Path.GetFullPath(folder).TrimEnd("\"c, "/"c) & IO.Path.DirectorySeparatorChar
        Return IO.Path.GetFullPath(path).StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Scales a fraction from 0 to 1 to the bar's range; with Maximum 100, a value of 0.5 sets 50.
    ''' ProgressBar throws if the scaled value falls outside Minimum..Maximum.
    ''' </summary>
    Public Sub Progress(ByVal value As Single)
        Me.pbProgress.Value = CInt(value * Me.pbProgress.Maximum)
    End Sub

    ''' <summary>
    ''' Writes one Begin Actor/End Actor block. The Try covers only the body, so the closing indent
    ''' and End Actor are always written and the block stays balanced even if a property fails
    ''' partway through.
    ''' </summary>
    Public Sub ExportObject(ByVal w As UnStreamWriter, ByVal obj As ExportTableItem)
        Dim pkg As Package = obj.Pkg

        w.WriteInd("Begin Actor Class=")
        w.Write(obj.ClassNameStr)
        w.Write(" Name=")
        w.Write(obj.ObjectNameStr)
        w.WriteLine()
        w.Indent += 1

        Try

            Dim props As Properties = obj.GetProperties
            ' Brush is an object reference where 0 means none and a positive value n is the
            ' 1-based export index n, read as ExportTable(n - 1); Brush = 5 reads ExportTable(4).
            Dim brush As Integer = props.GetInt("Brush", 0)

            If brush <> 0 Then
                Dim exp As ExportTableItem = pkg.ExportTable(brush - 1)
                Dim polys As Integer

                w.WriteInd("Begin Brush Name=")
                w.Indent += 1
                ' Indent is raised before this WriteLine, so only the lines that follow are
                ' indented and the name stays on the Begin Brush line.
                w.WriteLine(exp.ObjectNameStr)

                ' The model's Polys field uses the same 1-based export convention; zero takes the
                ' error branch below.
                polys = Models.GetModel(exp).Polys

                If polys Then
                    w.WriteIndLine(Models.GetPolys(pkg.ExportTable(polys - 1)).ToString)
                Else
                    ' Each brush without polygons pops a message box, but the export carries on
                    ' and leaves a T3D comment line in place of the polygons.
                    MessageBox.Show("Can't find Polys in " & obj.ObjectNameStr)

                    w.WriteIndLine("; ERROR: Can't find Polys")
                End If

                w.Indent -= 1
                w.WriteIndLine("End Brush")
            End If

            If obj.Pkg.PackageVersion >= 129 Then
                Dim emiPropIdx As Integer = props.FindProp("Emitters")
                Dim emitters As New List(Of Integer)

                If emiPropIdx <> -1 Then
                    Dim p As ObjectProperty = props.Props(emiPropIdx)
                    If p.Type = EPropertyType.ArrayProperty Then
                        ' The raw array value holds a compact count followed by that many compact
                        ' object references; each one is kept as a 1-based export index.
                        Dim buf As New BinaryBuffer(p.RawValue, False)
                        buf.R.Pkg = pkg
                        Dim count As Integer = buf.R.ReadCompact

                        For i As Integer = 0 To count - 1
                            emitters.Add(buf.R.ReadCompact)
                        Next
                    End If

                    For Each idx As Integer In emitters
                        ' Zero entries are null references and are skipped; every other entry is
                        ' written as a nested object before the actor's own properties.
                        If idx <> 0 Then
                            Dim exp As ExportTableItem = pkg.ExportTable(idx - 1)

                            w.WriteIndLine("Begin Object Class=" & exp.ClassNameStr & " Name=" & exp.ObjectNameStr & " Outer=MyLevel.MyLevel")
                            w.WriteIndLine(exp.GetProperties.ToString(False, AddressOf UC2004PropHint))
                            w.WriteIndLine("End Object")
                        End If
                    Next
                End If
            End If

            ' The actor's own properties come last, formatted through UC2004PropHint so the
            ' version 129+ overrides apply.
            w.WriteIndLine(props.ToString(False, AddressOf UC2004PropHint))
        Catch ex As Exception
            ' Any failure in this actor is shown and then swallowed, so SaveT3D moves on to the
            ' next actor.
            MessageBox.Show("Error when exporting " & obj.ObjectNameStr & ":" & vbCrLf & vbCrLf & ex.ToString, "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        w.Indent -= 1
        w.WriteIndLine("End Actor")
    End Sub

    ''' <summary>
    ''' Receives the fraction of work done, from 0 to 1.
    ''' </summary>
    Public Delegate Sub ProgressCallback(ByVal progress As Single)

    ''' <summary>
    ''' Writes a Begin Map/End Map document to the given file. The writer is closed in Finally, so
    ''' the file handle is released even when an exception escapes, for example from GetActorList.
    ''' </summary>
    Public Sub SaveT3D(ByVal pkg As Package, ByVal file As String, Optional ByVal Progress As ProgressCallback = Nothing)
        ' Cleared here too, so a second save of the same package reports unknown names again.
        shownUnknownArrays.Clear()
        shownUnknownEnums.Clear()
        tbMessages.Text = ""

        Dim w As New UnStreamWriter(file)
        Try
            Dim actor_list() As Integer = pkg.GetActorList()

            w.WriteLine("Begin Map")

            ' Undelete mode exports every export-table object whose class name matches one of the
            ' space-separated classes, ignoring case, and that is missing from the actor list.
            ' Export index i corresponds to actor value i + 1. With classes "light pathnode", a
            ' Light at export index 9 is written only if 10 is absent from actor_list. This branch
            ' reports no intermediate progress.
            If cbUndeleteActors.Checked Then
                Dim classes() As String = tbUndeleteActorClasses.Text.ToLower.Split(New String() {" "c}, StringSplitOptions.RemoveEmptyEntries)

                For i As Integer = 0 To pkg.ExportTable.Count - 1
                    If Array.IndexOf(classes, pkg.ExportTable(i).ClassNameStr.ToLower) <> -1 Then
                        If Array.IndexOf(actor_list, i + 1) = -1 Then
                            ExportObject(w, pkg.ExportTable(i))
                        End If
                    End If
                Next
            Else
                For i As Integer = 0 To actor_list.GetUpperBound(0)
                    ' A zero entry is an empty actor slot; nonzero entries are 1-based export
                    ' indices.
                    If Not actor_list(i) = 0 Then
                        ExportObject(w, pkg.ExportTable(actor_list(i) - 1))

                        If Not Progress Is Nothing Then
                            ' Reports i over the last index. For example, with 11 entries, i = 5
                            ' reports 0.5; a list of one entry reports 0.
                            Progress(i / Math.Max(actor_list.GetUpperBound(0), 1))
                        End If
                    End If
                Next
            End If

            ' Version 129+ maps get an empty Surface section after the actors.
            If pkg.PackageVersion >= 129 Then
                w.WriteLine("Begin Surface")
                w.WriteLine("End Surface")
            End If

            w.WriteLine("End Map")

            If Not Progress Is Nothing Then
                ' The final call fills the bar even when undelete mode was used or the last
                ' entries were zero.
                Progress(1)
            End If
        Finally
            w.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Formatting callback for Properties.ToString and ToSingleLine: it returns True with result
    ''' set to override how a property is printed, and False so the default formatting is used. It
    ''' only acts on packages of version 129 and up, and it passes itself on when formatting nested
    ''' property lists.
    ''' </summary>
    Public Function UC2004PropHint(ByVal prop As ObjectProperty, ByRef result As String) As Boolean
        Dim pkg As Package = prop.Props.Pkg
        Dim buf As BinaryBuffer
        Dim count As Integer, i As Integer


        If prop.Props.Pkg.PackageVersion >= 129 Then
            If prop.Type = EPropertyType.ArrayProperty Then
                Select Case prop.NameStr
                    ' Arrays of object references: a compact count, then compact references,
                    ' written as full object names like "(A,B)"; an empty array gives "()".
                    Case "Touching", "Skins", "Terrains", "Emitters", "PathList", "Attached", "HiddenList", "Actions", "InteractionData", "Roster", "ManualExcludes", "IgnoredList", "BlockedClasses", "DestroyMeshes", "DamageSoundList", "ExplosionSoundList", "InteractionMatieralList", "InteractionSoundList", "SoundList", "Wheels"
                        result = "("
                        buf = New BinaryBuffer(prop.RawValue, False)
                        buf.R.Pkg = pkg
                        count = buf.R.ReadCompact()

                        For i = 0 To count - 1
                            result &= pkg.GetFullObjectName(buf.R.ReadCompact(), True)

                            If i < count - 1 Then
                                result &= ","
                            End If
                        Next

                        result &= ")"

                        Return True
                    ' Bitmap arrays are a compact count followed by raw 32-bit integers, printed
                    ' as decimal numbers.
                    Case "QuadVisibilityBitmap", "EdgeTurnBitmap", "ClampBitmap"
                        result = "("
                        buf = New BinaryBuffer(prop.RawValue, False)
                        buf.R.Pkg = pkg
                        count = buf.R.ReadCompact()

                        For i = 0 To count - 1
                            result &= buf.R.ReadInt32()

                            If i < count - 1 Then
                                result &= ","
                            End If
                        Next

                        result &= ")"

                        Return True
                    ' Each string carries a compact length. A negative length reads
                    ' ReadFixedZString16 with the absolute value, and a positive length reads
                    ' ReadFixedZString; every element is wrapped in double quotes.
                    Case "LoadLipSincWithPrefix"
                        result = "("
                        buf = New BinaryBuffer(prop.RawValue, False)
                        buf.R.Pkg = pkg
                        count = buf.R.ReadCompact()

                        For i = 0 To count - 1
                            Dim length As Integer = buf.R.ReadCompact

                            If length < 0 Then
                                result &= """" & buf.R.ReadFixedZString16(-length) & """"
                            Else
                                result &= """" & buf.R.ReadFixedZString(length) & """"
                            End If

                            If i < count - 1 Then
                                result &= ","
                            End If
                        Next

                        result &= ")"

                        Return True
                    ' Elements are name-table indices, printed as bare names without quotes.
                    Case "ExplosionEventList", "RandomEvents"
                        result = "("
                        buf = New BinaryBuffer(prop.RawValue, False)
                        buf.R.Pkg = pkg
                        count = buf.R.ReadCompact()

                        For i = 0 To count - 1
                            result &= pkg.GetName(buf.R.ReadCompact())

                            If i < count - 1 Then
                                result &= ","
                            End If
                        Next

                        result &= ")"

                        Return True
                    ' Each element is a serialised property list, printed recursively on one line,
                    ' so nested structs and enums get the same overrides.
                    Case "DecoLayers", "ColorScale", "SizeScale", "VelocityScale", "CollisionPlanes", "SoundEmitters", "segments", "Segments", "Transition", "BeamEndPoints", "PassengerWeapons", "Points"
                        result = "("
                        buf = New BinaryBuffer(prop.RawValue, False)
                        buf.R.Pkg = pkg
                        count = buf.R.ReadCompact()

                        For i = 0 To count - 1
                            result &= buf.R.ReadProperties().ToSingleLine(AddressOf UC2004PropHint)

                            If i < count - 1 Then
                                result &= ","
                            End If
                        Next

                        result &= ")"

                        Return True
                    ' The element layout is not fixed, so the bytes left after the count decide
                    ' it. At most 5 bytes per element means object references; more means struct
                    ' elements. With a count of 3, 9 bytes left gives 9 <= 15, which selects
                    ' references, while 60 bytes selects structs.
                    Case "Sounds"
                        Dim bytesLeft As Integer

                        result = "("
                        buf = New BinaryBuffer(prop.RawValue, False)
                        buf.R.Pkg = pkg
                        count = buf.R.ReadCompact()
                        bytesLeft = buf.Size - buf.Position

                        If bytesLeft <= count * 5 Then
                            For i = 0 To count - 1
                                result &= pkg.GetFullObjectName(buf.R.ReadCompact(), True)

                                If i < count - 1 Then
                                    result &= ","
                                End If
                            Next
                        Else
                            For i = 0 To count - 1
                                result &= buf.R.ReadProperties().ToSingleLine(AddressOf UC2004PropHint)

                                If i < count - 1 Then
                                    result &= ","
                                End If
                            Next
                        End If

                        result &= ")"

                        Return True
                    ' Unrecognised arrays are reported once and fall back to default formatting.
                    Case Else
                        If Not shownUnknownArrays.Contains(prop.NameStr) Then
                            tbMessages.Text &= "Unknown array: " & prop.NameStr & vbCrLf

                            shownUnknownArrays.Add(prop.NameStr)
                        End If

                        Return False
                End Select
            ElseIf prop.Type = EPropertyType.StructProperty Then
                ' Vector, Rotator and Color are left to the default formatter; any other struct is
                ' read as tagged properties and printed on one line.
                Select Case pkg.GetName(prop.StructName)
                    Case "Vector", "Rotator", "Color"
                        Return False
                    Case Else
                        Dim b As New BinaryBuffer(prop.RawValue, False)
                        b.R.Pkg = pkg

                        Dim props = b.R.ReadProperties
                        result = props.ToSingleLine(AddressOf UC2004PropHint)

                        Return True
                End Select
            ElseIf prop.Type = EPropertyType.ByteProperty Then
                ' When enabled, the byte value indexes a name table in declaration order; CsgOper
                ' = 2 gives "CSG_Subtract". When the box is unchecked, every byte property uses
                ' default formatting.
                If cbBeautifySomeEnums.Checked Then
                    Select Case prop.NameStr
                        Case "CsgOper"
                            result = New String() {"CSG_Active", "CSG_Add", "CSG_Subtract", "CSG_Intersect", "CSG_Deintersect"}(prop.IntValue)

                            Return True
                        Case "SheerAxis"
                            result = New String() {"SHEER_None", "SHEER_XY", "SHEER_XZ", "SHEER_YX", "SHEER_YZ", "SHEER_ZX", "SHEER_ZY"}(prop.IntValue)

                            Return True
                        Case "LightType"
                            result = New String() {"LT_None", "LT_Steady", "LT_Pulse", "LT_Blink", "LT_Flicker", "LT_Strobe", "LT_BackdropLight", "LT_SubtlePulse", "LT_TexturePaletteOnce", "LT_TexturePaletteLoop", "LT_FadeOut"}(prop.IntValue)

                            Return True
                        Case "LightEffect"
                            result = New String() {"LE_None", "LE_TorchWaver", "LE_FireWaver", "LE_WateryShimmer", "LE_Searchlight", "LE_SlowWave", "LE_FastWave", "LE_CloudCast", "LE_StaticSpot", "LE_Shock", "LE_Disco", "LE_Warp", "LE_Spotlight", "LE_NonIncidence", "LE_Shell", "LE_OmniBumpMap", "LE_Interference", "LE_Cylinder", "LE_Rotor", "LE_Sunlight", "LE_QuadraticNonIncidence", "LE_Directional", "LE_Ambient"}(prop.IntValue)

                            Return True
                        Case "Physics"
                            result = New String() {"PHYS_None", "PHYS_Walking", "PHYS_Falling", "PHYS_Flying", "PHYS_Rotating", "PHYS_Projectile", "PHYS_Interpolating", "PHYS_MovingBrush", "PHYS_RootMotion", "PHYS_Karma", "PHYS_KarmaRagDoll"}(prop.IntValue)

                            Return True
                        Case "DrawType"
                            result = New String() {"DT_None", "DT_Sprite", "DT_Mesh", "DT_Brush", "DT_RopeSprite", "DT_VerticalSprite", "DT_Terraform", "DT_SpriteAnimOnce", "DT_StaticMesh", "DT_DrawType", "DT_Particle", "DT_AntiPortal", "DT_FluidSurface", "DT_StaticProjectorBatch", "DT_NaliPawn"}(prop.IntValue)

                            Return True
                        Case "AffectType"
                            result = New String() {"AT_AffectWorld", "AT_AffectSkeletal", "AT_AffectBoth"}(prop.IntValue)

                            Return True
                        Case "DetailLevel"
                            result = New String() {"DM_Low", "DM_High", "DM_SuperHigh"}(prop.IntValue)

                            Return True
                        Case "RemoteRole", "Role"
                            ' Both properties share one table, so Role = 4 gives "ROLE_Authority".
                            result = New String() {"ROLE_None", "ROLE_DumbProxy", "ROLE_SimulatedProxy", "ROLE_AutonomousProxy", "ROLE_Authority"}(prop.IntValue)

                            Return True
                        Case "Style"
                            result = New String() {"STY_None", "STY_Normal", "STY_Masked", "STY_Translucent", "STY_Modulated", "STY_Alpha", "STY_Additive", "STY_Subtractive", "STY_Particle", "STY_AlphaZ"}(prop.IntValue)

                            Return True
                        Case "DrawStyle"
                            result = New String() {"PTDS_Regular", "PTDS_AlphaBlend", "PTDS_Modulated", "PTDS_Translucent", "PTDS_AlphaModulate_MightNotFogCorrectly", "PTDS_Darken", "PTDS_Brighten", "PTDS_SourceDarken"}(prop.IntValue)

                            Return True
                        Case "CoordinateSystem"
                            result = New String() {"PTCS_Independent", "PTCS_Relative", "PTCS_Absolute"}(prop.IntValue)

                            Return True
                        Case "DetermineEndPointBy"
                            result = New String() {"PTEP_Velocity", "PTEP_Distance", "PTEP_Offset", "PTEP_Actor", "PTEP_TraceOffset", "PTEP_OffsetAsAbsolute", "PTEP_None"}(prop.IntValue)

                            Return True
                        Case "FluidGridType"
                            result = New String() {"FGT_Square", "FGT_Hexagonal"}(prop.IntValue)

                            Return True
                        Case "MaterialBlendingOp", "FrameBufferBlendingOp"
                            result = New String() {"PB_None", "PB_Modulate", "PB_AlphaBlend", "PB_Add"}(prop.IntValue)

                            Return True
                        Case "GetVelocityDirectionFrom"
                            result = New String() {"PTVD_None", "PTVD_StartPositionAndOwner", "PTVD_OwnerAndStartPosition", "PTVD_AddRadial"}(prop.IntValue)

                            Return True
                        Case "StartLocationShape"
                            result = New String() {"PTLS_Box", "PTLS_Sphere", "PTLS_Polar", "PTLS_All"}(prop.IntValue)

                            Return True
                        Case "UseDirectionAs"
                            result = New String() {"PTDU_None", "PTDU_Up", "PTDU_Right", "PTDU_Forward", "PTDU_Normal", "PTDU_UpAndNormal", "PTDU_RightAndNormal", "PTDU_Scale", "PTDU_NormalAndUp", "PTDU_EmitterRotationAndUp"}(prop.IntValue)

                            Return True
                        Case "UseRotationFrom"
                            result = New String() {"PTRS_None", "PTRS_Actor", "PTRS_Offset", "PTRS_Normal"}(prop.IntValue)

                            Return True
                        Case "WeatherType"
                            result = New String() {"WT_Rain", "WT_Snow", "WT_Dust"}(prop.IntValue)

                            Return True
                        Case "AmmoType"
                            result = New String() {"AC_None", "AC_Race", "AC_Energy", "AC_Explosive"}(prop.IntValue)

                            Return True
                        Case "MoverEncroachType"
                            result = New String() {"ME_StopWhenEncroach", "ME_ReturnWhenEncroach", "ME_CrushWhenEncroach", "ME_IgnoreWhenEncroach"}(prop.IntValue)

                            Return True
                        Case "MoverGlideType"
                            result = New String() {"MV_MoveByTime", "MV_GlideByTime"}(prop.IntValue)

                            Return True
                        Case "BumpType"
                            result = New String() {"BT_PlayerBump", "BT_PawnBump", "BT_AnyBump"}(prop.IntValue)

                            Return True
                        Case "TextureMapAxis"
                            result = New String() {"TEXMAPAXIS_XY", "TEXMAPAXIS_XZ", "TEXMAPAXIS_YZ"}(prop.IntValue)

                            Return True
                        Case "DrawOrder"
                            result = New String() {"SORT_NoSort", "SORT_BackToFront", "SORT_FrontToBack"}(prop.IntValue)

                            Return True
                        Case "SoundOcclusion"
                            result = New String() {"OCCLUSION_Default", "OCCLUSION_None", "OCCLUSION_BSP", "OCCLUSION_StaticMeshes"}(prop.IntValue)

                            Return True
                        Case "SpawningSound", "CollisionSound"
                            result = New String() {"PTSC_None", "PTSC_LinearGlobal", "PTSC_LinearLocal", "PTSC_Random"}(prop.IntValue)

                            Return True
                        Case "spawnPriority", "SpawnPriority"
                            result = New String() {"PRIORITY_Low", "PRIORITY_High", "PRIORITY_Critical"}(prop.IntValue)

                            Return True
                        Case "Affect"
                            result = New String() {"AFFECT_ViewportCamera", "AFFECT_Actor", "AFFECT_ViewportSpecificClient"}(prop.IntValue)

                            Return True
                        Case "MatSwitchType"
                            result = New String() {"Loop", "Once", "Random", "PingPong"}(prop.IntValue)

                            Return True
                        Case "ForcedUser"
                            result = New String() {"USER_Oneill", "USER_Tealc", "USER_Carter", "USER_Jackson", "USER_Any"}(prop.IntValue)

                            Return True
                        Case "State"
                            result = New String() {"IMSTATE_NONE", "IMSTATE_AMBIENT", "IMSTATE_TENSE", "IMSTATE_COMBAT"}(prop.IntValue)

                            Return True
                        Case "EffectAxis"
                            result = New String() {"PTEA_NegativeX", "PTEA_PositiveZ"}(prop.IntValue)

                            Return True
                        Case "TrailShadeType"
                            result = New String() {"PTTST_None", "PTTST_RandomStatic", "PTTST_RandomDynamic", "PTTST_Linear", "PTTST_PointLife"}(prop.IntValue)

                            Return True
                        Case "TrailLocation"
                            result = New String() {"PTTL_AttachedToParticle", "PTTL_FollowEmitter"}(prop.IntValue)

                            Return True
                        Case "PuzzleType"
                            result = New String() {"PTY_ANY_SEQUENCE", "PTY_CORRECT_SEQUENCE"}(prop.IntValue)

                            Return True
                        Case "TeamGoalType"
                            result = New String() {"GOAL_Patrol", "GOAL_Investigate", "GOAL_Defensive", "GOAL_Attacking"}(prop.IntValue)

                            Return True
                        ' These are plain numeric bytes: nothing is reported, and execution
                        ' reaches the final Return False, so the number is printed as is.
                        Case "ZoneNumber", "NumKeys", "AmbientGlow", "SoundPitch", "LightHue", "LightSaturation", "LightCone", "SoundVolume", "AmbientBrightness", "AmbientHue", "AmbientSaturation", "TriggerType", "bXAxis", "bYAxis", "WorldRaytraceKey", "BrushRaytraceKey", "LightPeriod", "NumToCount", "TeamSkin", "RedColorVariance", "GreenColorVariance", "BlueColorVariance", "BillboardAlphaRef", "Team", "MaxLights", "PitchMin", "PitchMax", "LightPhase", "KeyNum", "bDuck"
                            'ignore for now
                        Case Else
                            ' Byte names with no table are reported once but still printed
                            ' numerically.
                            If Not Me.shownUnknownEnums.Contains(prop.NameStr) Then
                                tbMessages.Text &= "Possible unknown enum: " & prop.NameStr & vbCrLf

                                shownUnknownEnums.Add(prop.NameStr)
                            End If
                    End Select
                End If
            ElseIf prop.Type = EPropertyType.ObjectProperty AndAlso prop.IntValue > 0 AndAlso Utils.NameEq(prop.NameStr, "StaticMesh") Then
                Dim exp = pkg.ExportTable(prop.IntValue - 1)

                Utils.Assert(Utils.StrEq(exp.ClassNameStr, "StaticMesh"), "")

                result = exp.ClassNameStr & "'" & exp.ObjectNameStr & "'"

                Return True
            End If
        End If

        ' Every case not handled above, including all packages below version 129, uses default
        ' formatting.
        Return False
    End Function

    ''' <summary>
    ''' The class list can only be edited while undelete mode is on, which is the only time SaveT3D
    ''' reads it.
    ''' </summary>
    Private Sub cbUndeleteActors_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbUndeleteActors.CheckedChanged
        tbUndeleteActorClasses.Enabled = cbUndeleteActors.Checked
    End Sub
End Class
