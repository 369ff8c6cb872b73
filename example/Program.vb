Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.CBox
Imports TORTERIO.TORTERIOTools

''' <summary>
''' The start: plays the CAD program and the CBox core that loads this library. It opens a drawing
''' with a small block in it, creates every module, lists it and runs it on the drawing.
''' </summary>
Module Program

    ''' <summary>
    ''' Builds a drawing with one block definition and one reference to it, saves it, then runs each
    ''' module in turn and prints only the messages that module added; the model space count printed
    ''' before and after the loop shows whether any module added or erased objects.
    ''' </summary>
    Sub Main()
        Console.OutputEncoding = Text.Encoding.UTF8
        ' Add also makes the new document the active one, so module messages sent to the active
        ' document's command line go to this drawing.
        Dim doc As Document = Application.DocumentManager.Add("")
        Dim db As Database = doc.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = CType(tr.GetObject(db.BlockTableId, OpenMode.ForWrite), BlockTable)
            ' The definition holds a closed square from (-1,-1) to (1,1) and an attribute
            ' definition tagged ID with empty default text.
            Dim def As New BlockTableRecord With {.Name = "CBoxBlock_CIRCLE_ID"}
            bt.Add(def)
            Dim outline As New Polyline With {.Closed = True}
            For Each p As Point2d In {New Point2d(-1, -1), New Point2d(1, -1), New Point2d(1, 1), New Point2d(-1, 1)}
                outline.AddVertexAt(outline.NumberOfVertices, p, 0, 0, 0)
            Next
            def.AppendEntity(outline)
            def.AppendEntity(New AttributeDefinition(Point3d.Origin, "", "ID", "ID", db.Textstyle))
            Dim ms As BlockTableRecord = CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)
            ' Made directly with New, this reference gets no attribute references; only
            ' TORTERIOAcTools.insertBlockRef copies the ID attribute into a new reference.
            ms.AppendEntity(New BlockReference(New Point3d(10, 20, 0), def.ObjectId))
            ' Without this Commit, leaving the Using block would roll back the block, its entities
            ' and the reference.
            tr.Commit()
        End Using
        db.SaveAs(IO.Path.Combine(IO.Path.GetTempPath(), "CBoxExample.dwg"))
        Console.WriteLine("Drawing: " & db.Filename & " (" & ModelSpaceCount(db) & " object(s) in model space)")

        Dim modules As CBoxBase() = {
            New AcScriptObjects_CADBLOCK_ImportFromExcel(),
            New AcScriptObjects_CADBLOCK_ImportFromExcel2(),
            New AcScriptObjects_CADBLOCKATT_EVLEVIO_XLSX_EntHandleColumnCreate(),
            New AcScriptObjects_CADDIV_EVLEVIO_XLSX_WeightCalc(),
            New AcScriptObjects_ExcelExport(),
            New AcScriptObjects_ExcelReImport()}

        For Each m As CBoxBase In modules
            Console.WriteLine()
            Console.WriteLine("== " & m.AcScriptItemName_DISPLAY & "  [" & m.AcScriptItemGroupName & "]")
            Console.WriteLine(m.AcScriptItemDescription)
            Console.WriteLine("initAssembly: " & m.initAssembly(AppDomain.CurrentDomain.BaseDirectory))
            ' Messages is one shared list that keeps growing across modules, so its count before
            ' the run marks where this module's messages start; with 3 messages already there and
            ' 2 added, Skip(3) prints just the 2 new ones.
            Dim first As Integer = TORTERIOMessaging.Messages.Count
            Dim result As Boolean = m.executeFunction(doc)
            Console.WriteLine()
            Console.WriteLine("executeFunction: " & result)
            For Each msg As String In TORTERIOMessaging.Messages.Skip(first)
                Console.WriteLine("  message: " & msg)
            Next
        Next
        Console.WriteLine()
        Console.WriteLine("Drawing after the run: " & ModelSpaceCount(db) & " object(s) in model space")
    End Sub

    Private Function ModelSpaceCount(db As Database) As Integer
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Return CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord).Cast(Of ObjectId).Count()
        End Using
    End Function

End Module
