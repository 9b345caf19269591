Imports System.IO
Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.Interop.Common
Public Class MainForm
    'Collection to hold the Layer Mapping (Key is PDMS Layer)
    Dim colNHWLPDMSLayers As New Collection 'For PDMS Layer Mapping
    Public AcadApp As Object
    '*************************************
    '* Sub Name: StartAutoCADSession
    '* Parameters:
    '* Return Value: 
    '* Description: Creates an Instance of AutoCAD
    '*************************************
    Public Sub StartAutoCADSession()

        Try
            ' Starts a hidden AutoCAD instance. On failure AcadApp is Nothing, which the caller
            ' checks.
            AcadApp = CreateObject("AutoCAD.Application") : AcadApp.Visible = False
        Catch ex As Exception
            AcadApp = Nothing
        End Try

    End Sub

    '*************************************
    '* Function Name: ThisDrawing
    '* Parameters:
    '* Return Value: The AutoCAD ThisDrawing Object
    '* Description: Returns the ThisDrawing AutoCAD Object
    '*************************************
    Public ReadOnly Property ThisDrawing() As AcadDocument
        Get
            ' Documents.Open makes the opened drawing active, so this refers to the file just
            ' opened.
            Return Me.AcadApp.ActiveDocument
        End Get
    End Property

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Folder.Checked = True

    End Sub

    Private Sub CDwg_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CDwg.CheckedChanged
        SetForm()
    End Sub
    Private Sub SetForm()
        If CDwg.Checked Then
            lblFileName.Visible = True
            butFile.Visible = True
            butSfolder.Visible = False
            lblsfolder.Visible = False
        Else
            lblFileName.Visible = False
            butFile.Visible = False
            butSfolder.Visible = True
            lblsfolder.Visible = True
        End If
    End Sub


    Private Sub Folder_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles Folder.CheckedChanged
        SetForm()
    End Sub


    Private Sub butSfolder_Click(sender As System.Object, e As System.EventArgs) Handles butSfolder.Click
        If lblsfolder.Text = "" Then
            FolderBrowser.SelectedPath = "C:\dxfs"
        Else
            FolderBrowser.SelectedPath = lblsfolder.Text
        End If
        FolderBrowser.ShowDialog()
        lblsfolder.Text = FolderBrowser.SelectedPath

    End Sub

    '*************************************
    '* Funtion Name: LoadMap
    '* Parameters: 
    '* Return Value: True if Successful
    '* Description: Resets and fills Mapping Collection
    '*************************************
    Private Function LoadMap() As Boolean
        Dim sErrors As String = ""
        If lstMappingFiles.SelectedIndex = -1 Then Return False
        colNHWLPDMSLayers.Clear()
        Dim sFullName As String = "c:\NHWLDATA\ACAD\PDMS Mapping Files\" & lstMappingFiles.Text
        Dim sLine As String
        Dim vArray As Array
        Try
            ' File number 1 is fixed, so it must be closed before LoadMap runs again.
            FileOpen(1, sFullName, OpenMode.Input)
        Catch myex As Exception
            MsgBox("Unable to Find File '" & sFullName & "'!")
            Return False
        End Try
        Dim InCount As Integer = 0
        Do Until EOF(1)
            sLine = LineInput(1)
            sLine = Replace(sLine, vbTab, " ")
            ' Tabs become spaces and runs of spaces collapse to one, so Split yields no empty
            ' fields between columns.
            Do While InStr(sLine, "  ") > 0
                sLine = Replace(sLine, "  ", " ")
            Loop

            InCount = InCount + 1
            sLine = Trim(sLine)
            ' Lines starting with "$" are skipped as comments. The Trim above lets an indented "$"
            ' count too.
            If Mid(sLine, 1, 1) <> "$" Then
                vArray = Split(sLine, " ")
                ' Each line needs at least four fields: PDMS layer, target layer, colour number
                ' and linetype. Extra fields are kept but never read. A blank line splits to one
                ' empty element and is reported here.
                If UBound(vArray) < 3 Then
                    sErrors = sErrors & vbTab & "Invalid Number of Elements on Line No. " & InCount & vbCrLf
                    GoTo KeepReading
                Else
                    Try
                        ' The key is the first field, the PDMS layer. Collection keys ignore case,
                        ' so two lines differing only in case count as duplicates, and the second
                        ' Add throws.
                        colNHWLPDMSLayers.Add(vArray, vArray(0))
                    Catch
                        sErrors = sErrors & vbTab & "You Can Only List a PDMS Layer[" & vArray(0) & "] One Time. Duplicate Found Line No. " & InCount & vbCrLf
                    End Try
                End If
            End If

KeepReading:
        Loop
        FileClose(1)
        ' Any bad or duplicate line rejects the whole map, and the conversion does not start.
        If sErrors <> "" Then
            MsgBox("Errors Reading PDMS Layer Mapping File [" & sFullName & "] as Follows:" & vbCrLf & sErrors)
            Return False
        End If
        Return True
    End Function

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        'Get Mapping Files in Folder
        lstMappingFiles.Items.Clear()

        Dim strFile As String = Dir("c:\NHWLDATA\ACAD\PDMS Mapping Files\*.txt")
        Do Until strFile = vbNullString
            lstMappingFiles.Items.Add(strFile)
            strFile = Dir()
        Loop
        If lstMappingFiles.Items.Count > 0 Then
            ' Selecting the first file lets Convert run without an explicit choice.
            lstMappingFiles.SelectedIndex = 0
        End If

        Folder.Checked = True
    End Sub
    '*************************************
    '* Sub Name: DoDrawing
    '* Parameters: sLog (In/Out) String Holding Error and Log Info
    '*             sSaveFile (In/Out) String holding FileName of drawing To Save
    '* Return Value:
    '* Description: Converts the Active Drawing and Saves it as a DWG
    '*************************************

    Private Sub DoDrawing(ByRef sLog As String, ByRef sSaveFile As String)
        Dim sFile, sMsg, sText As String
        Dim dPresetSize, dNewSize As Double
        If sLog <> "" Then sLog = sLog & vbCr & vbCr
        sLog = sLog & "Converting File: [" & ThisDrawing.Name & "] on " & Format(Now, "dd/MM/yyyy") & " at " & Format(Now, "HH:mm:ss")
        'Create the Mapped Layers
        sMsg = CreateLayers(True)
        If sMsg <> "" Then sLog = sLog & vbCr & "Layer Creation Errors as Follows:" & vbCrLf & sMsg
        'Make Text Style
        MakeTextStyle(ThisDrawing, "SIMPLEX", "simplex.shx", 0, 1)
        'Fix All the Lines, Fix All The Text, and Get the Scale
        'First See if A Plot Scale is Available
        dPresetSize = 1
        dNewSize = dPresetSize
        ' This must run after CreateLayers and MakeTextStyle, because it moves entities onto the
        ' mapped layers and sets the new text style. dNewSize stays 1 when no text starts with the
        ' code.
        sText = PDMStoRALVIZO("NHWLPLOTSCALE:", dNewSize)
        If dPresetSize <> dNewSize Then sLog = sLog & vbCr & "Set PlotScale to " & dNewSize
        If sText <> "" Then sLog = sLog & vbCr & sText
        ThisDrawing.SetVariable("DIMSCALE", dNewSize)
        ' The linetype scale is five times the plot scale, so a scale of 10 gives LTSCALE 50.
        ThisDrawing.SetVariable("LTSCALE", dNewSize * 5)
        ' The empty string is the Enter that ends object selection. Everything is scaled about the
        ' origin.
        ThisDrawing.SendCommand("(command ""scale"" ""all"" """" ""0,0"" " & dNewSize & ")" & vbCr)
        ' Purging after the move removes the PDMS layers that are now empty.
        ThisDrawing.PurgeAll()
        CObj(ThisDrawing).ZoomExtents()
        sLog = sLog & vbCrLf & vbTab & "Scaled Drawing Entites by:" & dNewSize & vbCrLf
        'Get Save File Name
        If sSaveFile = "" Then
            sFile = UCase(ThisDrawing.FullName)
            ' The name is upper-cased so the match ignores case. Only DXF names get a save name;
            ' any other file is closed without saving.
            If sFile Like "*.DXF" Then
                ' Removes ".dxf", so "C:\dxfs\A.dxf" becomes "C:\dxfs\A.dwg".
                sSaveFile = Mid(ThisDrawing.FullName, 1, Len(ThisDrawing.FullName) - 4) & ".dwg"
            End If
        End If
        If sSaveFile <> "" Then
            Try
                ThisDrawing.SaveAs(sSaveFile, AcSaveAsType.ac2010_dwg)
                sLog = sLog & vbTab & "Saved File as [" & sSaveFile & "]" & vbCrLf
            Catch ex As Exception
                sLog = sLog & vbTab & "Unable to Save File [" & sSaveFile & "] Because of " & ex.Message & vbCr
            End Try
        End If

        'And End Log
        sLog = sLog & "** End of Log for [" & ThisDrawing.FullName & "] **"
        ' Changes are discarded on close, so if SaveAs failed the converted drawing is lost.
        ThisDrawing.Close(False)
    End Sub
    '*************************************
    '* Function Name: CreateLayers
    '* Parameters: bCode ByRef Indicateing if No Errors 
    '* Return Value: Error Messages (Empty if None)
    '* Description: Creates RALVIZO Layers in Drawing
    '*************************************
    Private Function CreateLayers(ByRef bCode As Boolean) As String
        Dim oLay As AcadLayer
        Dim sName, sLT As String
        Dim vSplit() As String
        Dim iColor As Short
        Dim sErrors As String = ""

        For i As Short = 1 To Me.colNHWLPDMSLayers.Count
            vSplit = Me.colNHWLPDMSLayers(i)
            sName = vSplit(1)
            If IsNumeric(vSplit(2)) Then iColor = CShort(vSplit(2)) Else iColor = -1
            ' A colour that is not a number, or is outside 0 to 255, is logged and replaced by 3.
            If iColor < 0 Or iColor > 255 Then
                sErrors = sErrors & "Layer """ & sName & """ Has Bad Color Number (" & vSplit(2) & ")!" & vbCrLf
                iColor = 3
            End If
            sLT = vSplit(3)
            Try
                ' Item throws when the layer is absent, so it is created.
                oLay = ThisDrawing.Layers.Item(sName)
            Catch ex As Exception
                oLay = ThisDrawing.Layers.Add(sName)
            End Try
            oLay.Color = iColor
            Try
                oLay.Linetype = sLT
            Catch ex As Exception
                Try
                    ' A linetype not yet in the drawing is loaded from acad.lin. If that fails,
                    ' the layer falls back to CONTINUOUS.
                    ThisDrawing.Linetypes.Load(sLT, "acad.lin")
                    oLay.Linetype = sLT
                Catch ex2 As Exception
                    iColor = 3
                    oLay.Linetype = "CONTINUOUS"
                End Try
            End Try
        Next
        Return sErrors
    End Function
    '*************************************
    '* Function Name: PDMStoRALVIZO(sScaleTextCode, dScaleFactor)
    '* Parameters: Text Code Marking the Plot Scale (string), Scale Factor Found (In/Out)
    '* Return Value: Log of Unknown Layers and Processed Entities
    '* Description: Moves all Entities from their PDMS Layer to the
    '*    Mapped Layer and Reads the Plot Scale from the Drawing Text
    '*************************************
    Private Function PDMStoRALVIZO(ByRef sScaleTextCode As String, ByRef dScaleFactor As Double) As String
        Dim oText As AcadText
        Dim sLayer As String
        Dim oSS As AcadSelectionSet
        Dim oEntity As AcadEntity
        Dim iLay As Short
        Dim vLayer, vItem As Object
        Dim colLay As New Collection
        Dim bMatch As Boolean
        Dim sMsg As String = ""
        Debug.Print(sScaleTextCode)
        Try
            ' Add fails when a selection set with this name already exists, so any leftover one is
            ' deleted first.
            ThisDrawing.SelectionSets.Item("RALVIZO_PDMS_CONVERT").Delete()
        Catch
        End Try
        oSS = ThisDrawing.SelectionSets.Add("RALVIZO_PDMS_CONVERT")
        oSS.Select(AcSelect.acSelectionSetAll)
        For Each oEntity In oSS

            sLayer = oEntity.Layer

            Try
                ' A layer missing from the map throws here. The entity then keeps its own layer
                ' name and is counted as unknown.
                vLayer = colNHWLPDMSLayers(sLayer)
                sLayer = vLayer(1)
            Catch ex As Exception
                bMatch = False
                'PDMS Layer not in Mapping Collection, but that OK, it may be an x Ref
                'just change it to the PDMS Layer Name
                For iLay = 1 To colLay.Count
                    'See if the PDMS twin is in Collection
                    vItem = colLay(iLay)
                    'See if PDMS Twin is Present
                    If sLayer = vItem(0) Then
                        'Inrement the count by 1 because you only need to alter entity once
                        vItem(1) = vItem(1) + 1
                        ' The count lives in the array already held in vItem. The entry is removed
                        ' and added again below under the same key.
                        colLay.Remove(sLayer)
                        bMatch = True
                        Exit For
                    End If
                Next iLay
                If bMatch = False Then
                    'Item is not in collection, so create it
                    vItem = New Object(1) {}
                    vItem(0) = sLayer
                    vItem(1) = 1
                End If
                'Add to the Pdms collection for later output
                colLay.Add(vItem, sLayer)
            End Try

            oEntity.Layer = sLayer
            'Make Sure the linetype is forced to ByLayer
            oEntity.Linetype = "ByLayer"
            If TypeOf oEntity Is AcadText Then

                oText = oEntity
                oText.StyleName = "Simplex"
                oText.ScaleFactor = 0.7
                sLayer = oText.TextString
                If sLayer Like sScaleTextCode & "*" Then
                    Debug.Print(sLayer)
                    'Get Scale Factor
                    dScaleFactor = CDbl(Mid(sLayer, Len(sScaleTextCode) + 1)) / 25.4

                End If

            ElseIf TypeOf oEntity Is AcadLWPolyline Or TypeOf oEntity Is AcadPolyline Then
                'If No Width had been Defined Make it Zero (Best for plotting)
                CObj(oEntity).ConstantWidth = 0
            End If
        Next oEntity

        'Now If ColLay has Entries Report and Delete Them
        If colLay.Count > 0 Then
            For iLay = 1 To colLay.Count
                ' Always takes the first item and removes it. The For bound is fixed at the start,
                ' so the loop drains the whole collection.
                vItem = colLay.Item(1)
                sMsg = sMsg & vbTab & "Found " & vItem(1) & " Entities on Unkown PDMS Layer """ & vItem(0) & """" & vbCrLf
                colLay.Remove(1)
            Next
        End If

        sMsg = sMsg & vbCr & vbTab & "Processed (" & oSS.Count & ") Entities"

        Return sMsg

    End Function
    '*************************************
    '* Sub Name: MakeTextStyle(Doc, sTSName, sTfont, dH, dtw)
    '* Parameters: Autocad Drawing, Text Style Name, Text Font, Text Height, Text Width Factor
    '* Return Value:
    '* Description: Creates the Text Style if Missing and Sets its Font and Size
    '*************************************
    Sub MakeTextStyle(ByRef aDoc As AcadDocument, ByRef sTSName As String, ByRef sTFont As String, ByRef dH As Double, ByRef dTW As Double)
        Dim aTS As AcadTextStyle
        ' Item throws for a missing style, which jumps to None to create it.
        On Error GoTo None
        aTS = aDoc.TextStyles.Item(sTSName)
        GoTo SetFont
None:
        aTS = aDoc.TextStyles.Add(sTSName)
        Err.Clear()
        Resume SetFont
SetFont:
        On Error GoTo 0
        aTS.fontFile = sTFont
        ' A height of 0 leaves the text height free to set for each text.
        aTS.Height = dH
        aTS.Width = dTW


    End Sub

    Private Sub butFile_Click(sender As System.Object, e As System.EventArgs) Handles butFile.Click

        FileBrowser.ShowDialog()
        lblFileName.Text = FileBrowser.FileName

    End Sub


    Private Sub butConvert_Click(sender As System.Object, e As System.EventArgs) Handles butConvert.Click
        Dim sFolder As String
        Dim strErrors As String = ""
        Dim strFile As String
        'See if a mapping file selected
        If lstMappingFiles.SelectedIndex > -1 Then
            If LoadMap() = False Then Exit Sub
        Else
            MsgBox("You Must Have at Least 1 PDMSLayerMap File!")
            Exit Sub
        End If

        ' The form stays hidden while AutoCAD works and is shown again on every exit path; a started
        ' AutoCAD is quit first.
        Me.Hide()
        StartAutoCADSession()
        If AcadApp Is Nothing Then
            MsgBox("DXFtoDWG Unable to Launch AutoCad!")
            Me.Show()
            Exit Sub
        End If


        'DO Drawing
        sFolder = lblsfolder.Text & "\"
        If CDwg.Checked Then
            'Single Drawing
            Try
                AcadApp.Documents.Open(lblFileName.Text, True)
            Catch ex As Exception
                MsgBox("Unable to Open File '" & lblFileName.Text & "'!", , "DXFtoDWG Error")
                AcadApp.Quit()
                Me.Show()
                Exit Sub
            End Try
            DoDrawing(strErrors, "")
        Else
            'Is Folder Present
            If Dir(lblsfolder.Text, vbDirectory) = "" Then
                MsgBox("Invalid Source Folder Selected!", , "DXFtoDWG Batch Error")
                AcadApp.Quit()
                Me.Show()
                Exit Sub
            End If
            'Folder Selection
            strFile = Dir(sFolder & "*.dxf")
            Do Until strFile = vbNullString
                ' Dir() continues the listing from the last Dir call with a pattern, so no other
                ' Dir call may run inside this loop.
                AcadApp.Documents.Open(sFolder & strFile, True)
                DoDrawing(strErrors, "")
                strFile = Dir()
            Loop
        End If
        AcadApp.Quit()
        MsgBox(strErrors)
        Me.Show()

    End Sub
End Class
