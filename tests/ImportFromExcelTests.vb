Imports System.Windows.Forms
Imports Teigha.DatabaseServices

''' <summary>The two "Excel-Sheet: insert blocks" jobs, run on a drawing and a workbook as a user runs them.</summary>
Public Class ImportFromExcelTests

    ''' <summary>
    ''' Name of the block definition the "insert blocks" jobs look up. Each test that expects
    ''' insertions defines it first with AddBlockDef, and the missing-definition test checks that
    ''' the error message ends with this exact name.
    ''' </summary>
    Private Const Blk As String = "CBoxBlock_CIRCLE_ID"

    ''' <summary>Writes the rows into the first worksheet of a new workbook; Nothing leaves a cell empty.</summary>
    Private Shared Function Workbook(ParamArray rows()() As Object) As String
        ' Each call gets a fresh folder, so workbooks from different tests or calls never share a
        ' path.
        Dim path As String = IO.Path.Combine(NewFolder(), "points.xlsx")
        Using p As New ExcelPackage(New IO.FileInfo(path))
            Dim ws As ExcelWorksheet = p.Workbook.Worksheets.Add("Points")
            ' Array indices are zero-based but worksheet cells start at 1. Row 0 of the array
            ' therefore lands in sheet row 1, which is the header row in the column-header tests
            ' and the first data row in the Job2 column-number tests.
            For r As Integer = 0 To rows.Length - 1
                For c As Integer = 0 To rows(r).Length - 1
                    ' A Nothing entry writes no value at all, which is how the bad-row test
                    ' produces a truly empty X cell rather than a zero.
                    If rows(r)(c) IsNot Nothing Then ws.Cells(r + 1, c + 1).Value = rows(r)(c)
                Next
            Next
            ' Saves to the FileInfo path given to the package, so the returned path points at the
            ' finished file.
            p.Save()
        End Using
        Return path
    End Function

    ''' <summary>
    ''' Block references in model space in the order SpaceObjects enumerates them; the assertions
    ''' compare that order against the order of the Excel rows.
    ''' </summary>
    Private Shared Function Refs(doc As Document) As List(Of BlockReference)
        Return SpaceObjects(doc.Database).OfType(Of BlockReference).ToList()
    End Function

    ''' <summary>
    ''' The message list is shared and only grows across tests, so the count taken before the body
    ''' is what separates this run's messages from earlier ones.
    ''' </summary>
    Private Shared Function NewMessages(body As Action) As List(Of String)
        Dim first As Integer = TORTERIOMessaging.Messages.Count
        body()
        ' Skip(first) returns only what the body appended, assuming the body never removes
        ' messages.
        Return TORTERIOMessaging.Messages.Skip(first).ToList()
    End Function

    ' ---- Excel-Sheet: insert blocks ----

    Private Shared Function Job1(path As String) As AcScriptObjects_CADBLOCK_ImportFromExcel
        ' Only the source path is set, so every other setting keeps its constructor default (the
        ' setter test shows a scale factor of 1.0 and an ID column of 1).
        Return New AcScriptObjects_CADBLOCK_ImportFromExcel With {.SourceFilePath = path}
    End Function

    <Fact>
    Public Sub InsertBlocks_PlacesColouredBlocksWithTheirIDs()
        Dim doc As Document = NewDocument()
        AddBlockDef(doc.Database, Blk, "ID")
        ' A header row plus three points; column 5 holds the rotation in degrees.
        Dim job = Job1(Workbook({"ID", "X", "Y", "Z", "Rot"}, {7, 10, 20, 0, 0}, {8, 30, 40, 5, 90}, {9, 50, 60, 10, 0}))
        ' Z is multiplied by 2 on insertion: row Z values 0, 5 and 10 become heights 0, 10 and 20
        ' in the positions checked below.
        job.ZScaleFactor = 2
        job.RotationAngleColNum = 5

        Assert.True(job.importFromExcel(doc))

        Dim r As List(Of BlockReference) = Refs(doc)
        ' X and Y come straight from columns 2 and 3, and Z is scaled, for example (30, 40, 5)
        ' becomes (30, 40, 10).
        Assert.Equal({"(10,20,0)", "(30,40,10)", "(50,60,20)"}, r.Select(Function(b) b.Position.ToString()))
        ' Every inserted reference goes on this fixed layer, whatever the rows contain.
        Assert.All(r, Sub(b) Assert.Equal("CBoxExcelPnt", b.Layer))
        ' The ID attribute is filled from column 1 and compared as text.
        Assert.Equal({"7", "8", "9"}, r.Select(Function(b) Attributes(b)("ID")))
        ' the rotation column holds degrees, the reference radians
        Assert.Equal({0.0, Math.PI / 2, 0.0}, r.Select(Function(b) b.Rotation))
        ' lowest -> Max Depth Color (255,0,0), highest -> Min Depth Color (255,255,0), blend between
        Assert.Equal({"255,0,0", "255,128,0", "255,255,0"}, r.Select(Function(b) b.Color.ToString()))
    End Sub

    <Fact>
    Public Sub InsertBlocks_ExplodeLeavesColouredPiecesWithoutAttributes()
        Dim doc As Document = NewDocument()
        AddBlockDef(doc.Database, Blk, "ID")
        Dim job = Job1(Workbook({"ID", "X", "Y", "Z"}, {1, 10, 20, 0}))
        ' With Explode set, the references are exploded after insertion, so only the block's own
        ' geometry should remain.
        job.Explode = True

        Assert.True(job.importFromExcel(doc))

        ' Only the square outline from AddBlockDef survives; the attribute definition produces no
        ' piece, and no block reference is left.
        Dim piece As Polyline = Assert.IsType(Of Polyline)(Assert.Single(SpaceObjects(doc.Database)))
        Assert.Equal("255,0,0", piece.Color.ToString())
        ' The outline's first vertex (-1, -1) moved by the insertion point (10, 20) gives (9, 19).
        Assert.Equal(New Point2d(9, 19), piece.GetPoint2dAt(0))
    End Sub

    <Fact>
    Public Sub InsertBlocks_ScaleComesFromTheLastFourCharactersOfTheSizeCell()
        Dim doc As Document = NewDocument()
        AddBlockDef(doc.Database, Blk, "ID")
        ' Column 5 carries the size text. "DN0150" ends in "0150", which gives 150 × 0.01 = 1.5,
        ' while "DN5" has only three characters.
        Dim job = Job1(Workbook({"ID", "X", "Y", "Z", "Size"}, {1, 0, 0, 0, "DN0150"}, {2, 5, 0, 0, "DN5"}))
        job.BlockSizeColNum = 5
        ' The base factor that the size number multiplies.
        job.BlockScaleFactor = 0.01

        Assert.True(job.importFromExcel(doc))

        ' "DN0150" -> 150 x factor; text shorter than four characters keeps the plain factor
        Assert.Equal({1.5, 0.01}, Refs(doc).Select(Function(b) Math.Round(b.ScaleFactors.X, 6)))
    End Sub

    <Fact>
    Public Sub InsertBlocks_MissingBlockDefinitionInsertsNothing()
        Dim doc As Document = NewDocument()
        ' No block definition is added here, so the lookup must fail; this snapshot covers both
        ' blocks and layers.
        Dim before As String = Dump(doc.Database)
        Dim job = Job1(Workbook({"ID", "X", "Y", "Z"}, {1, 0, 0, 0}, {2, 5, 5, 5}))

        Dim msgs = NewMessages(Sub() Assert.False(job.importFromExcel(doc)))

        Assert.Contains("Block could not be found: " & Blk, msgs)
        ' An identical dump also means the target layer was not created.
        Assert.Equal(before, Dump(doc.Database))
    End Sub

    <Fact>
    Public Sub InsertBlocks_BadRowOrRepeatedIdInsertsNothingAndNamesTheRow()
        Dim doc As Document = NewDocument()
        AddBlockDef(doc.Database, Blk, "ID")
        Dim before As String = Dump(doc.Database)

        ' Sheet row 3 is the second data row (the header is row 1) and has no X value. The valid
        ' row 2 above it must not be inserted either.
        Dim emptyX = NewMessages(Sub() Assert.False(Job1(Workbook({"ID", "X", "Y", "Z"}, {1, 0, 0, 0}, {2, Nothing, 5, 5})).importFromExcel(doc)))
        ' ID 1 appears again in sheet row 4, and the duplicate is reported at that row.
        Dim twice = NewMessages(Sub() Assert.False(Job1(Workbook({"ID", "X", "Y", "Z"}, {1, 0, 0, 0}, {2, 1, 1, 1}, {1, 2, 2, 2})).importFromExcel(doc)))

        Assert.StartsWith("Error evaluating points inside Excel-file (Row: 3)", emptyX(0))
        Assert.StartsWith("Error evaluating points inside Excel-file (Row: 4)", twice(0))
        ' Both failed runs leave the drawing exactly as it was before them.
        Assert.Equal(before, Dump(doc.Database))
    End Sub

    <Fact>
    Public Sub InsertBlocks_MissingPathAsksForTheFile()
        Dim doc As Document = NewDocument()
        AddBlockDef(doc.Database, Blk, "ID")
        ' A path in a new, empty folder, so the file cannot exist.
        Dim job = Job1(IO.Path.Combine(NewFolder(), "missing.xlsx"))
        Dim msgs As List(Of String) = Nothing

        ' The job shows one window when the file is missing; CloseIt dismisses it without choosing
        ' a file, and the job then reports the file as undefined.
        Dim shown = Answering(AddressOf CloseIt, Sub() msgs = NewMessages(Sub() Assert.False(job.importFromExcel(doc))))

        Assert.Single(shown)
        Assert.Equal({"Excel-File not defined"}, msgs)
        Assert.Empty(Refs(doc))
    End Sub

    <Fact>
    Public Sub InsertBlocks_SettersRefuseInvalidValuesWithAMessageAndKeepTheOldOnes()
        Dim job As New AcScriptObjects_CADBLOCK_ImportFromExcel()

        ' Each invalid assignment shows a message window; the returned list holds the texts of
        ' those windows in order.
        Dim shown = Answering(AddressOf CloseIt, Sub()
                                                     job.BlockScaleFactor = 0
                                                     job.IDColNum = 0
                                                 End Sub)

        Assert.Equal({"Value for block scalefactor has to be > 0.0", "Value for column number has to be > 0"}, shown)
        ' The rejected values are discarded and the defaults stay in place.
        Assert.Equal(1.0, job.BlockScaleFactor)
        Assert.Equal(1, job.IDColNum)
    End Sub

    ' ---- Excel-Sheet: insert blocks 2 ----

    ''' <summary>Layer in column 1, X Y Z in 2-4, the NAME attribute from column 5.</summary>
    Private Shared Function Job2(path As String) As AcScriptObjects_CADBLOCK_ImportFromExcel2
        ' Column settings are strings: column numbers in this mode, header names when
        ' ColumnHeaders is on. Attributes pairs a column with a tag as "column|tag". Colour
        ' interval 1, from -100 to 100, contains every Z used with this helper, which is why those
        ' tests expect blue.
        Return New AcScriptObjects_CADBLOCK_ImportFromExcel2 With {.SourceFilePath = path, .LayerColumn = "1", .XCoordCol = "2",
            .YCoordCol = "3", .ZCoordCol = "4", .Attributes = "5|NAME", .Col1Start = -100, .Col1End = 100}
    End Function

    ''' <summary>Answers the layer dialog: types the scales given by layer into their cells, notes the listed rows and clicks the button.</summary>
    Private Shared Function Dialog(button As String, listed As List(Of String), Optional scales As Dictionary(Of String, String) = Nothing) As Action(Of Form)
        ' Each grid row holds a layer name in cell 0 and its scale in cell 1.
        Return Sub(f)
                   Dim grid = CType(f.Controls.Find("DGV_Layers", True)(0), DataGridView)
                   For Each row As DataGridViewRow In grid.Rows
                       ' Rows are recorded before any typing, so the list shows the scales the
                       ' dialog offered, and it lists each layer once even when several rows of
                       ' the sheet share it.
                       listed.Add(row.Cells(0).Value & "=" & row.Cells(1).Value)
                       If scales IsNot Nothing AndAlso scales.ContainsKey(row.Cells(0).Value) Then
                           ' A scale is typed by making the cell current, opening its editor and
                           ' setting the editor's text, as a user would.
                           grid.CurrentCell = row.Cells(1)
                           grid.BeginEdit(True)
                           grid.EditingControl.Text = scales(row.Cells(0).Value)
                       End If
                   Next
                   Dim b = CType(f.Controls.Find(button, True)(0), Button)
                   ' Moving focus to the button ends the open cell edit, so the typed scale
                   ' reaches the grid before the click.
                   b.Focus()
                   b.PerformClick()
               End Sub
    End Function

    ''' <summary>
    ''' Three rows with no header; Pipes occurs twice and Valves once, so the dialog should list two
    ''' layers.
    ''' </summary>
    Private Shared ReadOnly TwoLayers As Object()() = {New Object() {"Pipes", 1, 2, 3, "A"}, New Object() {"Valves", 4, 5, 6, "B"}, New Object() {"Pipes", 7, 8, 9, "C"}}

    <Fact>
    Public Sub InsertBlocks2_InsertsPerLayerScaledBlocksAfterStart()
        Dim doc As Document = NewDocument()
        AddBlockDef(doc.Database, Blk, "ID", "NAME")
        Dim job = Job2(Workbook(TwoLayers))
        ' Z values 3, 6 and 9 become heights 6, 12 and 18.
        job.ZScaleFactor = 2
        Dim listed As New List(Of String)

        Answering(Dialog("B_Start", listed, New Dictionary(Of String, String) From {{"Valves", "2.5"}}), Sub() Assert.True(job.importFromExcel(doc)))

        ' Both layers are offered with the default scale 1 before the edit.
        Assert.Equal({"Pipes=1", "Valves=1"}, listed)
        Dim r As List(Of BlockReference) = Refs(doc)
        Assert.Equal({"(1,2,6)", "(4,5,12)", "(7,8,18)"}, r.Select(Function(b) b.Position.ToString()))
        Assert.Equal({"Pipes", "Valves", "Pipes"}, r.Select(Function(b) b.Layer))
        ' Only the Valves row takes the typed scale 2.5; the Pipes rows keep 1.
        Assert.Equal({1.0, 2.5, 1.0}, r.Select(Function(b) b.ScaleFactors.X))
        Assert.Equal({"A", "B", "C"}, r.Select(Function(b) Attributes(b)("NAME")))
        ' Heights 6, 12 and 18 all fall inside colour interval 1, which gives blue.
        Assert.All(r, Sub(b) Assert.Equal("0,0,255", b.Color.ToString()))
    End Sub

    <Fact>
    Public Sub InsertBlocks2_ZColumnMinusOneInsertsAtZeroHeight()
        Dim doc As Document = NewDocument()
        AddBlockDef(doc.Database, Blk, "ID", "TAG")
        Dim job = Job2(Workbook({"Pipes", 1, 2, "A"}, {"Valves", 4, 5, "B"}))
        job.ZCoordCol = "-1"   ' "-1 if no Z-value specified"
        ' With no Z column the attribute moves to column 4, right after Y.
        job.Attributes = "4|TAG"

        Answering(Dialog("B_Start", New List(Of String)), Sub() Assert.True(job.importFromExcel(doc)))

        Dim r As List(Of BlockReference) = Refs(doc)
        ' Every point is inserted at height 0.
        Assert.Equal({"(1,2,0)", "(4,5,0)"}, r.Select(Function(b) b.Position.ToString()))
        Assert.Equal({"Pipes", "Valves"}, r.Select(Function(b) b.Layer))
        Assert.Equal({"A", "B"}, r.Select(Function(b) Attributes(b)("TAG")))
    End Sub

    <Fact>
    Public Sub InsertBlocks2_CancelOrClosingInsertsNothing()
        Dim doc As Document = NewDocument()
        AddBlockDef(doc.Database, Blk, "ID", "NAME")
        Dim before As String = Dump(doc.Database)
        Dim job = Job2(Workbook(TwoLayers))

        ' The dialog is shown once and cancelled.
        Assert.Single(Answering(Dialog("B_Cancel", New List(Of String)), Sub() job.importFromExcel(doc)))
        ' Closing the dialog without pressing a button must have the same effect as cancelling.
        Assert.Single(Answering(AddressOf CloseIt, Sub() job.importFromExcel(doc)))

        Assert.Equal(before, Dump(doc.Database))
    End Sub

    <Fact>
    Public Sub InsertBlocks2_ScaleNotAboveZeroStops()
        Dim doc As Document = NewDocument()
        AddBlockDef(doc.Database, Blk, "ID", "NAME")
        Dim before As String = Dump(doc.Database)
        Dim job = Job2(Workbook(TwoLayers))
        Dim msgs As List(Of String) = Nothing

        ' A scale of "0" for Valves stops the whole run, including the valid Pipes rows.
        Answering(Dialog("B_Start", New List(Of String), New Dictionary(Of String, String) From {{"Valves", "0"}}),
                  Sub() msgs = NewMessages(Sub() Assert.False(job.importFromExcel(doc))))

        Assert.StartsWith("Invalid scale value for Layer 'Valves'", Assert.Single(msgs))
        Assert.Equal(before, Dump(doc.Database))
    End Sub

    <Fact>
    Public Sub InsertBlocks2_HeaderModeFindsColumnsByNameAndChecksSettings()
        Dim doc As Document = NewDocument()
        AddBlockDef(doc.Database, Blk, "ID", "NAME")
        ' The header row lists the columns in a different order from column mode, and the settings
        ' name them in other letter cases ("LAYER", "x", "name"). The match must therefore ignore
        ' case and position.
        Dim job = New AcScriptObjects_CADBLOCK_ImportFromExcel2 With {
            .SourceFilePath = Workbook({"Name", "Z", "Layer", "Y", "X"}, {"N1", 3, "Pipes", 2, 1}),
            .ColumnHeaders = True, .LayerColumn = "LAYER", .XCoordCol = "x", .YCoordCol = "y", .ZCoordCol = "z", .Attributes = "name|NAME"}

        Answering(Dialog("B_Start", New List(Of String)), Sub() Assert.True(job.importFromExcel(doc)))

        Dim b As BlockReference = Assert.Single(Refs(doc))
        ' X, Y and Z are taken from the columns found by name: "X" is the fifth column, "Y" the
        ' fourth and "Z" the second.
        Assert.Equal("(1,2,3)", b.Position.ToString())
        Assert.Equal("Pipes", b.Layer)
        Assert.Equal("N1", Attributes(b)("NAME"))

        ' "label" is not a header, so the attribute column cannot be resolved.
        job.Attributes = "label|NAME"
        Dim msgs As List(Of String) = Nothing
        Answering(Dialog("B_Start", New List(Of String)), Sub() msgs = NewMessages(Sub() Assert.False(job.importFromExcel(doc))))
        Assert.Equal("Column for attribute 'NAME' not valid (label)", msgs(0))

        job.Attributes = "name|NAME"
        ' An unknown X header; the message lists all three coordinate settings.
        job.XCoordCol = "east"
        Answering(Dialog("B_Start", New List(Of String)), Sub() msgs = NewMessages(Sub() Assert.False(job.importFromExcel(doc))))
        Assert.Equal("Coordinate column not found (X: 'east', Y: 'y', Z: 'z')", msgs(0))
        ' Neither failed run added anything; the reference from the first run is still the only
        ' one.
        Assert.Single(Refs(doc))

        job.ColumnHeaders = False
        ' Without header mode, "LAYER" is not a usable column number. This run has no dialog
        ' answer, and the settings check refuses it.
        msgs = NewMessages(Sub() Assert.False(job.importFromExcel(doc)))
        Assert.Equal({"Invalid Settings: " & vbNewLine & "Layer Column Number"}, msgs)
    End Sub

    <Fact>
    Public Sub InsertBlocks2_DecimalCommaScaleIsKeptUnderGermanCulture()
        Dim doc As Document = NewDocument()
        AddBlockDef(doc.Database, Blk, "ID", "NAME")
        Dim job = Job2(Workbook(TwoLayers))
        ' The culture is saved and restored in Finally, because later tests run on the same thread
        ' and parse numbers with it.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' Under de-DE the comma is the decimal separator, so "0,5" must become 0.5 and not 5.
            Answering(Dialog("B_Start", New List(Of String), New Dictionary(Of String, String) From {{"Valves", "0,5"}}), Sub() Assert.True(job.importFromExcel(doc)))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try

        Assert.Equal({1.0, 0.5, 1.0}, Refs(doc).Select(Function(b) b.ScaleFactors.X))
    End Sub

    <Fact>
    Public Sub InsertBlocks2_UnknownTagRollsEverythingBack()
        Dim doc As Document = NewDocument()
        AddBlockDef(doc.Database, Blk, "ID")
        Dim before As String = Dump(doc.Database)
        Dim job = Job2(Workbook(TwoLayers))
        Dim msgs As List(Of String) = Nothing

        Answering(Dialog("B_Start", New List(Of String)), Sub() msgs = NewMessages(Sub() Assert.False(job.importFromExcel(doc))))

        Assert.Equal({"Attribute 'NAME' not found, function canceled"}, msgs)
        ' The rows processed before the missing tag was noticed are rolled back too, leaving the
        ' drawing identical.
        Assert.Equal(before, Dump(doc.Database))
    End Sub

    <Fact>
    Public Sub InsertBlocks2_ColourComesFromTheFirstIntervalHoldingTheScaledZ()
        Dim doc As Document = NewDocument()
        AddBlockDef(doc.Database, Blk, "ID", "NAME")
        ' After scaling by 2, the heights are 7, 15, 35 and 50. The unscaled 7.5 would be blue,
        ' but the scaled 15 gives green, which shows that colours use the scaled Z.
        Dim job = Job2(Workbook({"L", 0, 0, 3.5, "A"}, {"L", 0, 0, 7.5, "B"}, {"L", 0, 0, 17.5, "C"}, {"L", 0, 0, 25, "D"}))
        job.ZScaleFactor = 2
        job.Col1Start = 10 : job.Col1End = 0     ' either order
        job.Col2Start = 5 : job.Col2End = 20     ' overlaps interval 1, which wins
        job.Col3Start = 30 : job.Col3End = 40

        Answering(Dialog("B_Start", New List(Of String)), Sub() Assert.True(job.importFromExcel(doc)))

        ' 7 lies in interval 1 (0 to 10) and in interval 2, and interval 1 wins, giving blue. 15
        ' lies only in interval 2 (green), 35 in interval 3 (red), and 50 in no interval, which
        ' gives black.
        Assert.Equal({"0,0,255", "0,255,0", "255,0,0", "0,0,0"}, Refs(doc).Select(Function(b) b.Color.ToString()))
    End Sub

End Class
