Imports Teigha.DatabaseServices

''' <summary>The weight calculation: the room block and the material entities of a drawing become a result sheet of the workbook.</summary>
Public Class WeightCalcTests

    ''' <summary>
    ''' Material layers are named this prefix followed by "Category_Material"; the room block sits
    ''' on the prefix plus "Info".
    ''' </summary>
    Private Const Prefix As String = "LGC_214_Weightcalculation_"
    Private Const RoomBlock As String = "LGC_Weightcalculation_Roomdefinition"
    Private Const MatBlock As String = "LGC_Weightcalculation_Dummy"

    ''' <summary>A workbook with room list, material list and template; resultSheet adds an old result sheet holding "old".</summary>
    Private Shared Function NewWorkbook(Optional resultSheet As String = Nothing) As String
        Dim file As String = IO.Path.Combine(NewFolder(), "weights.xlsx")
        Using pkg As New ExcelPackage(New IO.FileInfo(file))
            Dim rooms As ExcelWorksheet = pkg.Workbook.Worksheets.Add("ROOMLIST")
            ' The header row plus the one room whose number, name, deck and project match the room
            ' block's attributes.
            rooms.Cells("A1").LoadFromArrays({New Object() {"Project", "Deck", "Room no.", "Room name", "m²"}, New Object() {"P-1", "Deck 3", "101", "Galley", 24.5}})
            Dim mats As ExcelWorksheet = pkg.Workbook.Worksheets.Add("Materialreport")
            ' Starting at A2 puts the header in row 2 and the materials from row 3 on, matching
            ' the lookup range $B$3:$G$500. In that range, column 4 counted from B is kg/unit. The
            ' units are M² for area, LM for length and PIECE for count.
            mats.Cells("A2").LoadFromArrays({New Object() {"Category", "Material", "Thickness", "Unit", "kg/unit", "Density", "Comments"},
                                             New Object() {"Steel", "Plate", 0.005, "M²", 39.25, 7850, ""},
                                             New Object() {"Steel", "Profile", 0, "LM", 12, 7850, ""},
                                             New Object() {"Outfit", "Chair", 0, "PIECE", 8, 0, "oak"},
                                             New Object() {"Outfit", "Plate", 0.002, "M²", 5.4, 2700, ""}})
            ' The result sheet carries these template cells: the tests find "Total" in A6 and "kg"
            ' in L7 there.
            Dim tpl As ExcelWorksheet = pkg.Workbook.Worksheets.Add("template")
            tpl.Cells("A1").Value = "Project"
            tpl.Cells("A2").Value = "Date"
            tpl.Cells("A6").Value = "Total"
            tpl.Cells("L7").Value = "kg"
            ' A prefilled cell in row 20 would stretch the sheet's used range, so after an
            ' overwrite a short line list shows the old content is gone.
            If resultSheet IsNot Nothing Then pkg.Workbook.Worksheets.Add(resultSheet).Cells("A20").Value = "old"
            pkg.Save()
        End Using
        Return file
    End Function

    ''' <summary>A drawing with the room block of room 101 Galley and the material block definition.</summary>
    Private Shared Function NewDrawing() As Document
        Dim doc As Document = NewDocument()
        AddBlockDef(doc.Database, RoomBlock, "ROOMNUMBER", "ROOMNAME", "DECK", "PROJECT")
        AddBlockDef(doc.Database, MatBlock)
        ' Exactly one room block, which every run requires.
        AddRoom(doc, "Galley")
        Return doc
    End Function

    Private Shared Sub AddRoom(doc As Document, roomName As String)
        InsertBlock(doc.Database, RoomBlock, Point3d.Origin, Prefix & "Info",
                    New Dictionary(Of String, String) From {{"ROOMNUMBER", "101"}, {"ROOMNAME", roomName}, {"DECK", "Deck 3"}, {"PROJECT", "P-1"}})
    End Sub

    ''' <summary>Draws a polyline through the points in model space, as a user would.</summary>
    Private Shared Sub AddPolyline(doc As Document, layer As String, closed As Boolean, ParamArray xy() As Double)
        Dim db As Database = doc.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Dim ms As BlockTableRecord = CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)
            Dim pl As New Polyline With {.Closed = closed, .Layer = layer}
            ' xy holds x, y pairs, so an odd count would index past the end.
            For i As Integer = 0 To xy.Length - 1 Step 2
                pl.AddVertexAt(pl.NumberOfVertices, New Point2d(xy(i), xy(i + 1)), 0, 0, 0)
            Next
            ms.AppendEntity(pl)
            ' Registers the new polyline with the transaction so the commit keeps it.
            tr.AddNewlyCreatedDBObject(pl, True)
            tr.Commit()
        End Using
    End Sub

    ''' <summary>Runs the work behind the activation check; returns its result and the messages it added.</summary>
    Private Shared Function Run(doc As Document, file As String, Optional overwrite As Boolean = False) As Tuple(Of Boolean, List(Of String))
        Dim before As Integer = TORTERIOMessaging.Messages.Count
        ' Calls the calculation directly, bypassing the activation refusal that executeFunction
        ' gives.
        Dim m As New AcScriptObjects_CADDIV_EVLEVIO_XLSX_WeightCalc With {.XLSFileName = file, .XLSTabResultOverwrite = overwrite}
        Dim ok As Boolean = m.weightCalcToXLSX(doc)
        Return Tuple.Create(ok, TORTERIOMessaging.Messages.Skip(before).ToList())
    End Function

    ''' <summary>Rows 6 on of the sheet: columns A-I as values, J and K as formulas, joined with "|".</summary>
    Private Shared Function Lines(file As String, sheet As String) As List(Of String)
        Using pkg As New ExcelPackage(New IO.FileInfo(file))
            Dim ws As ExcelWorksheet = pkg.Workbook.Worksheets(sheet)
            ' Rows 6 to the last used row: the End.Row − 5 rows starting at 6. Values use the
            ' invariant culture, so lengths read "3.5" on any machine.
            Return Enumerable.Range(6, ws.Dimension.End.Row - 5).Select(
                Function(r) String.Join("|", Enumerable.Range(1, 9).Select(Function(c) Convert.ToString(ws.Cells(r, c).Value, Globalization.CultureInfo.InvariantCulture))) &
                            "|" & ws.Cells(r, 10).Formula & "|" & ws.Cells(r, 11).Formula).ToList()
        End Using
    End Function

    <Fact>
    Public Sub RoomWithTwoCategoriesBecomesAResultSheet()
        Dim doc As Document = NewDrawing()
        ' A closed 1000 × 2000 outline gives an area of 2, so drawing units are read as
        ' millimetres and areas come out in square metres.
        AddPolyline(doc, Prefix & "Steel_Plate", True, 0, 0, 1000, 0, 1000, 2000, 0, 2000)
        ' Open segments of 2000 and 1500 give a length of 3.5.
        AddPolyline(doc, Prefix & "Steel_Profile", False, 0, 0, 2000, 0, 2000, 1500)
        ' Two chair blocks on the same layer count as 2 pieces.
        InsertBlock(doc.Database, MatBlock, New Point3d(10, 10, 0), Prefix & "Outfit_Chair")
        InsertBlock(doc.Database, MatBlock, New Point3d(20, 10, 0), Prefix & "Outfit_Chair")
        Dim file As String = NewWorkbook()

        Dim r = Run(doc, file)

        Assert.True(r.Item1, String.Join(vbLf, r.Item2))
        ' Categories are ordered by name, Outfit before Steel, even though Steel was drawn first.
        ' Each category row sums its material rows, and the Total row adds the category rows.
        ' Quantities land in G (length), H (area) or I (count), and weight is J × quantity.
        Assert.Equal({"Total||||||||||=K7+K9",
                      "||||1|Outfit|||||=SUM(K8:K8)",
                      "P-1|Deck 3|101|Galley|1.1|Chair|||2|=VLOOKUP($F8,Materialreport!$B$3:$G$500,4,0)|=J8*G8+J8*H8+J8*I8",
                      "||||2|Steel|||||=SUM(K10:K11)",
                      "P-1|Deck 3|101|Galley|2.1|Plate||2||=VLOOKUP($F10,Materialreport!$B$3:$G$500,4,0)|=J10*G10+J10*H10+J10*I10",
                      "P-1|Deck 3|101|Galley|2.2|Profile|3.5|||=VLOOKUP($F11,Materialreport!$B$3:$G$500,4,0)|=J11*G11+J11*H11+J11*I11"},
                     Lines(file, "101_Galley"))
        Using pkg As New ExcelPackage(New IO.FileInfo(file))
            Dim ws As ExcelWorksheet = pkg.Workbook.Worksheets("101_Galley")
            Assert.Equal("P-1", ws.Cells("C1").Value)
            ' C2 holds the run date in the format yyyy-MM-dd.
            Assert.Equal(Format(Now, "yyyy-MM-dd"), ws.Cells("C2").Value)
            Assert.Equal("kg", ws.Cells("L7").Value)
            Assert.Equal("Total", ws.Cells("A6").Value)
        End Using
    End Sub

    <Fact>
    Public Sub EqualMaterialsOfACategoryAddUpOnOneLineWhateverTheLayerCase()
        Dim doc As Document = NewDrawing()
        AddPolyline(doc, Prefix & "Steel_Profile", False, 0, 0, 1500, 0)
        ' Profile layers that differ only in case merge: 1500 + 250 mm give 1.75.
        AddPolyline(doc, Prefix & "Steel_PROFILE", False, 0, 0, 0, 250)
        AddPolyline(doc, Prefix & "Steel_Plate", True, 0, 0, 1000, 0, 1000, 1000, 0, 1000)
        ' Plate areas of 1 and 2 give 3; Plate is listed before Profile although Profile was drawn
        ' first.
        AddPolyline(doc, Prefix & "Steel_plate", True, 0, 0, 2000, 0, 2000, 1000, 0, 1000)
        AddPolyline(doc, Prefix & "Outfit_Plate", True, 0, 0, 1000, 0, 1000, 1000, 0, 1000)
        Dim file As String = NewWorkbook()

        Assert.True(Run(doc, file).Item1)

        ' A material of the same name in another category keeps a line of its own.
        Assert.Equal({"1|Outfit|||", "1.1|Plate||1|", "2|Steel|||", "2.1|Plate||3|", "2.2|Profile|1.75||"},
                     Lines(file, "101_Galley").Skip(1).Select(Function(l) String.Join("|", l.Split("|"c).Skip(4).Take(5))))
    End Sub

    <Fact>
    Public Sub ExistingResultSheetStopsTheRunUnlessOverwriteIsOn()
        Dim doc As Document = NewDrawing()
        AddPolyline(doc, Prefix & "Steel_Profile", False, 0, 0, 2000, 0)
        ' The existing sheet differs from "101_Galley" only in case, and it still counts as the
        ' destination sheet.
        Dim file As String = NewWorkbook("101_galley")
        ' A byte copy shows the refused run wrote nothing at all, not even an unchanged save.
        Dim before As Byte() = IO.File.ReadAllBytes(file)

        Dim r = Run(doc, file)
        Assert.False(r.Item1)
        Assert.Equal("XLSX-destination sheet already exists, function cancelled.", r.Item2.Last())
        Assert.Equal(before, IO.File.ReadAllBytes(file))

        Assert.True(Run(doc, file, overwrite:=True).Item1)
        Dim ls As List(Of String) = Lines(file, "101_Galley")
        ' Total, the Steel category row and the one profile; the old row-20 content no longer
        ' extends the sheet.
        Assert.Equal(3, ls.Count)
        Assert.StartsWith("P-1|Deck 3|101|Galley|1.1|Profile|2|", ls(2))
    End Sub

    <Fact>
    Public Sub SecondRoomBlockStopsTheRunAndWritesNothing()
        Dim doc As Document = NewDrawing()
        ' A second room block makes the room ambiguous.
        AddRoom(doc, "Mess")
        AddPolyline(doc, Prefix & "Steel_Profile", False, 0, 0, 2000, 0)
        Dim file As String = NewWorkbook()
        Dim before As Byte() = IO.File.ReadAllBytes(file)

        Dim r = Run(doc, file)

        Assert.False(r.Item1)
        ' The refusal is the only message, so the check comes before any material is reported.
        Assert.Equal({"More than one room block found (not allowed), function cancelled."}, r.Item2)
        Assert.Equal(before, IO.File.ReadAllBytes(file))
    End Sub

    <Fact>
    Public Sub UnknownMaterialIsReportedByHandleAndLeftOut()
        Dim doc As Document = NewDrawing()
        AddPolyline(doc, Prefix & "Steel_Profile", False, 0, 0, 2000, 0)
        AddPolyline(doc, Prefix & "Steel_Beam", False, 0, 0, 1000, 0)
        ' The handle is read back so the expected message can carry it in the same hexadecimal
        ' form.
        Dim beam As Entity = SpaceObjects(doc.Database).OfType(Of Entity).Single(Function(e) e.Layer.EndsWith("Beam"))
        Dim file As String = NewWorkbook()

        Dim r = Run(doc, file)

        ' An unknown material does not fail the run; it is reported twice and skipped.
        Assert.True(r.Item1)
        Assert.Equal({"Material for Steel / Beam in XLSX not defined.",
                      "No valid category or material defined by layer name (Handle: &h" & Hex(beam.Handle.Value) & ")."}, r.Item2)
        ' Only one category remains, so the Total row refers to K7 alone.
        Assert.Equal({"Total||||||||||=K7",
                      "||||1|Steel|||||=SUM(K8:K8)",
                      "P-1|Deck 3|101|Galley|1.1|Profile|2|||=VLOOKUP($F8,Materialreport!$B$3:$G$500,4,0)|=J8*G8+J8*H8+J8*I8"},
                     Lines(file, "101_Galley"))
    End Sub

End Class
