Imports UPLib.PackageClasses

''' <summary>
''' A buffer over a byte array with a reader, R, that reads the package formats' values.
''' </summary>
Public Class BinaryBuffer
    Private ReadOnly stream As IO.MemoryStream
    Public ReadOnly R As UReader

    Public Sub New(ByVal data() As Byte, ByVal writable As Boolean)
        stream = New IO.MemoryStream(data, writable)
        R = New UReader(stream)
    End Sub

    Public ReadOnly Property Size() As Integer
        Get
            Return CInt(stream.Length)
        End Get
    End Property

    Public ReadOnly Property Position() As Integer
        Get
            Return CInt(stream.Position)
        End Get
    End Property
End Class

''' <summary>
''' A little-endian reader that resolves names and objects through Pkg.
''' </summary>
Public Class UReader
    Inherits IO.BinaryReader

    Public Pkg As Package

    Public Sub New(ByVal s As IO.Stream)
        MyBase.New(s)
    End Sub

    ''' <summary>
    ''' A compact index: the first byte holds the sign (bit 7), a "more" flag (bit 6) and six value
    ''' bits; each next byte holds a "more" flag (bit 7) and seven value bits. At most 5 bytes.
    ''' </summary>
    Public Function ReadCompact() As Integer
        Dim b As Integer = ReadByte()
        Dim value As Integer = b And &H3F
        Dim negative As Boolean = (b And &H80) <> 0
        Dim shift As Integer = 6

        If (b And &H40) <> 0 Then
            Do
                b = ReadByte()
                value = value Or ((b And &H7F) << shift)
                shift += 7
            Loop While (b And &H80) <> 0 AndAlso shift < 34
        End If

        Return If(negative, -value, value)
    End Function

    ''' <summary>n 8-bit chars, the NUL included; the text ends at the first NUL.</summary>
    Public Function ReadFixedZString(ByVal n As Integer) As String
        Dim s As String = Text.Encoding.GetEncoding(28591).GetString(ReadBytes(n))
        Return s.Split(ChrW(0))(0)
    End Function

    ''' <summary>n UTF-16 units, the NUL included; the text ends at the first NUL.</summary>
    Public Function ReadFixedZString16(ByVal n As Integer) As String
        Return Text.Encoding.Unicode.GetString(ReadBytes(n * 2)).Split(ChrW(0))(0)
    End Function

    ''' <summary>A compact length then the chars; a negative length means UTF-16.</summary>
    Public Function ReadFString() As String
        Dim length As Integer = ReadCompact()
        Return If(length < 0, ReadFixedZString16(-length), ReadFixedZString(length))
    End Function

    ''' <summary>A string that runs to its NUL.</summary>
    Public Function ReadZString() As String
        Dim s As New Text.StringBuilder
        Dim b As Byte = ReadByte()
        Do While b <> 0
            s.Append(ChrW(b))
            b = ReadByte()
        Loop
        Return s.ToString
    End Function

    Public Function ReadVector() As Single()
        Return New Single() {ReadSingle(), ReadSingle(), ReadSingle()}
    End Function

    ''' <summary>
    ''' A tagged property list up to the name "None". A tag: ci name, an info byte (bits 0-3 the
    ''' type, bits 4-6 the size code, bit 7 the array flag or a Bool's value), a Struct's ci name,
    ''' the size when the code is 5, 6 or 7, the array index when flagged, then the value bytes.
    ''' </summary>
    Public Function ReadProperties() As Properties
        Dim props As New Properties(Pkg)

        Do
            Dim nameIdx As Integer = ReadCompact()
            If Utils.NameEq(Pkg.GetName(nameIdx), "None") Then Exit Do

            Dim p As New ObjectProperty(props, nameIdx)
            Dim info As Integer = ReadByte()
            Dim isArray As Boolean = (info And &H80) <> 0
            Dim size As Integer

            p.Type = CType(info And &HF, EPropertyType)
            If p.Type = EPropertyType.StructProperty Then p.StructName = ReadCompact()

            Select Case (info >> 4) And 7
                Case 5 : size = ReadByte()
                Case 6 : size = ReadUInt16()
                Case 7 : size = ReadInt32()
                Case Else : size = New Integer() {1, 2, 4, 12, 16}((info >> 4) And 7)
            End Select

            If p.Type = EPropertyType.BoolProperty Then
                size = 0
            ElseIf isArray Then
                Dim b As Integer = ReadByte()
                If (b And &H80) = 0 Then
                    p.ArrayIndex = b
                ElseIf (b And &H40) = 0 Then
                    p.ArrayIndex = ((b And &H7F) << 8) Or ReadByte()
                Else
                    p.ArrayIndex = ((b And &H3F) << 24) Or (CInt(ReadByte()) << 16) Or (CInt(ReadByte()) << 8) Or ReadByte()
                End If
            End If

            p.RawValue = ReadBytes(size)
            Select Case p.Type
                Case EPropertyType.BoolProperty : p.IntValue = If(isArray, 1, 0)
                Case EPropertyType.ByteProperty : p.IntValue = p.RawValue(0)
                Case EPropertyType.IntProperty : p.IntValue = BitConverter.ToInt32(p.RawValue, 0)
                Case EPropertyType.ObjectProperty, EPropertyType.ClassProperty, EPropertyType.NameProperty
                    p.IntValue = New BinaryBuffer(p.RawValue, False).R.ReadCompact()
            End Select
            props.Props.Add(p)
        Loop

        Return props
    End Function
End Class
