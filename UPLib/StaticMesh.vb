Namespace PackageClasses
    ''' <summary>
    ''' A StaticMesh (version 128 and later): its "Materials" property, then bounds, sections,
    ''' the vertex, color, alpha, UV and index streams. Section s draws NumFaces triangles from
    ''' index FirstIndex with the material Materials(s).
    ''' </summary>
    Public Class StaticMesh
        Public ReadOnly Pkg As Package
        Public ReadOnly Name As String
        ''' <summary>Object references, one a section.</summary>
        Public ReadOnly Materials As New List(Of Integer)
        ''' <summary>
        ''' SaveASE indexes Materials from 0 to SectionCount - 1, so Materials needs at least this
        ''' many entries.
        ''' </summary>
        Public ReadOnly SectionCount As Integer
        Public ReadOnly BoxMin, BoxMax As Single()
        ''' <summary>
        ''' Vertex positions in stream order; face indices point into this list and, at the same
        ''' index, into UVs.
        ''' </summary>
        Public ReadOnly Positions As New List(Of Single())
        ''' <summary>The first UV stream: U, V a vertex.</summary>
        Public ReadOnly UVs As New List(Of Single())
        ''' <summary>Vertex indices A, B, C and the section a triangle.</summary>
        Public ReadOnly Faces As New List(Of Integer())

        Public Sub New(ByVal exp As ExportTableItem)
            ' OpenData moves the package's shared reader to this export, so every read below must
            ' finish before another export is opened.
            Dim r As UReader = exp.OpenData()
            Dim props As Properties = r.ReadProperties()
            Dim sections As New List(Of Integer())
            Dim indices As New List(Of Integer)
            Dim i, j As Integer

            Pkg = exp.Pkg
            Name = exp.ObjectNameStr

            ' The raw value of Materials is a compact count followed by that many tagged property
            ' lists. Only each list's Material reference is kept, and it is 0 when absent.
            i = props.FindProp("Materials")
            If i <> -1 Then
                ' The separate reader needs Pkg set so that ReadProperties can resolve names.
                Dim m As UReader = New BinaryBuffer(props.Props(i).RawValue, False).R
                m.Pkg = Pkg
                For j = 1 To m.ReadCompact
                    Materials.Add(m.ReadProperties().GetInt("Material", 0))
                Next
            End If

            BoxMin = r.ReadVector
            BoxMax = r.ReadVector
            r.ReadBytes(1 + 16) ' box validity, BoundingSphere

            ' Each section record is a skipped Int32, a UInt16 FirstIndex, six skipped bytes, then
            ' a UInt16 NumFaces. Only the pair {FirstIndex, NumFaces} is kept.
            For i = 1 To r.ReadCompact
                r.ReadInt32()
                Dim firstIndex As Integer = r.ReadUInt16
                r.ReadBytes(6) ' FirstVertex, LastVertex, unknown
                sections.Add(New Integer() {firstIndex, r.ReadUInt16})
            Next
            SectionCount = sections.Count

            r.ReadBytes(25) ' BoundingBox again
            ' After a compact count, each vertex entry is a position vector followed by a normal
            ' vector that is discarded.
            For i = 1 To r.ReadCompact
                Positions.Add(r.ReadVector)
                r.ReadVector() ' normal
            Next
            r.ReadInt32()
            ' Each of these streams is a compact count of 4-byte entries plus 4 more bytes, so 10
            ' colors skip 44 bytes.
            r.ReadBytes(r.ReadCompact * 4 + 4) ' ColorStream
            r.ReadBytes(r.ReadCompact * 4 + 4) ' AlphaStream

            ' Every UV stream is read to stay aligned, but only stream 1 fills UVs.
            Dim uvStreams As Integer = r.ReadCompact
            For i = 1 To uvStreams
                For j = 1 To r.ReadCompact
                    Dim uv() As Single = {r.ReadSingle, r.ReadSingle}
                    If i = 1 Then UVs.Add(uv)
                Next
                r.ReadBytes(8)
            Next

            ' Index values are UInt16, so no face can address a vertex above 65535.
            For i = 1 To r.ReadCompact
                indices.Add(r.ReadUInt16)
            Next

            ' Each face takes three consecutive indices from FirstIndex: FirstIndex 30 and face 2
            ' give k = 36, so indices 36, 37 and 38 are used, tagged with section s.
            For s As Integer = 0 To sections.Count - 1
                For f As Integer = 0 To sections(s)(1) - 1
                    Dim k As Integer = sections(s)(0) + f * 3
                    Faces.Add(New Integer() {indices(k), indices(k + 1), indices(k + 2), s})
                Next
            Next
        End Sub

        Public Function ToT3D() As String
            Dim s As New Text.StringBuilder
            Dim F As Func(Of Single, String) = AddressOf Utils.FormatFloat

            s.Append("Begin StaticMesh Name=" & Name & vbCrLf)
            s.Append("   Version=2.000000 BoundingBox.Min.X=" & F(BoxMin(0)) & " BoundingBox.Min.Y=" & F(BoxMin(1)) & " BoundingBox.Min.Z=" & F(BoxMin(2)) &
                     " BoundingBox.Max.X=" & F(BoxMax(0)) & " BoundingBox.Max.Y=" & F(BoxMax(1)) & " BoundingBox.Max.Z=" & F(BoxMax(2)) & vbCrLf)

            For Each face As Integer() In Faces
                s.Append("   Begin Triangle" & vbCrLf)
                ' The triangle's texture is the material of its section, written without the class
                ' prefix.
                s.Append("      Texture " & Pkg.GetFullObjectName(Materials(face(3)), False) & vbCrLf)
                s.Append("      SmoothingMask 0" & vbCrLf)
                For k As Integer = 0 To 2
                    ' Position and UV share the vertex index, so UVs must have an entry for every
                    ' position a face uses.
                    Dim p() As Single = Positions(face(k)), uv() As Single = UVs(face(k))
                    s.Append("      Vertex " & k & " " & F(p(0)) & " " & F(p(1)) & " " & F(p(2)) & " " & F(uv(0)) & " " & F(uv(1)) & vbCrLf)
                Next
                s.Append("   End Triangle" & vbCrLf)
            Next

            Return s.Append("End StaticMesh" & vbCrLf).ToString
        End Function

        ''' <summary>
        ''' An ASCII scene: one sub-material a section, one object whose texture vertices have V
        ''' flipped (1 - V).
        ''' </summary>
        Public Sub SaveASE(ByVal fileName As String)
            Dim s As New Text.StringBuilder
            Dim add As Action(Of String) = Sub(line As String) s.Append(line & vbCrLf)
            ' ASE numbers use four decimals with a dot, so 1.5 gives 1.5000.
            Dim F As Func(Of Single, String) = Function(v As Single) v.ToString("0.0000", Globalization.CultureInfo.InvariantCulture)
            Dim i As Integer

            add("*3DSMAX_ASCIIEXPORT 200")
            add("*MATERIAL_LIST {")
            add(vbTab & "*MATERIAL_COUNT 1")
            add(vbTab & "*MATERIAL 0 {")
            add(vbTab & vbTab & "*MATERIAL_NAME """ & Name & """")
            ' There is one sub-material per section so that *MESH_MTLID, the section number held
            ' in face(3), selects it.
            add(vbTab & vbTab & "*NUMSUBMTLS " & SectionCount)
            For i = 0 To SectionCount - 1
                Dim material As String = Pkg.GetFullObjectName(Materials(i), False)
                add(vbTab & vbTab & "*SUBMATERIAL " & i & " {")
                add(vbTab & vbTab & vbTab & "*MATERIAL_NAME """ & material & """")
                add(vbTab & vbTab & vbTab & "*MAP_DIFFUSE {")
                ' The bitmap is the text after the last dot of the full name, so A.B.Tex gives
                ' \Tex. A name with no dot is used whole, because LastIndexOf returns -1.
                add(vbTab & vbTab & vbTab & vbTab & "*BITMAP ""\" & material.Substring(material.LastIndexOf("."c) + 1) & """")
                add(vbTab & vbTab & vbTab & "}")
                add(vbTab & vbTab & "}")
            Next
            add(vbTab & "}")
            add("}")

            add("*GEOMOBJECT {")
            add(vbTab & "*NODE_NAME """ & Name & """")
            add(vbTab & "*MESH {")
            add(vbTab & vbTab & "*MESH_NUMVERTEX " & Positions.Count)
            add(vbTab & vbTab & "*MESH_VERTEX_LIST {")
            For i = 0 To Positions.Count - 1
                add(vbTab & vbTab & vbTab & "*MESH_VERTEX " & i & vbTab & F(Positions(i)(0)) & vbTab & F(Positions(i)(1)) & vbTab & F(Positions(i)(2)))
            Next
            add(vbTab & vbTab & "}")
            add(vbTab & vbTab & "*MESH_NUMFACES " & Faces.Count)
            add(vbTab & vbTab & "*MESH_FACE_LIST {")
            For i = 0 To Faces.Count - 1
                ' Face indices refer to Positions; edge visibility and smoothing are written as 0.
                add(vbTab & vbTab & vbTab & "*MESH_FACE " & i & ": A: " & Faces(i)(0) & " B: " & Faces(i)(1) & " C: " & Faces(i)(2) &
                    " AB: 0 BC: 0 CA: 0 *MESH_SMOOTHING 0 *MESH_MTLID " & Faces(i)(3))
            Next
            add(vbTab & vbTab & "}")
            add(vbTab & vbTab & "*MESH_NUMTVERTEX " & UVs.Count)
            add(vbTab & vbTab & "*MESH_TVERTLIST {")
            For i = 0 To UVs.Count - 1
                ' V is flipped, so V 0.25 is written as 0.7500, and the third texture coordinate
                ' is 0.
                add(vbTab & vbTab & vbTab & "*MESH_TVERT " & i & vbTab & F(UVs(i)(0)) & vbTab & F(1 - UVs(i)(1)) & vbTab & F(0))
            Next
            add(vbTab & vbTab & "}")
            add(vbTab & vbTab & "*MESH_NUMTVFACES " & Faces.Count)
            add(vbTab & vbTab & "*MESH_TFACELIST {")
            For i = 0 To Faces.Count - 1
                ' Texture faces repeat the position indices because UVs(k) belongs to
                ' Positions(k).
                add(vbTab & vbTab & vbTab & "*MESH_TFACE " & i & vbTab & Faces(i)(0) & vbTab & Faces(i)(1) & vbTab & Faces(i)(2))
            Next
            add(vbTab & vbTab & "}")
            add(vbTab & "}")
            add(vbTab & "*MATERIAL_REF 0")
            add("}")

            ' WriteAllText replaces any existing file and writes UTF-8 without a byte order mark.
            IO.File.WriteAllText(fileName, s.ToString)
        End Sub
    End Class
End Namespace
