Imports Teigha.DatabaseServices

''' <summary>The job "Export block-attributes to Excel", run behind its licence check.</summary>
Public Class ExcelExportTests

    ''' <summary>
    ''' Selection_Type is compared with this exact text. The other choice used below, the complete
    ''' drawing, also covers the layouts.
    ''' </summary>
    Private Const ModelOnly As String = "automatic, Modelspace only"

    ''' <summary>A drawing saved as Plan.dwg in a new folder, with the block ROOM (NAME, AREA).</summary>
    Friend Shared Function SavedPlan(Optional name As String = "Plan") As Document
        ' The drawing is saved first, so doc.Database.Filename names the .dwg whose folder Beside
        ' uses. name lets a second drawing, such as the xref "Ground", have a file of its own in
        ' its own folder.
        Dim doc As Document = NewDocument()
        doc.Database.SaveAs(Path.Combine(NewFolder(), name & ".dwg"))
        AddBlockDef(doc.Database, "ROOM", "NAME", "AREA")
        Return doc
    End Function

    Friend Shared Function Room(db As Database, x As Double, name As String, area As String, Optional layer As String = "0",
                                Optional space As String = BlockTableRecord.ModelSpace) As ObjectId
        ' Every ROOM sits at (x, 2, 0), so x tells the rows apart: Room(db, 7, ...) is exported
        ' with _EntPosX 7.0 and _EntPosY 2.0.
        Return InsertBlock(db, "ROOM", New Point3d(x, 2, 0), layer, New Dictionary(Of String, String) From {{"NAME", name}, {"AREA", area}}, space:=space)
    End Function

    ''' <summary>The path of a file beside the drawing.</summary>
    Friend Shared Function Beside(doc As Document, ParamArray names As String()) As String
        ' Joins the drawing's folder with the given parts, so Beside(doc, "missing", "x.xlsx")
        ' names a file in a subfolder that does not exist.
        Return Path.Combine({Path.GetDirectoryName(doc.Database.Filename)}.Concat(names).ToArray())
    End Function

    Friend Shared Function Hnd(id As ObjectId) As String
        ' VB's Hex gives upper-case digits without padding, e.g. handle 42 gives "&h2A", the form
        ' expected in the _EntHandle column.
        Return "&h" & Hex(id.Handle.Value)
    End Function

    ''' <summary>The used cells of the first sheet, row by row.</summary>
    Friend Shared Function Cells(file As String) As List(Of Object())
        Using p As New ExcelPackage(New FileInfo(file))
            Dim ws As ExcelWorksheet = p.Workbook.Worksheets(1)
            Dim rows As New List(Of Object())
            ' Dimension is the used range, so every row is padded to the last used column, with
            ' Nothing for empty cells. For a sheet with no cells Dimension is Nothing and this
            ' loop throws.
            For r As Integer = 1 To ws.Dimension.End.Row
                rows.Add(Enumerable.Range(1, ws.Dimension.End.Column).Select(Function(c) ws.Cells(r, c).Value).ToArray())
            Next
            Return rows
        End Using
    End Function

    ''' <summary>Runs the export and returns what it wrote to the command line.</summary>
    Friend Shared Function Export(m As AcScriptObjects_ExcelExport, doc As Document, ByRef ok As Boolean) As String
        Dim saved As TextWriter = Console.Out, out As New StringWriter()
        ' Swaps the console writer to catch the command-line text. The Finally restores the old
        ' writer even when exportToExcel throws. Callers that pass Nothing for ok discard the
        ' result.
        Console.SetOut(out)
        Try
            ok = m.exportToExcel(doc)
        Finally
            Console.SetOut(saved)
        End Try
        Return out.ToString()
    End Function

    <Fact>
    Public Sub ExportWritesOneRowPerAttributedBlockOfModelSpace()
        Dim doc As Document = SavedPlan()
        Dim db As Database = doc.Database
        AddBlockDef(db, "MARK")
        ' MARK has no attributes. The four rows expected below are the header and the three rooms,
        ' so this block is not exported.
        InsertBlock(db, "MARK", New Point3d(9, 9, 0))
        Dim ids As ObjectId() = {Room(db, 1, "Kitchen", "12.5", "ROOMS"), Room(db, 4, "Bath", "4"), Room(db, 7, "2A", "")}
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            ' A quarter turn in radians, which the export must show as 90.0 in _EntRot90.
            CType(tr.GetObject(ids(1), OpenMode.ForWrite), BlockReference).Rotation = Math.PI / 2
            tr.Commit()
        End Using
        Dim file As String = Beside(doc, "rooms.xlsx")
        Dim ok As Boolean
        Dim cmd As String = Export(New AcScriptObjects_ExcelExport With {.Selection_Type = ModelOnly, .DestFileName = file}, doc, ok)

        Assert.True(ok)
        Assert.Contains("Export-file created successfully: '" & file & "'.", cmd)
        Using p As New ExcelPackage(New FileInfo(file))
            Assert.Equal("Table1", p.Workbook.Worksheets(1).Name)
        End Using
        Dim rows As List(Of Object()) = Cells(file)
        ' After the three identifying columns come the attribute tags in alphabetical order, AREA
        ' before NAME although ROOM defines NAME first. Then come layer, block name, position,
        ' scale and rotation.
        Assert.Equal(New Object() {"_EntHandle", "_EntFileName", "_RefFileName", "AREA", "NAME", "_EntLayer", "_EntBlockname",
                                   "_EntPosX", "_EntPosY", "_EntPosZ", "_EntScaleX", "_EntScaleY", "_EntScaleZ", "_EntRot90"}, rows(0))
        Assert.Equal(4, rows.Count)
        ' "12.5" is written as the number 12.5, while "2A" below stays text. _RefFileName stays
        ' empty for blocks of the drawing itself.
        Assert.Equal(New Object() {Hnd(ids(0)), db.Filename, Nothing, 12.5, "Kitchen", "ROOMS", "ROOM", 1.0, 2.0, 0.0, 1.0, 1.0, 1.0, 0.0}, rows(1))
        ' Index 3 is AREA, 4 NAME, 5 _EntLayer and 13 _EntRot90, so Bath's "4" must become 4.0 and
        ' its rotation 90.0.
        Assert.Equal(New Object() {4.0, "Bath", 0.0, 90.0}, {rows(2)(3), rows(2)(4), rows(2)(5), rows(2)(13)})
        Assert.Equal(New Object() {"2A", 7.0}, {rows(3)(4), rows(3)(7)})
    End Sub

    <Fact>
    Public Sub ThousandsSeparatorOfAnEnglishCultureIsNoDecimalPoint()
        Dim saved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Under en-US the comma in "1,000" is a thousands separator, so the value must come out as
        ' 1000.0, not 1.0. The Finally gives the thread its old culture back for the other tests.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            Dim doc As Document = SavedPlan()
            Room(doc.Database, 1, "Hall", "1,000")
            Export(New AcScriptObjects_ExcelExport With {.Selection_Type = ModelOnly, .DestFileName = Beside(doc, "hall.xlsx")}, doc, Nothing)
            Assert.Equal(1000.0, Cells(Beside(doc, "hall.xlsx"))(1)(3))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub BlockNameAndLayerFiltersChooseThePickedBlocks()
        Dim doc As Document = SavedPlan()
        Dim db As Database = doc.Database
        AddBlockDef(db, "DOOR_1", "NAME")
        AddBlockDef(db, "WINDOW", "NAME")
        Room(db, 1, "R1", "1", "A1")
        Room(db, 2, "R2", "2", "B1")
        InsertBlock(db, "DOOR_1", New Point3d(3, 0, 0), "A2", New Dictionary(Of String, String) From {{"NAME", "D1"}})
        InsertBlock(db, "WINDOW", New Point3d(4, 0, 0), "A2", New Dictionary(Of String, String) From {{"NAME", "W1"}})
        Dim file As String = Beside(doc, "picked.xlsx")
        ' No Selection_Type is set here. The filters are semicolon lists of patterns that match
        ' regardless of case and of the space after the semicolon: DOOR_1 and ROOM pass by name
        ' and WINDOW does not. R2 drops out because its layer, B1, fails "A*".
        Dim m As New AcScriptObjects_ExcelExport With {.DestFileName = file, .SelFilterBlockNames = "door*; room", .SelFilterLayerNames = "A*"}

        Dim ok As Boolean
        Export(m, doc, ok)

        Assert.True(ok)
        Assert.Equal({"R1", "D1"}, Cells(file).Skip(1).Select(Function(r) CStr(r(4))))
    End Sub

    <Fact>
    Public Sub LayoutsAreExportedOnlyForTheCompleteDrawing()
        Dim doc As Document = SavedPlan()
        Room(doc.Database, 1, "Model", "1")
        ' The second room is placed in paper space. OrderBy keeps the check from depending on the
        ' order in which the spaces are written.
        Room(doc.Database, 2, "Sheet", "2", space:=BlockTableRecord.PaperSpace)
        Dim modelFile As String = Beside(doc, "model.xlsx"), allFile As String = Beside(doc, "all.xlsx")

        Export(New AcScriptObjects_ExcelExport With {.Selection_Type = ModelOnly, .DestFileName = modelFile}, doc, Nothing)
        Export(New AcScriptObjects_ExcelExport With {.Selection_Type = "automatic, complete drawing (Modelspace and all Layouts)", .DestFileName = allFile}, doc, Nothing)

        Assert.Equal({"Model"}, Cells(modelFile).Skip(1).Select(Function(r) CStr(r(4))))
        Assert.Equal({"Model", "Sheet"}, Cells(allFile).Skip(1).Select(Function(r) CStr(r(4))).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub MatchingBlocksOfAttachedXrefsAreExportedWithTheXrefFileName()
        Dim xref As Document = SavedPlan("Ground")
        Dim xrefRoom As ObjectId = Room(xref.Database, 1, "Hall", "30", "A")
        Room(xref.Database, 2, "Shaft", "1", "X")
        Dim doc As Document = SavedPlan()
        Room(doc.Database, 5, "Office", "20", "A")
        ' The xref's Shaft is on layer X and is filtered out, leaving header, Office and then
        ' Hall. The Hall row must carry the handle from the xref's own database and the xref's
        ' file in _EntFileName, while _RefFileName stays empty.
        doc.Database.AttachXref(xref.Database.Filename, "Ground")
        Application.DocumentManager.MdiActiveDocument = doc
        Dim file As String = Beside(doc, "xref.xlsx")

        Export(New AcScriptObjects_ExcelExport With {.Selection_Type = ModelOnly, .DestFileName = file, .SelFilterLayerNames = "A", .IncludeXRef = True}, doc, Nothing)

        Dim rows As List(Of Object()) = Cells(file)
        Assert.Equal(3, rows.Count)
        Assert.Equal(New Object() {Hnd(xrefRoom), xref.Database.Filename, Nothing, 30.0, "Hall"}, rows(2).Take(5).ToArray())
    End Sub

    <Fact>
    Public Sub TemplateIsCopiedAndOnlyItsColumnsAreFilled()
        Dim doc As Document = SavedPlan()
        Dim id As ObjectId = Room(doc.Database, 1, "Kitchen", "12")
        Dim template As String = Path.Combine(NewFolder(), "form.xlsx")
        Using p As New ExcelPackage(New FileInfo(template))
            Dim ws As ExcelWorksheet = p.Workbook.Worksheets.Add("Form")
            ws.Cells("A1").Value = "Room list"
            ws.Cells("A2").Value = "NAME"
            ws.Cells("B2").Value = "_EntHandle"
            p.Save()
        End Using
        Dim file As String = Beside(doc, "filled.xlsx")

        Export(New AcScriptObjects_ExcelExport With {.Selection_Type = ModelOnly, .TemplateFullName = template, .DestFileName = file, .Row_Header = 2, .Row_Start = 3}, doc, Nothing)

        Dim rows As List(Of Object()) = Cells(file)
        Assert.Equal(New Object() {"Room list", Nothing, Nothing, Nothing}, rows(0))
        ' The export appends _EntFileName and _RefFileName after the template's columns but adds
        ' no AREA column, and the title row keeps its one cell.
        Assert.Equal(New Object() {"NAME", "_EntHandle", "_EntFileName", "_RefFileName"}, rows(1))
        Assert.Equal(New Object() {"Kitchen", Hnd(id), doc.Database.Filename, Nothing}, rows(2))
    End Sub

    <Fact>
    Public Sub DestinationNameAndExistingFileRules()
        Dim doc As Document = SavedPlan()
        Room(doc.Database, 1, "Kitchen", "12")
        ' "<<DrawingName>>" becomes the drawing's name, and the relative name is placed beside the
        ' drawing. The expected result is "Plan_LIST.XLSX", with the suffix in upper case.
        Dim expected As String = Beside(doc, "Plan_LIST.XLSX")
        Dim m As New AcScriptObjects_ExcelExport With {.Selection_Type = ModelOnly, .DestFileName = "<<DrawingName>>_list.xlsx"}
        Dim ok As Boolean

        Assert.Contains("'" & expected & "'", Export(m, doc, ok))
        Assert.True(ok AndAlso File.Exists(expected))

        ' The first run's file now exists and DestFileOverwrite is off. The message names the
        ' resolved path, while the command line shows the name as given.
        Dim cmd As String = Export(m, doc, ok)
        Assert.False(ok)
        Assert.Equal("Destination File already exists ('" & expected & "'). Function cancelled!", TORTERIOMessaging.Messages.Last())
        Assert.Contains("Failed to create file '<<DrawingName>>_list.xlsx'.", cmd)

        m.DestFileOverwrite = True
        Export(m, doc, ok)
        Assert.True(ok)

        m.DestFileName = Beside(doc, "missing", "x.xlsx")
        Export(m, doc, ok)
        Assert.False(ok)
        Assert.StartsWith("Directory for ExportFile does not exist", TORTERIOMessaging.Messages.Last())

        ' DestFileName still points into the missing folder, yet the last message must be the one
        ' about an empty selection.
        m.SelFilterBlockNames = "NONE"
        Export(m, doc, ok)
        Assert.False(ok)
        Assert.Equal("No objects selected/found for export. Function cancelled!", TORTERIOMessaging.Messages.Last())
    End Sub

End Class
