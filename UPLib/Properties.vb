Namespace PackageClasses
    ''' <summary>The type in bits 0-3 of a property tag's info byte.</summary>
    Public Enum EPropertyType
        ByteProperty = 1
        IntProperty
        BoolProperty
        FloatProperty
        ObjectProperty
        NameProperty
        ''' <summary>A fixed string before version 100, a delegate from 100.</summary>
        StringProperty
        ClassProperty
        ArrayProperty
        StructProperty
        VectorProperty
        RotatorProperty
        StrProperty
        MapProperty
        FixedArrayProperty
    End Enum

    ''' <summary>
    ''' Asked first for each property written as text: True means result is the value's text.
    ''' </summary>
    Public Delegate Function PropertyHint(ByVal prop As ObjectProperty, ByRef result As String) As Boolean

    ''' <summary>A tagged property list.</summary>
    Public Class Properties
        Public ReadOnly Pkg As Package
        Public ReadOnly Props As New List(Of ObjectProperty)

        Public Sub New(ByVal pkg As Package)
            Me.Pkg = pkg
        End Sub

        ''' <summary>The index of the first property with this name, or -1.</summary>
        Public Function FindProp(ByVal name As String) As Integer
            For i As Integer = 0 To Props.Count - 1
                If Utils.NameEq(Props(i).NameStr, name) Then Return i
            Next
            Return -1
        End Function

        Public Function GetInt(ByVal name As String, ByVal defaultValue As Integer) As Integer
            Dim i As Integer = FindProp(name)
            Return If(i = -1, defaultValue, Props(i).IntValue)
        End Function

        ''' <summary>
        ''' "Name=Value" (or "Name(i)=Value" for a static array index above 0) a line, or all on one
        ''' line as "(A=1,B=2)". Properties with no text (arrays, delegates, maps, fixed arrays and
        ''' structs of unknown layout) are left out unless the hint gives one.
        ''' </summary>
        Public Overloads Function ToString(ByVal singleLine As Boolean, ByVal hint As PropertyHint) As String
            Dim lines As New List(Of String)

            For Each p As ObjectProperty In Props
                Dim value As String = Nothing

                If Not hint(p, value) Then value = p.ValueText(hint)
                If value IsNot Nothing Then
                    lines.Add(p.NameStr & If(p.ArrayIndex > 0, "(" & p.ArrayIndex & ")", "") & "=" & value)
                End If
            Next

            If singleLine Then Return "(" & String.Join(",", lines) & ")"
            Return String.Join(vbCrLf, lines)
        End Function

        Public Function ToSingleLine(ByVal hint As PropertyHint) As String
            Return ToString(True, hint)
        End Function
    End Class

    ''' <summary>One tagged property; RawValue holds the value's bytes as the tag sized them.</summary>
    Public Class ObjectProperty
        Public ReadOnly Props As Properties
        Public ReadOnly NameStr As String
        Public Type As EPropertyType
        ''' <summary>A name index: the struct's name for a StructProperty.</summary>
        Public StructName As Integer
        Public ArrayIndex As Integer
        Public RawValue() As Byte
        ''' <summary>A Byte, Int or Bool value, or an Object, Class or Name index.</summary>
        Public IntValue As Integer

        Public Sub New(ByVal props As Properties, ByVal nameIndex As Integer)
            Me.Props = props
            NameStr = props.Pkg.GetName(nameIndex)
        End Sub

        ''' <summary>The default text of the value, or Nothing where it is left out.</summary>
        Friend Function ValueText(ByVal hint As PropertyHint) As String
            Dim pkg As Package = Props.Pkg
            Dim r As UReader = New BinaryBuffer(RawValue, False).R
            r.Pkg = pkg

            Select Case Type
                Case EPropertyType.ByteProperty, EPropertyType.IntProperty
                    Return IntValue.ToString
                Case EPropertyType.BoolProperty
                    Return If(IntValue <> 0, "True", "False")
                Case EPropertyType.FloatProperty
                    Return Utils.FormatFloat(r.ReadSingle)
                Case EPropertyType.ObjectProperty, EPropertyType.ClassProperty
                    Return pkg.GetFullObjectName(IntValue, True)
                Case EPropertyType.NameProperty
                    Return pkg.GetName(IntValue)
                Case EPropertyType.StringProperty
                    If pkg.PackageVersion < 100 Then Return """" & r.ReadFixedZString(RawValue.Length) & """"
                Case EPropertyType.StrProperty
                    Return """" & r.ReadFString & """"
                Case EPropertyType.VectorProperty
                    Return VectorText(r)
                Case EPropertyType.RotatorProperty
                    Return RotatorText(r)
                Case EPropertyType.StructProperty
                    Return StructText(r, hint)
            End Select

            Return Nothing
        End Function

        ''' <summary>
        ''' Before version 118 every struct is binary; from 118 only Vector, Rotator and Color are,
        ''' and the others are tagged lists.
        ''' </summary>
        Private Function StructText(ByVal r As UReader, ByVal hint As PropertyHint) As String
            Dim version As Integer = Props.Pkg.PackageVersion
            Dim name As String = Props.Pkg.GetName(StructName).ToLowerInvariant

            If version >= 118 AndAlso Array.IndexOf(New String() {"vector", "rotator", "color"}, name) = -1 Then
                Return r.ReadProperties().ToSingleLine(hint)
            End If

            Select Case name
                Case "vector"
                    Return VectorText(r)
                Case "rotator"
                    Return RotatorText(r)
                Case "color"
                    Dim c() As Byte = r.ReadBytes(4)
                    If version >= 100 Then Array.Reverse(c, 0, 3)
                    Return "(R=" & c(0) & ",G=" & c(1) & ",B=" & c(2) & ",A=" & c(3) & ")"
                Case "scale"
                    Return "(Scale=" & VectorText(r) & ",SheerRate=" & Utils.FormatFloat(r.ReadSingle) & ",SheerAxis=" & r.ReadByte & ")"
            End Select

            Return Nothing
        End Function

        Private Shared Function VectorText(ByVal r As UReader) As String
            Dim v() As Single = r.ReadVector
            Return "(X=" & Utils.FormatFloat(v(0)) & ",Y=" & Utils.FormatFloat(v(1)) & ",Z=" & Utils.FormatFloat(v(2)) & ")"
        End Function

        Private Shared Function RotatorText(ByVal r As UReader) As String
            Return "(Pitch=" & r.ReadInt32 & ",Yaw=" & r.ReadInt32 & ",Roll=" & r.ReadInt32 & ")"
        End Function
    End Class
End Namespace
