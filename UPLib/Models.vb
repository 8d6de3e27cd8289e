Namespace PackageClasses
    ''' <summary>
    ''' Only the Polys reference is kept; GetModel reads past everything else in the serialized
    ''' Model to reach it.
    ''' </summary>
    Public Class Model
        ''' <summary>The Polys object reference, 0 when the model has none.</summary>
        Public Polys As Integer
    End Class

    ''' <summary>
    ''' One polygon as GetPolys reads it: four 3-float vectors and a vertex list. Texture, ItemName
    ''' and Link hold the compact values from the data, and PanU and PanV stay 0 unless the package
    ''' version is below 78.
    ''' </summary>
    Public Class Poly
        Public Base, Normal, TextureU, TextureV As Single()
        Public ReadOnly Vertices As New List(Of Single())
        Public PolyFlags As UInteger
        ''' <summary>
        ''' Texture is an object reference that goes to Package.GetFullObjectName, ItemName is a
        ''' name-table index, and Link is a plain number that ToString leaves out when it is -1.
        ''' </summary>
        Public Texture, ItemName, Link As Integer
        Public PanU, PanV As Short
    End Class

    ''' <summary>
    ''' The package is held so that ToString can turn name indices and object references into text.
    ''' </summary>
    Public Class Polys
        Public ReadOnly Pkg As Package
        Public ReadOnly Items As New List(Of Poly)

        Public Sub New(ByVal pkg As Package)
            Me.Pkg = pkg
        End Sub

        ''' <summary>
        ''' The PolyList text. Item, Texture, Flags and Link are left out when None, none, 0 and -1;
        ''' the Pan line is written only when a pan is not 0.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim s As New Text.StringBuilder("Begin PolyList" & vbCrLf)

            For Each p As Poly In Items
                s.Append("   Begin Polygon")
                ' Every ItemName must be a valid name-table index, because GetName is called on it
                ' before the None comparison.
                If Not Utils.NameEq(Pkg.GetName(p.ItemName), "None") Then s.Append(" Item=" & Pkg.GetName(p.ItemName))
                If p.Texture <> 0 Then s.Append(" Texture=" & Pkg.GetFullObjectName(p.Texture, False))
                If p.PolyFlags <> 0 Then s.Append(" Flags=" & p.PolyFlags)
                If p.Link <> -1 Then s.Append(" Link=" & p.Link)
                s.Append(vbCrLf)
                s.Append(VectorLine("Origin   ", p.Base))
                s.Append(VectorLine("Normal   ", p.Normal))
                ' Pan goes between Normal and TextureU. Polys that GetPolys reads from version 78
                ' or later keep both pans at 0, so they get no Pan line.
                If p.PanU <> 0 OrElse p.PanV <> 0 Then s.Append("      Pan      U=" & p.PanU & " V=" & p.PanV & vbCrLf)
                s.Append(VectorLine("TextureU ", p.TextureU))
                s.Append(VectorLine("TextureV ", p.TextureV))
                For Each v As Single() In p.Vertices
                    s.Append(VectorLine("Vertex   ", v))
                Next
                s.Append("   End Polygon" & vbCrLf)
            Next

            Return s.Append("End PolyList").ToString
        End Function

        ''' <summary>Each number as C's "%+013.6f": +00128.000000.</summary>
        Private Shared Function VectorLine(ByVal label As String, ByVal v() As Single) As String
            Dim parts As New List(Of String)
            For Each x As Single In v
                ' The sign is written first, then the magnitude padded to five integer digits and
                ' six decimals, so -3.5 gives -00003.500000. InvariantCulture keeps the dot, and
                ' -0.0 fails x < 0 and is written with "+".
                parts.Add(If(x < 0, "-", "+") & Math.Abs(x).ToString("00000.000000", Globalization.CultureInfo.InvariantCulture))
            Next
            ' Components are joined by commas with no spaces after a six-space indent; each label
            ' carries its own padding so the columns line up.
            Return "      " & label & String.Join(",", parts) & vbCrLf
        End Function
    End Class

    ''' <summary>Reads the Model and Polys objects of brushes.</summary>
    Public Module Models
        ''' <summary>
        ''' Skips what a Model holds before its Polys reference: bounds, Vectors, Points, Nodes,
        ''' Surfs, Verts, NumSharedSides and the zones, in the layout of the package's version.
        ''' </summary>
        Public Function GetModel(ByVal exp As ExportTableItem) As Model
            ' Every skip below depends on this version, so a wrong layout shifts all later reads
            ' and the Polys reference is read from the wrong bytes.
            Dim v As Integer = exp.Pkg.PackageVersion
            ' OpenData repositions the package's single shared reader, so any reader obtained
            ' earlier now points here too.
            Dim r As UReader = exp.OpenData()
            Dim i, j As Integer

            r.ReadProperties()
            r.ReadBytes(25 + 16) ' BoundingBox, BoundingSphere
            ' Vectors and Points are each a compact count of 12-byte entries of three singles.
            r.ReadBytes(r.ReadCompact * 12) ' Vectors
            r.ReadBytes(r.ReadCompact * 12) ' Points

            ' Each node has 25 fixed bytes, seven compacts, then a tail of 11 bytes, or 39 from
            ' version 110 (16 + 3 + 8 + 12).
            For i = 1 To r.ReadCompact ' Nodes
                r.ReadBytes(16 + 8 + 1)
                For j = 1 To 7
                    r.ReadCompact()
                Next
                r.ReadBytes(If(v >= 110, 16, 0) + 3 + 8 + If(v >= 110, 12, 0))
            Next

            For i = 1 To r.ReadCompact ' Surfs
                r.ReadCompact() ' Texture
                r.ReadUInt32() ' PolyFlags
                ' pBase, vNormal, vTextureU, vTextureV, [iLightMap], iBrushPoly
                For j = 1 To If(v < 101, 6, 5)
                    r.ReadCompact()
                Next
                If v < 78 Then r.ReadBytes(4) ' pans
                r.ReadCompact() ' Actor
                ' The trailing bytes per surf are 0 up to version 86, 16 from 87 to 105, and 20
                ' from 106.
                r.ReadBytes(If(v > 86, 16, 0) + If(v >= 106, 4, 0))
            Next

            ' The count is doubled because each vert holds two compacts, so a count of 3 reads 6
            ' compacts.
            For i = 1 To r.ReadCompact * 2 ' Verts: pVertex, iSide
                r.ReadCompact()
            Next

            r.ReadInt32() ' NumSharedSides
            ' The zone count is a plain Int32, unlike the compact counts above. Each zone is a
            ' compact plus 16 bytes, or 20 below version 63 and above 116.
            For i = 1 To r.ReadInt32 ' Zones
                r.ReadCompact()
                r.ReadBytes(16 + If(v < 63 OrElse v > 116, 4, 0))
            Next

            ' The compact right after the zones is the Polys reference.
            Return New Model With {.Polys = r.ReadCompact}
        End Function

        Public Function GetPolys(ByVal exp As ExportTableItem) As Polys
            Dim v As Integer = exp.Pkg.PackageVersion
            Dim r As UReader = exp.OpenData()
            Dim result As New Polys(exp.Pkg)

            r.ReadProperties()
            ' Num and max are plain Int32 values, not compacts; only num decides how many polys
            ' follow.
            Dim num As Integer = r.ReadInt32
            r.ReadInt32() ' max

            For i As Integer = 1 To num
                Dim p As New Poly
                ' The vertex count comes first, but the vertices follow the four basis vectors.
                Dim numVertices As Integer = r.ReadCompact

                p.Base = r.ReadVector
                p.Normal = r.ReadVector
                p.TextureU = r.ReadVector
                p.TextureV = r.ReadVector
                For j As Integer = 1 To numVertices
                    p.Vertices.Add(r.ReadVector)
                Next
                p.PolyFlags = r.ReadUInt32
                r.ReadCompact() ' Actor
                p.Texture = r.ReadCompact
                p.ItemName = r.ReadCompact
                p.Link = r.ReadCompact
                r.ReadCompact() ' iBrushPoly
                ' Pans exist only before version 78 and LightMapScale only from 106; reading
                ' either in the wrong version misaligns every later poly.
                If v < 78 Then
                    p.PanU = r.ReadInt16
                    p.PanV = r.ReadInt16
                End If
                If v >= 106 Then r.ReadSingle() ' LightMapScale
                result.Items.Add(p)
            Next

            Return result
        End Function
    End Module
End Namespace
