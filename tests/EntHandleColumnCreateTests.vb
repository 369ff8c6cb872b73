Imports Teigha.DatabaseServices

''' <summary>XLSX EntHandleColumnCreate: writes the handle of the block at each row's point and direction into the workbook.</summary>
Public Class EntHandleColumnCreateTests

    ''' <summary>A saved drawing with the block VALVE defined, and the path of a workbook beside it.</summary>
    Private Shared Function SavedDrawing(ByRef xlsx As String) As Document
        ' Saves the drawing before any test inserts blocks, so doc.Database.Filename already holds
        ' the .dwg path that column 29 is compared with. Only the workbook's path is returned
        ' here; the file itself appears when WriteSheet saves it, so every test calls WriteSheet
        ' before the export.
        Dim doc As Document = NewDocument()
        AddBlockDef(doc.Database, "VALVE")
        Dim folder As String = NewFolder()
        doc.Database.SaveAs(Path.Combine(folder, "plant.dwg"))
        xlsx = Path.Combine(folder, "points.xlsx")
        Return doc
    End Function

    ''' <summary>Writes the sheet "Tabelle 1" with the column names in row 2 and one data row from row 3 on per point.</summary>
    Private Shared Sub WriteSheet(xlsx As String, ParamArray rows()() As Object)
        ' Makes a new workbook with one sheet, "Tabelle 1". Row 1 holds a title and row 2 the four
        ' column names. Each element of rows fills one row from row 3 on, with its values stored
        ' as given, so numbers stay numeric and strings stay text.
        Using p As New ExcelPackage(New FileInfo(xlsx))
            Dim ws As ExcelWorksheet = p.Workbook.Worksheets.Add("Tabelle 1")
            ws.Cells(1, 1).Value = "Points"
            For c As Integer = 1 To 4
                ws.Cells(2, c).Value = {"POS_X", "POS_Y", "POS_Z", "RICHTUNG"}(c - 1)
            Next
            For r As Integer = 0 To rows.Length - 1
                For c As Integer = 0 To rows(r).Length - 1
                    ' rows(r) lands on sheet row 3 + r. With three rows given, rows(2) is row 5,
                    ' the row the first test expects to stay empty.
                    ws.Cells(3 + r, 1 + c).Value = rows(r)(c)
                Next
            Next
            p.Save()
        End Using
    End Sub

    ''' <summary>
    ''' Opens the file afresh on each call, so it sees only what the export saved to disk. An empty
    ''' cell reads as Nothing, which the Assert.Null checks rely on.
    ''' </summary>
    Private Shared Function Cell(xlsx As String, row As Integer, col As Integer) As Object
        Using p As New ExcelPackage(New FileInfo(xlsx))
            Return p.Workbook.Worksheets("Tabelle 1").GetValue(row, col)
        End Using
    End Function

    Private Shared Function HexHandle(id As ObjectId) As String
        ' "&h" plus the handle in upper-case hex without padding, e.g. handle 42 gives "&h2A", the
        ' form expected in column 28.
        Return "&h" & id.Handle.Value.ToString("X")
    End Function

    <Fact>
    Public Sub WritesTheHandleAndFileNameOfTheBlockAtEachRowsPointAndDirection()
        Dim xlsx As String = Nothing
        Dim doc As Document = SavedDrawing(xlsx)
        Dim up As ObjectId = InsertBlock(doc.Database, "VALVE", New Point3d(1.5, 2, 0))
        ' up, inserted without a normal, is expected for the "(+Z)" row; west, with its normal
        ' along -X, is expected for the "(-X)" row. No block lies at (5,5,5), so row 5 stays
        ' empty.
        Dim west As ObjectId = InsertBlock(doc.Database, "VALVE", New Point3d(10, 20, 3), normal:=New Vector3d(-1, 0, 0))
        WriteSheet(xlsx, {1.5, 2, 0, "(+Z)"}, {10, 20, 3, "(-X)"}, {5, 5, 5, "(+Z)"})

        Assert.True(New AcScriptObjects_CADBLOCKATT_EVLEVIO_XLSX_EntHandleColumnCreate With {.FilePath = xlsx}.EntHandleToXLSX(doc))

        ' The three new names go into header row 2 at columns 28 to 30 (AB to AD). Only the first
        ' two are checked in the data rows.
        Assert.Equal({"_EntHandle", "_EntFileName", "_RefFileName"}, {Cell(xlsx, 2, 28), Cell(xlsx, 2, 29), Cell(xlsx, 2, 30)})
        Assert.Equal({HexHandle(up), doc.Database.Filename}, {Cell(xlsx, 3, 28), Cell(xlsx, 3, 29)})
        Assert.Equal({HexHandle(west), doc.Database.Filename}, {Cell(xlsx, 4, 28), Cell(xlsx, 4, 29)})
        Assert.Null(Cell(xlsx, 5, 28))
        Assert.Null(Cell(xlsx, 5, 29))
    End Sub

    <Fact>
    Public Sub ThePositionColumnsAreNamedInTheHeaderRowWhenARowLiesBetweenItAndTheData()
        Dim xlsx As String = Nothing
        Dim doc As Document = SavedDrawing(xlsx)
        Dim valve As ObjectId = InsertBlock(doc.Database, "VALVE", New Point3d(1.5, 2, 0))
        ' Row 3 holds units, so the data begin on row 4 and StartRow has to say so. The handle
        ' must then land on row 4.
        WriteSheet(xlsx, {"m", "m", "m", "axis"}, {1.5, 2, 0, "(+Z)"})

        Assert.True(New AcScriptObjects_CADBLOCKATT_EVLEVIO_XLSX_EntHandleColumnCreate With {.FilePath = xlsx, .StartRow = 4}.EntHandleToXLSX(doc))

        Assert.Equal(HexHandle(valve), Cell(xlsx, 4, 28))
    End Sub

    <Fact>
    Public Sub TheDirectionDecidesBetweenTwoBlocksAtOnePoint()
        Dim xlsx As String = Nothing
        Dim doc As Document = SavedDrawing(xlsx)
        Dim north As ObjectId = InsertBlock(doc.Database, "VALVE", New Point3d(4, 4, 1), normal:=New Vector3d(0, 1, 0))
        Dim south As ObjectId = InsertBlock(doc.Database, "VALVE", New Point3d(4, 4, 1), normal:=New Vector3d(0, -1, 0))
        ' Both blocks share (4,4,1) and differ only in normal. The sheet asks for "(-Y)" first, so
        ' row 3 gets south, which was inserted second; the direction picks the block, not the
        ' insertion order. No block there points along +Z, so row 5 stays empty.
        WriteSheet(xlsx, {4, 4, 1, "(-Y)"}, {4, 4, 1, "(+Y)"}, {4, 4, 1, "(+Z)"})

        Assert.True(New AcScriptObjects_CADBLOCKATT_EVLEVIO_XLSX_EntHandleColumnCreate With {.FilePath = xlsx}.EntHandleToXLSX(doc))

        Assert.Equal(HexHandle(south), Cell(xlsx, 3, 28))
        Assert.Equal(HexHandle(north), Cell(xlsx, 4, 28))
        Assert.Null(Cell(xlsx, 5, 28))
    End Sub

    <Fact>
    Public Sub OnlyBlocksOfTheNamedBlocksAndLayersAreMatched()
        Dim xlsx As String = Nothing
        Dim doc As Document = SavedDrawing(xlsx)
        AddBlockDef(doc.Database, "PUMP")
        AddBlockDef(doc.Database, "TANK")
        ' At each point the block that the filter leaves out comes first.
        InsertBlock(doc.Database, "VALVE", New Point3d(1, 1, 0), layer:="0")
        Dim valve As ObjectId = InsertBlock(doc.Database, "VALVE", New Point3d(1, 1, 0), layer:="PIPES")
        InsertBlock(doc.Database, "TANK", New Point3d(2, 2, 0), layer:="PIPES")
        Dim pump As ObjectId = InsertBlock(doc.Database, "PUMP", New Point3d(2, 2, 0), layer:="PIPES")
        WriteSheet(xlsx, {1, 1, 0, "(+Z)"}, {2, 2, 0, "(+Z)"})
        ' BlockName is a semicolon list with wildcards: "VAL*" takes VALVE and "PUMP" the pump.
        ' The TANK is left out by name and the layer-0 VALVE by layer.
        Dim m As New AcScriptObjects_CADBLOCKATT_EVLEVIO_XLSX_EntHandleColumnCreate With {
            .FilePath = xlsx, .BlockName = "VAL*;PUMP", .BlockLayer = "PIPES"}

        Assert.True(m.EntHandleToXLSX(doc))
        Assert.Equal(HexHandle(valve), Cell(xlsx, 3, 28))
        Assert.Equal(HexHandle(pump), Cell(xlsx, 4, 28))

        ' With no block on ELECTRIC the export returns False, and the byte comparison shows the
        ' workbook on disk was not rewritten.
        m.BlockLayer = "ELECTRIC"
        Dim before As Byte() = File.ReadAllBytes(xlsx)
        Assert.False(m.EntHandleToXLSX(doc))
        Assert.Equal("No Blocks Found", TORTERIOMessaging.Messages.Last())
        Assert.Equal(before, File.ReadAllBytes(xlsx))
    End Sub

    <Fact>
    Public Sub AMissingWorksheetIsReportedAndTheWorkbookLeftAsItWas()
        Dim xlsx As String = Nothing
        Dim doc As Document = SavedDrawing(xlsx)
        InsertBlock(doc.Database, "VALVE", New Point3d(1, 1, 0))
        WriteSheet(xlsx, {1, 1, 0, "(+Z)"})
        Dim before As Byte() = File.ReadAllBytes(xlsx)

        ' WriteSheet creates only "Tabelle 1", so "Blatt 2" makes the export fail, and the file's
        ' bytes must match those read before.
        Assert.False(New AcScriptObjects_CADBLOCKATT_EVLEVIO_XLSX_EntHandleColumnCreate With {.FilePath = xlsx, .SheetName = "Blatt 2"}.EntHandleToXLSX(doc))

        Assert.Equal("Worksheet 'Blatt 2' not found.", TORTERIOMessaging.Messages.Last())
        Assert.Equal(before, File.ReadAllBytes(xlsx))
    End Sub

End Class
