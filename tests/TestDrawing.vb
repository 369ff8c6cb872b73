Imports Teigha.DatabaseServices

' The tests share the host's active document and the message list, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Builds drawings through the host API, as a user would draw them, and reads them back.</summary>
Friend Module TestDrawing

    ''' <summary>A new, empty drawing that is the active document.</summary>
    Function NewDocument() As Document
        Return Application.DocumentManager.Add("")
    End Function

    ''' <summary>A new, empty folder for the files of one test.</summary>
    Function NewFolder() As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "cboxtests", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(path)
        Return path
    End Function

    ''' <summary>Defines a block drawn as a 2 x 2 square around its origin, with one attribute per tag.</summary>
    Function AddBlockDef(db As Database, name As String, ParamArray tags() As String) As ObjectId
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = CType(tr.GetObject(db.BlockTableId, OpenMode.ForWrite), BlockTable)
            Dim def As New BlockTableRecord With {.Name = name}
            bt.Add(def)
            Dim outline As New Polyline With {.Closed = True}
            For Each p As Point2d In {New Point2d(-1, -1), New Point2d(1, -1), New Point2d(1, 1), New Point2d(-1, 1)}
                outline.AddVertexAt(outline.NumberOfVertices, p, 0, 0, 0)
            Next
            def.AppendEntity(outline)
            For Each tag As String In tags
                def.AppendEntity(New AttributeDefinition(Point3d.Origin, "", tag, tag, db.Textstyle))
            Next
            tr.Commit()
            Return def.ObjectId
        End Using
    End Function

    ''' <summary>Inserts the block in the given space (model space by default) with the given attribute texts.</summary>
    Function InsertBlock(db As Database, name As String, position As Point3d, Optional layer As String = "0",
                         Optional values As Dictionary(Of String, String) = Nothing, Optional normal As Vector3d = Nothing,
                         Optional space As String = BlockTableRecord.ModelSpace) As ObjectId
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Dim def As BlockTableRecord = CType(tr.GetObject(bt(name), OpenMode.ForRead), BlockTableRecord)
            Dim target As BlockTableRecord = CType(tr.GetObject(bt(space), OpenMode.ForWrite), BlockTableRecord)
            Dim ref As New BlockReference(position, def.ObjectId) With {.Layer = layer}
            If normal.Length > 0 Then ref.Normal = normal
            target.AppendEntity(ref)
            For Each id As ObjectId In def
                Dim attDef As AttributeDefinition = TryCast(tr.GetObject(id, OpenMode.ForRead), AttributeDefinition)
                If attDef IsNot Nothing Then
                    Dim att As New AttributeReference()
                    att.SetAttributeFromBlock(attDef, ref.BlockTransform)
                    If values IsNot Nothing AndAlso values.ContainsKey(attDef.Tag) Then att.TextString = values(attDef.Tag)
                    ref.AttributeCollection.AppendAttribute(att)
                End If
            Next
            tr.Commit()
            Return ref.ObjectId
        End Using
    End Function

    ''' <summary>The objects of the space (model space by default), opened for read.</summary>
    Function SpaceObjects(db As Database, Optional space As String = BlockTableRecord.ModelSpace) As List(Of DBObject)
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Dim btr As BlockTableRecord = CType(tr.GetObject(bt(space), OpenMode.ForRead), BlockTableRecord)
            Dim objs As List(Of DBObject) = btr.Cast(Of ObjectId).Select(Function(id) tr.GetObject(id, OpenMode.ForRead)).ToList()
            tr.Commit()
            Return objs
        End Using
    End Function

    ''' <summary>The attribute texts of a block reference by tag.</summary>
    Function Attributes(ref As BlockReference) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        Using tr As Transaction = ref.Database.TransactionManager.StartOpenCloseTransaction()
            For Each id As ObjectId In ref.AttributeCollection
                If Not id.IsErased Then
                    Dim att As AttributeReference = CType(tr.GetObject(id, OpenMode.ForRead), AttributeReference)
                    result(att.Tag) = att.TextString
                End If
            Next
            tr.Commit()
        End Using
        Return result
    End Function

    ''' <summary>Every object of every space and every layer as text, to tell whether a drawing changed.</summary>
    Function Dump(db As Database) As String
        Dim sb As New Text.StringBuilder()
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            For Each tableId As ObjectId In {db.BlockTableId, db.LayerTableId}
                For Each recId As ObjectId In CType(tr.GetObject(tableId, OpenMode.ForRead), IEnumerable)
                    Dim rec As DBObject = tr.GetObject(recId, OpenMode.ForRead)
                    sb.AppendLine(rec.GetType().Name & " " & rec.Handle.ToString())
                    If TypeOf rec Is BlockTableRecord Then
                        For Each id As ObjectId In CType(rec, BlockTableRecord)
                            Dim ent As Entity = CType(tr.GetObject(id, OpenMode.ForRead), Entity)
                            sb.AppendLine("  " & ent.GetType().Name & " " & ent.Handle.ToString() & " " & ent.Layer & " " & ent.Color.ToString())
                            If TypeOf ent Is BlockReference Then
                                For Each kv In Attributes(CType(ent, BlockReference))
                                    sb.AppendLine("    " & kv.Key & "=" & kv.Value)
                                Next
                            End If
                        Next
                    End If
                Next
            Next
            tr.Commit()
        End Using
        Return sb.ToString()
    End Function

End Module
