Imports Teigha.DatabaseServices
Imports Tests.ExcelExportTests

''' <summary>The job "Reimport block-attributes from Excel", run behind its licence check.</summary>
Public Class ExcelReImportTests

    ''' <summary>
    ''' The trailing comma lets Ident &amp; "NAME" split into four header names.
    ''' </summary>
    Private Const Ident As String = "_EntHandle,_EntFileName,_RefFileName,"

    ''' <summary>A workbook in the export's layout: header row 1, data from row 2.</summary>
    Private Shared Function Sheet(headers As String, ParamArray rows As Object()()) As String
        ' Header names come from splitting on commas. Each row needs a value for every header,
        ' since rows(r)(c) is read for each column, and any extra values are ignored. The sheet is
        ' "Table1" with its header in row 1, like the export's output.
        Dim header As String() = headers.Split(","c), file As String = Path.Combine(NewFolder(), "edited.xlsx")
        Using p As New ExcelPackage(New FileInfo(file))
            Dim ws As ExcelWorksheet = p.Workbook.Worksheets.Add("Table1")
            For c As Integer = 0 To header.Length - 1
                ws.Cells(1, c + 1).Value = header(c)
                For r As Integer = 0 To rows.Length - 1
                    ws.Cells(r + 2, c + 1).Value = rows(r)(c)
                Next
            Next
            p.Save()
        End Using
        Return file
    End Function

    Private Shared Function Ref(id As ObjectId) As BlockReference
        ' Searches the space objects of the id's own database, so it also finds blocks of an xref
        ' drawing such as the hall. First throws when nothing matches.
        Return CType(SpaceObjects(id.Database).First(Function(o) o.ObjectId = id), BlockReference)
    End Function

    <Fact>
    Public Sub EditedExportIsWrittenBackIntoTheAttributes()
        Dim doc As Document = SavedPlan()
        Dim kitchen As ObjectId = Room(doc.Database, 1, "Kitchen", "12")
        Dim bath As ObjectId = Room(doc.Database, 4, "Bath", "4")
        ' Without DestFileName the export writes Plan.XLSX beside the drawing, the file opened
        ' next. The import below, given no SourceFileName, has to read that same file for the
        ' assertions to hold.
        Export(New AcScriptObjects_ExcelExport With {.Selection_Type = "automatic, Modelspace only"}, doc, Nothing)
        Using p As New ExcelPackage(New FileInfo(Beside(doc, "Plan.XLSX")))
            Dim ws As ExcelWorksheet = p.Workbook.Worksheets(1)
            ' In the export's layout column 4 is AREA and column 5 is NAME; row 2 is the kitchen
            ' and row 3 the bath.
            ws.Cells(2, 5).Value = "Lobby"
            ws.Cells(3, 4).Value = 4.5
            p.Save()
        End Using

        Assert.True(New AcScriptObjects_ExcelReImport().importFromExcel(doc))

        Assert.Equal("Lobby|12", String.Join("|", Attributes(Ref(kitchen)).Values))
        Assert.Equal("Bath|4.5", String.Join("|", Attributes(Ref(bath)).Values))
    End Sub

    <Fact>
    Public Sub MissingAttributesAreAddedInvisiblyOnlyWhenAsked()
        Dim doc As Document = SavedPlan()
        Dim id As ObjectId = Room(doc.Database, 3, "Kitchen", "12")
        ' FLOOR is no attribute of ROOM and the sheet has no AREA column, so the first import sets
        ' only NAME, and AREA keeps 12.
        Dim file As String = Sheet(Ident & "NAME,FLOOR", {Hnd(id), doc.Database.Filename, "", "Lobby", "EG"})
        Dim m As New AcScriptObjects_ExcelReImport With {.SourceFileName = file}

        Assert.True(m.importFromExcel(doc))
        Assert.Equal("NAME=Lobby AREA=12", String.Join(" ", Attributes(Ref(id)).Select(Function(kv) kv.Key & "=" & kv.Value)))

        m.AddAttributesAutomatically = True
        Assert.True(m.importFromExcel(doc))
        ' FLOOR is added after NAME and AREA, so it is at index 2. It must be invisible, on layer
        ' 0, 0.01 high and at the block's insertion point (3,2,0).
        Dim floorId As ObjectId = Ref(id).AttributeCollection(2), floor As AttributeReference
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            floor = CType(tr.GetObject(floorId, OpenMode.ForRead), AttributeReference)
            tr.Commit()
        End Using
        Assert.Equal({"FLOOR", "EG", "0"}, {floor.Tag, floor.TextString, floor.Layer})
        Assert.True(floor.Invisible)
        Assert.Equal(0.01, floor.Height)
        Assert.Equal(New Point3d(3, 2, 0), floor.Position)
    End Sub

    <Fact>
    Public Sub RowsOfTheDrawingAndItsXrefUpdateOnlyTheChosenAttributes()
        Dim xref As Document = SavedPlan("Ground")
        Dim hall As ObjectId = Room(xref.Database, 1, "Hall", "30")
        Dim doc As Document = SavedPlan()
        Dim kitchen As ObjectId = Room(doc.Database, 1, "Kitchen", "12")
        doc.Database.AttachXref(xref.Database.Filename, "Ground")
        Application.DocumentManager.MdiActiveDocument = doc
        ' Both rows carry new NAME and AREA values, but with "NAM*" only NAME changes: in the
        ' xref's database for the hall and in the drawing's own for the kitchen.
        Dim file As String = Sheet(Ident & "NAME,AREA", {Hnd(hall), xref.Database.Filename, "", "Foyer", 99}, {Hnd(kitchen), doc.Database.Filename, "", "Lobby", 99})

        Assert.True(New AcScriptObjects_ExcelReImport With {.SourceFileName = file, .AttributeNamesToWorkOn = "NAM*"}.importFromExcel(doc))

        Assert.Equal("Foyer|30", String.Join("|", Attributes(Ref(hall)).Values))
        Assert.Equal("Lobby|12", String.Join("|", Attributes(Ref(kitchen)).Values))
    End Sub

    <Fact>
    Public Sub BlankRowsBetweenTheRowsDoNotEndTheSheet()
        Dim doc As Document = SavedPlan()
        Dim id As ObjectId = Room(doc.Database, 1, "Kitchen", "12")
        ' 22 rows for one block, each followed by a blank row, fill rows 2 to 45. The final
        ' "Room21" shows that the import reads past every blank row and that a later row
        ' overwrites an earlier one.
        Dim file As String = Sheet(Ident & "NAME", Enumerable.Range(0, 22).SelectMany(Function(i) {New Object() {Hnd(id), doc.Database.Filename, "", "Room" & i}, New Object() {"", "", "", ""}}).ToArray())

        Assert.True(New AcScriptObjects_ExcelReImport With {.SourceFileName = file}.importFromExcel(doc))

        Assert.Equal("Room21|12", String.Join("|", Attributes(Ref(id)).Values))
    End Sub

    <Fact>
    Public Sub SheetWithoutAnIdentColumnIsRefused()
        Dim doc As Document = SavedPlan()
        Dim id As ObjectId = Room(doc.Database, 1, "Kitchen", "12")
        Dim before As String = Dump(doc.Database)
        Dim file As String = Sheet("_EntHandle,_EntFileName,NAME", {Hnd(id), doc.Database.Filename, "Lobby"})

        Assert.False(New AcScriptObjects_ExcelReImport With {.SourceFileName = file}.importFromExcel(doc))

        Assert.Equal("XLSX-sheet does not contain attribute '_RefFileName' in header-row. Function cancelled!", TORTERIOMessaging.Messages.Last())
        Assert.Equal(before, Dump(doc.Database))
    End Sub

    <Fact>
    Public Sub BadHandlesAreReportedAndAFailedImportChangesNothing()
        Dim doc As Document = SavedPlan()
        Dim id As ObjectId = Room(doc.Database, 1, "Kitchen", "12")
        ' The handle of ROOM's block definition names a real object that is no block reference,
        ' and "&hFFFF" counts as no valid handle. Each row gets its own message, and the drawing
        ' stays as it was.
        Dim roomDef As ObjectId = CType(SpaceObjects(doc.Database)(0), BlockReference).BlockTableRecord
        Dim before As String = Dump(doc.Database)
        Dim dwg As String = doc.Database.Filename
        Dim file As String = Sheet(Ident & "NAME", {Hnd(roomDef), dwg, "", "X"}, {"&hFFFF", dwg, "", "Y"})

        Assert.False(New AcScriptObjects_ExcelReImport With {.SourceFileName = file}.importFromExcel(doc))
        Assert.Equal({"XLSX-sheet row '2' does not point to a blockreference. Function cancelled!",
                      "XLSX-sheet row '3' does not contain a valid handle. Function cancelled!"}, TORTERIOMessaging.Messages.Skip(TORTERIOMessaging.Messages.Count - 2))
        Assert.Equal(before, Dump(doc.Database))

        ' One good row sits beside an empty handle and "2A7", which lacks the "&h" prefix. Both
        ' bad rows are reported with the same wording as above, yet here the import returns True
        ' and the Lobby row is applied.
        file = Sheet(Ident & "NAME", {Hnd(id), dwg, "", "Lobby"}, {"", dwg, "", "Y"}, {"2A7", dwg, "", "Z"})
        Assert.True(New AcScriptObjects_ExcelReImport With {.SourceFileName = file}.importFromExcel(doc))
        Assert.Equal({"XLSX-sheet row '3' does not contain a valid handle. Function cancelled!",
                      "XLSX-sheet row '4' does not contain a valid handle. Function cancelled!"}, TORTERIOMessaging.Messages.Skip(TORTERIOMessaging.Messages.Count - 2))
        Assert.Equal("Lobby|12", String.Join("|", Attributes(Ref(id)).Values))
    End Sub

End Class
