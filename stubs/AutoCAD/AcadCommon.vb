' A stand-in for AutoCAD's common interop types: AutoCAD is a host program and is not rebuilt
' here. Each object keeps its DXF group code / value pairs; only the members that PDXFtoDWG
' calls are here.
Imports System.Globalization
Imports System.IO
Imports Autodesk.AutoCAD.Interop

Namespace Global.Autodesk.AutoCAD.Interop.Common

    Public Enum AcSaveAsType
        ac2010_dwg
    End Enum

    Public Enum AcSelect
        acSelectionSetAll
    End Enum

    ' A table record or an entity, as its group code / value pairs. A POLYLINE also holds the
    ' pairs of its VERTEX and SEQEND entities.
    Public Class AcadObject
        Friend Doc As AcadDocument
        Friend ReadOnly Codes As New List(Of Integer)
        Friend ReadOnly Values As New List(Of String)

        Friend Shared Function Text(ByVal value As Object) As String
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        Friend Shared Sub Put(ByVal writer As TextWriter, ByVal code As Integer, ByVal value As Object)
            writer.WriteLine(code.ToString().PadLeft(3))
            writer.WriteLine(Text(value))
        End Sub

        Friend Sub Add(ByVal code As Integer, ByVal value As Object)
            Codes.Add(code)
            Values.Add(Text(value))
        End Sub

        Friend Function GetValue(ByVal code As Integer) As String
            Dim i As Integer = Codes.IndexOf(code)
            Return If(i < 0, Nothing, Values(i))
        End Function

        ' Sets every pair with the code; where there is none and insert is set, adds one before
        ' the pairs of the first VERTEX or SEQEND.
        Friend Sub SetValue(ByVal code As Integer, ByVal value As Object, Optional ByVal insert As Boolean = True)
            Dim found As Boolean = False
            For i As Integer = 0 To Codes.Count - 1
                If Codes(i) = code Then Values(i) = Text(value) : found = True
            Next
            If found Or Not insert Then Return
            Dim at As Integer = Codes.IndexOf(0, 1)
            If at < 0 Then at = Codes.Count
            Codes.Insert(at, code)
            Values.Insert(at, Text(value))
        End Sub

        Friend Sub WriteTo(ByVal writer As TextWriter)
            For i As Integer = 0 To Codes.Count - 1
                Put(writer, Codes(i), Values(i))
            Next
        End Sub
    End Class

    ' A symbol table: records found by their name (group code 2), case ignored.
    Public Class AcadTable(Of T As {AcadObject, New})
        Private ReadOnly Doc As AcadDocument
        Private ReadOnly Type As String
        Friend ReadOnly Records As New List(Of T)

        Friend Sub New(ByVal Doc As AcadDocument, ByVal Type As String)
            Me.Doc = Doc
            Me.Type = Type
        End Sub

        Friend Function NewRecord() As T
            NewRecord = New T With {.Doc = Doc}
            Records.Add(NewRecord)
        End Function

        Private Function Find(ByVal Name As String) As T
            Return Records.Find(Function(record) String.Equals(record.GetValue(2), Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function Item(ByVal Name As String) As T
            Item = Find(Name)
            If Item Is Nothing Then Throw New ArgumentException("Key not found: " & Name)
        End Function

        ' Returns the record of that name, made when there is none.
        Public Function Add(ByVal Name As String) As T
            Dim record As T = Find(Name)
            If record Is Nothing Then
                record = NewRecord()
                record.Add(0, Type) : record.Add(2, Name) : record.Add(70, 0)
            End If
            Return record
        End Function

        Friend Sub WriteTo(ByVal writer As TextWriter)
            AcadObject.Put(writer, 0, "TABLE") : AcadObject.Put(writer, 2, Type) : AcadObject.Put(writer, 70, Records.Count)
            For Each record As T In Records
                record.WriteTo(writer)
            Next
            AcadObject.Put(writer, 0, "ENDTAB")
        End Sub
    End Class

    Public Class AcadLineTypes
        Inherits AcadTable(Of AcadObject)

        Friend Sub New(ByVal Doc As AcadDocument, ByVal Type As String)
            MyBase.New(Doc, Type)
        End Sub

        ' Reads the linetype from the .lin file beside this assembly: a "*NAME,description" line
        ' and an "A,dash,gap,..." line. Throws when the name is not in it.
        Public Sub Load(ByVal Name As String, ByVal FileName As String)
            Dim lines() As String = File.ReadAllLines(Path.Combine(Path.GetDirectoryName(New Uri(GetType(AcadLineTypes).Assembly.CodeBase).LocalPath), FileName))
            Dim i As Integer = Array.FindIndex(lines, Function(line) line.StartsWith("*" & Name & ",", StringComparison.OrdinalIgnoreCase))
            If i < 0 Then Throw New ArgumentException("Linetype " & Name & " is not in " & FileName)
            Dim head() As String = lines(i).Substring(1).Split({","c}, 2)
            Dim dashes() As Double = lines(i + 1).Split(","c).Skip(1).Select(Function(d) Double.Parse(d, CultureInfo.InvariantCulture)).ToArray()
            Dim record As AcadObject = Add(head(0))
            record.Add(3, head(1)) : record.Add(72, 65) : record.Add(73, dashes.Length) : record.Add(40, dashes.Sum(Function(d) Math.Abs(d)))
            For Each dash As Double In dashes
                record.Add(49, dash) : record.Add(74, 0)
            Next
        End Sub
    End Class

    Public Class AcadLayer
        Inherits AcadObject

        Public WriteOnly Property Color As Integer
            Set(ByVal value As Integer)
                SetValue(62, value)
            End Set
        End Property

        ' Throws unless the linetype is in the drawing.
        Public WriteOnly Property Linetype As String
            Set(ByVal value As String)
                SetValue(6, Doc.Linetypes.Item(value).GetValue(2))
            End Set
        End Property
    End Class

    Public Class AcadTextStyle
        Inherits AcadObject

        Public WriteOnly Property fontFile As String
            Set(ByVal value As String)
                SetValue(3, value)
            End Set
        End Property

        Public WriteOnly Property Height As Double
            Set(ByVal value As Double)
                SetValue(40, value)
            End Set
        End Property

        Public WriteOnly Property Width As Double
            Set(ByVal value As Double)
                SetValue(41, value)
            End Set
        End Property
    End Class

    Public Class AcadSelectionSets
        Friend ReadOnly Doc As AcadDocument
        Friend ReadOnly Sets As New Dictionary(Of String, AcadSelectionSet)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal Doc As AcadDocument)
            Me.Doc = Doc
        End Sub

        ' Throws when there is no set of that name.
        Public Function Item(ByVal Name As String) As AcadSelectionSet
            Return Sets(Name)
        End Function

        ' Throws when a set of that name is there already.
        Public Function Add(ByVal Name As String) As AcadSelectionSet
            Add = New AcadSelectionSet(Me, Name)
            Sets.Add(Name, Add)
        End Function
    End Class

    Public Class AcadSelectionSet
        Implements IEnumerable
        Private ReadOnly Owner As AcadSelectionSets
        Private ReadOnly Name As String
        Private ReadOnly Selected As New List(Of AcadEntity)

        Friend Sub New(ByVal Owner As AcadSelectionSets, ByVal Name As String)
            Me.Owner = Owner
            Me.Name = Name
        End Sub

        ' acSelectionSetAll takes every entity of the drawing.
        Public Sub [Select](ByVal Mode As AcSelect)
            Selected.AddRange(Owner.Doc.Entities)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Selected.Count
            End Get
        End Property

        Public Sub Delete()
            Owner.Sets.Remove(Name)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Selected.GetEnumerator()
        End Function
    End Class

    Public Class AcadEntity
        Inherits AcadObject

        ' Throws unless the layer is in the drawing.
        Public Property Layer As String
            Get
                Return If(GetValue(8), "0")
            End Get
            Set(ByVal value As String)
                SetValue(8, Doc.Layers.Item(value).GetValue(2))
            End Set
        End Property

        Public WriteOnly Property Linetype As String
            Set(ByVal value As String)
                SetValue(6, value)
            End Set
        End Property
    End Class

    Public Class AcadText
        Inherits AcadEntity

        ' Throws unless the text style is in the drawing.
        Public WriteOnly Property StyleName As String
            Set(ByVal value As String)
                SetValue(7, Doc.TextStyles.Item(value).GetValue(2))
            End Set
        End Property

        Public WriteOnly Property ScaleFactor As Double
            Set(ByVal value As Double)
                SetValue(41, value)
            End Set
        End Property

        Public ReadOnly Property TextString As String
            Get
                Return GetValue(1)
            End Get
        End Property
    End Class

    ' The widths of the polyline and of each vertex.
    Public Class AcadPolyline
        Inherits AcadEntity

        Public WriteOnly Property ConstantWidth As Double
            Set(ByVal value As Double)
                SetValue(40, value) : SetValue(41, value)
            End Set
        End Property
    End Class

    ' The constant width (43), and the widths of the vertices that have them.
    Public Class AcadLWPolyline
        Inherits AcadEntity

        Public WriteOnly Property ConstantWidth As Double
            Set(ByVal value As Double)
                SetValue(40, value, False) : SetValue(41, value, False) : SetValue(43, value)
            End Set
        End Property
    End Class
End Namespace
