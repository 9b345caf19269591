' A stand-in for AutoCAD's application and document objects: AutoCAD is a host program and is
' not rebuilt here. A drawing is read from DXF text and saved as DXF text, since no DWG writer
' can be had; only the members that PDXFtoDWG calls are here.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.Interop.Common

Namespace Global.Autodesk.AutoCAD.Interop

    ''' <summary>
    ''' The getter and setter are inert in this stub: setting Visible shows nothing, unlike AutoCAD,
    ''' where it shows or hides the application window.
    ''' </summary>
    <ProgId("AutoCAD.Application")> _
    Public Class AcadApplication
        Public Property Visible As Boolean
        Public ReadOnly Property Documents As New AcadDocuments

        ' The sessions started and not yet quit, as the process list would show them.
        Public Shared Property Sessions As Integer

        Public Sub New()
            Sessions += 1
        End Sub

        Public ReadOnly Property ActiveDocument As AcadDocument
            Get
                Return Documents.ActiveDocument
            End Get
        End Property

        Public Sub Quit()
            Sessions -= 1
        End Sub
    End Class

    Public Class AcadDocuments
        Friend ActiveDocument As AcadDocument

        ''' <summary>
        ''' The ReadOnly argument is ignored in this stub, and the file is parsed as DXF text;
        ''' AutoCAD's Open honours read-only mode.
        ''' </summary>
        Public Function Open(ByVal Name As String, ByVal [ReadOnly] As Boolean) As AcadDocument
            ActiveDocument = New AcadDocument(Me, Name)
            Return ActiveDocument
        End Function
    End Class

    Public Class AcadDocument
        Private ReadOnly Owner As AcadDocuments
        Private ReadOnly Variables As New Dictionary(Of String, Object)
        Friend ReadOnly Entities As New List(Of AcadEntity)
        Public ReadOnly Property FullName As String
        Public ReadOnly Property Linetypes As New AcadLineTypes(Me, "LTYPE")
        Public ReadOnly Property Layers As New AcadTable(Of AcadLayer)(Me, "LAYER")
        Public ReadOnly Property TextStyles As New AcadTable(Of AcadTextStyle)(Me, "STYLE")
        Public ReadOnly Property SelectionSets As New AcadSelectionSets(Me)

        Friend Sub New(ByVal Owner As AcadDocuments, ByVal FullName As String)
            Me.Owner = Owner
            Me.FullName = FullName
            Dim section As String = "", type As String = ""
            Dim record As AcadObject = Nothing
            Using reader As New StreamReader(FullName)
                Dim line As String = reader.ReadLine()
                Dim value As String = reader.ReadLine()
                Do Until value Is Nothing
                    Dim code As Integer = CInt(line.Trim())
                    value = value.Trim()
                    If code = 2 And type = "SECTION" Then section = value
                    If code = 0 Then
                        type = value
                        record = Nothing
                        If section = "TABLES" And value = "LTYPE" Then record = Linetypes.NewRecord()
                        If section = "TABLES" And value = "LAYER" Then record = Layers.NewRecord()
                        If section = "TABLES" And value = "STYLE" Then record = TextStyles.NewRecord()
                        If section = "ENTITIES" Then record = NewEntity(value)
                        If value = "ENDSEC" Then section = ""
                    End If
                    If record IsNot Nothing Then record.Add(code, value)
                    line = reader.ReadLine()
                    value = reader.ReadLine()
                Loop
            End Using
            ' As in AutoCAD, layer 0, CONTINUOUS and the layers that entities name are always there.
            Linetypes.Add("CONTINUOUS")
            Layers.Add("0")
            For Each oEntity As AcadEntity In Entities
                Layers.Add(oEntity.Layer)
            Next
        End Sub

        ' VERTEX and SEQEND belong to the POLYLINE before them.
        Private Function NewEntity(ByVal type As String) As AcadEntity
            Select Case type
                Case "VERTEX", "SEQEND" : Return Entities(Entities.Count - 1)
                Case "ENDSEC" : Return Nothing
                Case "TEXT" : NewEntity = New AcadText
                Case "LWPOLYLINE" : NewEntity = New AcadLWPolyline
                Case "POLYLINE" : NewEntity = New AcadPolyline
                Case Else : NewEntity = New AcadEntity
            End Select
            NewEntity.Doc = Me
            Entities.Add(NewEntity)
        End Function

        Public ReadOnly Property Name As String
            Get
                Return FullName.Substring(FullName.LastIndexOfAny({"\"c, "/"c}) + 1)
            End Get
        End Property

        ' Header variables are numbers here, written with group code 40.
        Public Sub SetVariable(ByVal Name As String, ByVal Value As Object)
            Variables(Name.ToUpperInvariant()) = Value
        End Sub

        ' Carries out the one command that is sent: (command "scale" "all" "" "x,y" factor).
        Public Sub SendCommand(ByVal Command As String)
            ' Only the scale-all command is understood in this stub, and any other string throws;
            ' AutoCAD's SendCommand passes any command string to its command line.
            Dim m As Match = Regex.Match(Command, "^\(command ""scale"" ""all"" """" ""([^,""]+),([^,""]+)"" ([^ )]+)\)", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New NotSupportedException("Unknown command: " & Command)
            Dim x As Double = Double.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture)
            Dim y As Double = Double.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture)
            Dim factor As Double = Double.Parse(m.Groups(3).Value, CultureInfo.InvariantCulture)
            For Each oEntity As AcadEntity In Entities
                For i As Integer = 0 To oEntity.Codes.Count - 1
                    Dim code As Integer = oEntity.Codes(i)
                    Dim base As Double = If(code < 20, x, If(code < 30, y, 0))
                    If (code >= 10 AndAlso code <= 37) OrElse code = 40 Then
                        oEntity.Values(i) = AcadObject.Text(base + (Double.Parse(oEntity.Values(i), CultureInfo.InvariantCulture) - base) * factor)
                    End If
                Next
            Next
        End Sub

        ' Removes the layers that no entity is on; layer 0 stays.
        Public Sub PurgeAll()
            ' Only layers are purged in this stub; AutoCAD's PurgeAll also removes other
            ' unreferenced named objects such as blocks, linetypes and text styles.
            Layers.Records.RemoveAll(Function(oLay) oLay.GetValue(2) <> "0" AndAlso Not Entities.Exists(Function(e) String.Equals(e.Layer, oLay.GetValue(2), StringComparison.OrdinalIgnoreCase)))
        End Sub

        ''' <summary>
        ''' Does nothing in this stub; AutoCAD zooms the active view to the drawing's extents.
        ''' </summary>
        Public Sub ZoomExtents()
        End Sub

        ''' <summary>
        ''' SaveAsType is ignored in this stub; in AutoCAD it selects the format of the file
        ''' written.
        ''' </summary>
        Public Sub SaveAs(ByVal FullFileName As String, ByVal SaveAsType As AcSaveAsType)
            Using writer As New StreamWriter(FullFileName)
                Dim put = Sub(code As Integer, value As Object) AcadObject.Put(writer, code, value)
                put(0, "SECTION") : put(2, "HEADER")
                For Each variable In Variables
                    put(9, "$" & variable.Key) : put(40, variable.Value)
                Next
                put(0, "ENDSEC") : put(0, "SECTION") : put(2, "TABLES")
                Linetypes.WriteTo(writer) : Layers.WriteTo(writer) : TextStyles.WriteTo(writer)
                put(0, "ENDSEC") : put(0, "SECTION") : put(2, "ENTITIES")
                For Each oEntity As AcadEntity In Entities
                    oEntity.WriteTo(writer)
                Next
                put(0, "ENDSEC") : put(0, "EOF")
            End Using
        End Sub

        Public Sub Close(ByVal SaveChanges As Boolean)
            If SaveChanges Then SaveAs(FullName, AcSaveAsType.ac2010_dwg)
            If Owner.ActiveDocument Is Me Then Owner.ActiveDocument = Nothing
        End Sub
    End Class
End Namespace
