Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

' Each test drives MainForm as the program creates it, in a folder of its own that holds
' c:/NHWLDATA/ACAD/PDMS Mapping Files/ (MONO_IOMAP=all maps the program's path onto it). A timer
' reads and closes each dialog that a job opens.
Public Class MainFormTests
    Implements IDisposable
    Private ReadOnly Work As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' The "c:" is an ordinary folder name inside Work, so the tree mirrors the program's absolute
    ''' path and each test gets mapping files of its own.
    ''' </summary>
    Private ReadOnly Maps As String = Path.Combine(Work, "c:", "NHWLDATA", "ACAD", "PDMS Mapping Files")
    ''' <summary>
    ''' Texts of the message boxes in the order they appeared; Assert.Single on it proves that a job
    ''' showed exactly one box.
    ''' </summary>
    Private ReadOnly Shown As New List(Of String)
    ''' <summary>
    ''' A Windows Forms timer ticks through the message loop, which a modal dialog keeps running, so
    ''' it can close dialogs that would otherwise block the click that opened them.
    ''' </summary>
    Private WithEvents Closer As New Timer With {.Interval = 100}
    ''' <summary>
    ''' Set before a click that opens a file or folder dialog, to fill that dialog in before it
    ''' closes; left Nothing, dialogs just close.
    ''' </summary>
    Private Answer As Action
    Private Window As MainForm

    Public Sub New()
        Directory.CreateDirectory(Maps)
        Directory.SetCurrentDirectory(Work)
        Closer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Closer.Dispose()
        Window.Dispose()
        Directory.Delete(Work, True)
    End Sub

    ' Keeps the text of a message box; a file or folder dialog first gets the test's answer.
    Private Sub Closer_Tick(sender As Object, e As EventArgs) Handles Closer.Tick
        ' ToList takes a copy because Close changes Application.OpenForms while it is walked; the
        ' main window is never closed here.
        For Each dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot Window).ToList()
            ' A form with the non-public field msgbox_text is taken as a message box; any other
            ' form is treated as a file or folder dialog.
            Dim text As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing Then Shown.Add(CStr(text.GetValue(dialog))) Else Answer?.Invoke()
            dialog.Close()
        Next
    End Sub

    Private Sub Start()
        Window = Global.PDXFtoDWG.My.MyProject.Forms.MainForm
        Window.Show()
    End Sub

    Private Sub WriteMap(name As String, ParamArray lines() As String)
        File.WriteAllLines(Path.Combine(Maps, name), lines)
    End Sub

    ' Entities are written as "code|value|code|value...".
    Private Function WriteDxf(name As String, ParamArray entities() As String) As String
        Dim dxf As String = Path.Combine(Work, name)
        ' For WriteDxf("a.dxf", "0|LINE|8|PIPE") the file holds 0, SECTION, 2, ENTITIES, 0, LINE,
        ' 8, PIPE, 0, ENDSEC, 0, EOF, one per line, with no header or tables section.
        File.WriteAllText(dxf, ("0|SECTION|2|ENTITIES|" & String.Join("|", entities) & "|0|ENDSEC|0|EOF").Replace("|", vbCrLf))
        Return dxf
    End Function

    ' The first record of the saved drawing that holds all the "code=value" pairs; group codes 0
    ' and 9 start a record.
    Private Function Find(drawing As String, ParamArray pairs() As String) As List(Of String)
        Dim lines() As String = File.ReadAllLines(Path.Combine(Work, drawing))
        Dim records As New List(Of List(Of String))
        ' Codes and values alternate, so lines are read in pairs, and Trim drops the padding the
        ' writer puts before each code; the first pair must start a record, or Last throws.
        For i As Integer = 0 To lines.Length - 2 Step 2
            If lines(i).Trim() = "0" Or lines(i).Trim() = "9" Then records.Add(New List(Of String))
            records.Last().Add(lines(i).Trim() & "=" & lines(i + 1).Trim())
        Next
        ' Pairs match as written text, so "40=25" does not match "40=25.0"; Nothing comes back
        ' when no record holds them all.
        Return records.Find(Function(record) pairs.All(AddressOf record.Contains))
    End Function

    Private Sub ConvertFolder()
        Window.lblsfolder.Text = Work
        Window.butConvert.PerformClick()
    End Sub

    <Fact>
    Public Sub StartListsTheMappingFilesInFolderMode()
        ' Only the .txt files are expected; sorting keeps the check independent of the order the
        ' program lists them in.
        WriteMap("b.txt") : WriteMap("a.txt") : WriteMap("c.dat")
        Start()
        Assert.Equal({"a.txt", "b.txt"}, Window.lstMappingFiles.Items.Cast(Of String).OrderBy(Function(s) s))
        Assert.Equal(0, Window.lstMappingFiles.SelectedIndex)
        Assert.True(Window.Folder.Checked)
    End Sub

    <Fact>
    Public Sub ModeShowsTheFileOrTheFolderChoice()
        Start()
        Window.CDwg.PerformClick()
        Assert.Equal({True, True, False, False}, {Window.butFile.Visible, Window.lblFileName.Visible, Window.butSfolder.Visible, Window.lblsfolder.Visible})
        Window.Folder.PerformClick()
        Assert.Equal({False, False, True, True}, {Window.butFile.Visible, Window.lblFileName.Visible, Window.butSfolder.Visible, Window.lblsfolder.Visible})
    End Sub

    <Fact>
    Public Sub SourceFolderTakesTheDialogsFolder()
        Start()
        Answer = Sub() Window.FolderBrowser.SelectedPath = Work
        Window.butSfolder.PerformClick()
        Assert.Equal(Work, Window.lblsfolder.Text)
    End Sub

    <Fact>
    Public Sub SelectFileTakesTheDialogsFile()
        Start()
        Window.CDwg.PerformClick()
        Answer = Sub() Window.FileBrowser.FileName = Path.Combine(Work, "a.dxf")
        Window.butFile.PerformClick()
        Assert.Equal(Path.Combine(Work, "a.dxf"), Window.lblFileName.Text)
    End Sub

    <Fact>
    Public Sub ConvertsASingleDrawing()
        ' Fields may be split by a tab or by runs of spaces, and a line whose first non-blank
        ' character is $ is expected to be skipped.
        WriteMap("map.txt", "$ PDMS layer, layer, colour, linetype", "PIPE" & vbTab & "P-PIPE   1 DASHED", "   $ indented", "TXT T-TEXT 7 CONTINUOUS")
        Dim dxf As String = WriteDxf("a.dxf", "0|LINE|8|PIPE|10|1|20|2|11|3|21|4", "0|TEXT|8|TXT|10|1|20|1|40|2.5|1|NHWLPLOTSCALE:254")
        Start()
        Window.CDwg.PerformClick()
        Window.lblFileName.Text = dxf
        Window.butConvert.PerformClick()
        ' The expected numbers fit the stub's SendCommand scaling by 10 about 0,0: x=1 becomes
        ' 0+(1-0)*10=10, and the text height 2.5 becomes 25.
        Assert.NotNull(Find("a.dwg", "0=LINE", "8=P-PIPE", "10=10", "20=20", "11=30", "21=40"))
        Assert.NotNull(Find("a.dwg", "0=TEXT", "8=T-TEXT", "7=SIMPLEX", "41=0.7", "40=25"))
        Assert.NotNull(Find("a.dwg", "0=LAYER", "2=P-PIPE", "62=1", "6=DASHED"))
        ' The stub made layer PIPE on load for the entity on it; once that entity moves to P-PIPE,
        ' no entity is on PIPE, so PurgeAll removes it.
        Assert.Null(Find("a.dwg", "0=LAYER", "2=PIPE"))
        Assert.NotNull(Find("a.dwg", "9=$DIMSCALE", "40=10"))
        Assert.NotNull(Find("a.dwg", "9=$LTSCALE", "40=50"))
        Assert.Contains("Saved File as [" & Path.Combine(Work, "a.dwg") & "]", Assert.Single(Shown))
        ' Sessions back at 0 shows that each AcadApplication the job started was quit.
        Assert.Equal(0, Autodesk.AutoCAD.Interop.AcadApplication.Sessions)
    End Sub

    <Fact>
    Public Sub ConvertsEveryDrawingOfAFolder()
        WriteMap("map.txt", "PIPE P-PIPE 1 CONTINUOUS")
        WriteDxf("a.dxf", "0|LINE|8|PIPE") : WriteDxf("b.dxf", "0|LINE|8|PIPE")
        Start()
        ConvertFolder()
        Assert.NotNull(Find("a.dwg", "0=LINE", "8=P-PIPE"))
        Assert.NotNull(Find("b.dwg", "0=LINE", "8=P-PIPE"))
    End Sub

    <Fact>
    Public Sub AMappingFileWithBadLinesConvertsNothing()
        WriteMap("map.txt", "PIPE P-PIPE 1", "$ comment", "PIPE P-PIPE 1 CONTINUOUS", "pipe Q 2 CONTINUOUS")
        WriteDxf("a.dxf", "0|LINE|8|PIPE")
        Start()
        ConvertFolder()
        Dim message As String = Assert.Single(Shown)
        Assert.Contains("Invalid Number of Elements on Line No. 1" & vbCrLf, message)
        Assert.Contains("PDMS Layer[pipe] One Time. Duplicate Found Line No. 4", message)
        Assert.False(File.Exists(Path.Combine(Work, "a.dwg")))
    End Sub

    <Fact>
    Public Sub ConvertNeedsAMappingFileAndAnExistingFolderOrFile()
        Start()
        ' The mapping list is empty here because Maps held no files when the form started; it is
        ' filled by hand for the later steps.
        ConvertFolder()
        WriteMap("map.txt", "PIPE P-PIPE 1 CONTINUOUS")
        Window.lstMappingFiles.Items.Add("map.txt")
        Window.lstMappingFiles.SelectedIndex = 0
        Window.lblsfolder.Text = Path.Combine(Work, "none")
        Window.butConvert.PerformClick()
        ' In file mode the file label still holds its first text, which the program reports as the
        ' file it could not open.
        Window.CDwg.PerformClick()
        Window.butConvert.PerformClick()
        Assert.Equal({"You Must Have at Least 1 PDMSLayerMap File!", "Invalid Source Folder Selected!", "Unable to Open File '???'!"}, Shown)
        Assert.True(Window.Visible)
        Assert.Equal(0, Autodesk.AutoCAD.Interop.AcadApplication.Sessions)
    End Sub

    <Fact>
    Public Sub LayerRulesWithoutAPlotScale()
        ' Colours 300 and RED are both reported while layer S-STEEL is still made; the unknown
        ' linetype NOSUCH is expected to come out as CONTINUOUS.
        WriteMap("map.txt", "STEEL S-STEEL 300 NOSUCH", "PIPE P-PIPE RED CONTINUOUS")
        ' Both polylines carry widths that should be zeroed; the MISC lines have no mapping and,
        ' with no plot scale text, keep their coordinates.
        WriteDxf("a.dxf", "0|LWPOLYLINE|8|STEEL|43|5|10|1|20|1|10|2|20|2", "0|POLYLINE|8|STEEL|40|2|41|2|0|VERTEX|8|STEEL|10|1|20|1|40|2|41|2|0|SEQEND|8|STEEL", "0|LINE|8|MISC|10|1|20|2", "0|LINE|8|MISC")
        Start()
        ConvertFolder()
        Assert.NotNull(Find("a.dwg", "0=LAYER", "2=S-STEEL", "62=3", "6=CONTINUOUS"))
        Assert.NotNull(Find("a.dwg", "0=LWPOLYLINE", "8=S-STEEL", "43=0"))
        Assert.NotNull(Find("a.dwg", "0=POLYLINE", "40=0", "41=0"))
        ' In the stub the VERTEX pairs sit inside the POLYLINE object, so setting its widths also
        ' zeroes the vertex's 40 and 41; Find sees VERTEX as a record of its own.
        Assert.NotNull(Find("a.dwg", "0=VERTEX", "8=S-STEEL", "40=0", "41=0"))
        Assert.NotNull(Find("a.dwg", "0=LINE", "8=MISC", "10=1", "20=2"))
        Assert.NotNull(Find("a.dwg", "9=$DIMSCALE", "40=1"))
        Dim log As String = Assert.Single(Shown)
        Assert.Contains("Layer ""S-STEEL"" Has Bad Color Number (300)!", log)
        Assert.Contains("Layer ""P-PIPE"" Has Bad Color Number (RED)!", log)
        Assert.Contains("Found 2 Entities on Unkown PDMS Layer ""MISC""", log)
    End Sub
End Class
