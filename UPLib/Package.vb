Namespace PackageClasses
    ''' <summary>
    ''' An Unreal package read whole into memory: its header, name table, import table and
    ''' export table. Object data is read on demand through the same reader.
    ''' </summary>
    Public Class Package
        Public ReadOnly PackageVersion As Integer
        Public ReadOnly Names As New List(Of String)
        Public ReadOnly ImportTable As New List(Of ImportTableItem)
        Public ReadOnly ExportTable As New List(Of ExportTableItem)
        Friend ReadOnly Buffer As BinaryBuffer

        Public Sub New(ByVal fileName As String)
            Buffer = New BinaryBuffer(IO.File.ReadAllBytes(fileName), False)
            Dim r As UReader = Buffer.R
            r.Pkg = Me

            Utils.Assert(r.ReadUInt32 = &H9E2A83C1UI, "not an Unreal package: " & fileName)
            PackageVersion = r.ReadUInt16
            r.ReadUInt16() ' licensee
            r.ReadUInt32() ' package flags

            Dim nameCount As Integer = r.ReadInt32, nameOffset As Integer = r.ReadInt32
            Dim exportCount As Integer = r.ReadInt32, exportOffset As Integer = r.ReadInt32
            Dim importCount As Integer = r.ReadInt32, importOffset As Integer = r.ReadInt32

            r.BaseStream.Position = nameOffset
            For i As Integer = 1 To nameCount
                Names.Add(If(PackageVersion < 64, r.ReadZString, r.ReadFString))
                r.ReadUInt32() ' name flags
            Next

            r.BaseStream.Position = importOffset
            For i As Integer = 1 To importCount
                Dim imp As New ImportTableItem(Me)
                r.ReadCompact() ' class package
                imp.ClassName = r.ReadCompact
                imp.Outer = r.ReadInt32
                imp.ObjectName = r.ReadCompact
                ImportTable.Add(imp)
            Next

            r.BaseStream.Position = exportOffset
            For i As Integer = 1 To exportCount
                Dim exp As New ExportTableItem(Me)
                exp.ClassIndex = r.ReadCompact
                r.ReadCompact() ' super
                exp.Outer = r.ReadInt32
                exp.ObjectName = r.ReadCompact
                exp.ObjectFlags = r.ReadUInt32
                exp.SerialSize = r.ReadCompact
                If exp.SerialSize > 0 Then exp.SerialOffset = r.ReadCompact
                ExportTable.Add(exp)
            Next
        End Sub

        Public Function GetName(ByVal index As Integer) As String
            Return Names(index)
        End Function

        ''' <summary>The object of a reference: n > 0 is export n-1, n &lt; 0 import -n-1.</summary>
        Public Function GetObject(ByVal ref As Integer) As ObjectTableItem
            If ref > 0 Then Return ExportTable(ref - 1)
            Return ImportTable(-ref - 1)
        End Function

        ''' <summary>
        ''' The names of the outer chain, outermost first, joined by "."; with the class as
        ''' Class'Full.Name'. A reference of 0 gives "None".
        ''' </summary>
        Public Function GetFullObjectName(ByVal ref As Integer, ByVal withClass As Boolean) As String
            If ref = 0 Then Return "None"

            Dim obj As ObjectTableItem = GetObject(ref)
            Dim name As String = obj.ObjectNameStr
            Dim outer As Integer = obj.Outer

            Do While outer <> 0
                name = GetObject(outer).ObjectNameStr & "." & name
                outer = GetObject(outer).Outer
            Loop

            Return If(withClass, obj.ClassNameStr & "'" & name & "'", name)
        End Function

        ''' <summary>
        ''' The actor list of the Level export: after its properties, i32 Num, i32 Max and Num
        ''' references (0 for an empty slot).
        ''' </summary>
        Public Function GetActorList() As Integer()
            For Each exp As ExportTableItem In ExportTable
                If Utils.StrEq(exp.ClassNameStr, "Level") Then
                    Dim r As UReader = exp.OpenData()
                    r.ReadProperties()

                    Dim actors(r.ReadInt32 - 1) As Integer
                    r.ReadInt32() ' max
                    For i As Integer = 0 To actors.Length - 1
                        actors(i) = r.ReadCompact
                    Next
                    Return actors
                End If
            Next

            Return New Integer() {}
        End Function
    End Class

    ''' <summary>What imports and exports share: the outer reference and the object name.</summary>
    Public MustInherit Class ObjectTableItem
        Public ReadOnly Pkg As Package
        Public Outer As Integer
        Public ObjectName As Integer

        Protected Sub New(ByVal pkg As Package)
            Me.Pkg = pkg
        End Sub

        Public MustOverride ReadOnly Property ClassNameStr() As String

        Public ReadOnly Property ObjectNameStr() As String
            Get
                Return Pkg.GetName(ObjectName)
            End Get
        End Property
    End Class

    Public Class ImportTableItem
        Inherits ObjectTableItem

        Public ClassName As Integer

        Public Sub New(ByVal pkg As Package)
            MyBase.New(pkg)
        End Sub

        Public Overrides ReadOnly Property ClassNameStr() As String
            Get
                Return Pkg.GetName(ClassName)
            End Get
        End Property
    End Class

    Public Class ExportTableItem
        Inherits ObjectTableItem

        Public ClassIndex As Integer
        Public ObjectFlags As UInteger
        Public SerialSize As Integer
        Public SerialOffset As Integer

        Public Sub New(ByVal pkg As Package)
            MyBase.New(pkg)
        End Sub

        ''' <summary>The name of the class object, or "Class" for a class itself (reference 0).</summary>
        Public Overrides ReadOnly Property ClassNameStr() As String
            Get
                Return If(ClassIndex = 0, "Class", Pkg.GetObject(ClassIndex).ObjectNameStr)
            End Get
        End Property

        ''' <summary>
        ''' The package's reader at the object's data, past the state frame that objects with
        ''' flag 0x02000000 begin with: ci Node, ci StateNode, u64 ProbeMask, u32 LatentAction,
        ''' and ci Offset only when Node is not 0.
        ''' </summary>
        Friend Function OpenData() As UReader
            Dim r As UReader = Pkg.Buffer.R
            r.BaseStream.Position = SerialOffset

            If (ObjectFlags And &H2000000UI) <> 0 Then
                Dim node As Integer = r.ReadCompact
                r.ReadCompact()
                r.ReadUInt64()
                r.ReadUInt32()
                If node <> 0 Then r.ReadCompact()
            End If

            Return r
        End Function

        Public Function GetProperties() As Properties
            Return OpenData().ReadProperties()
        End Function
    End Class
End Namespace
