Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Global.TORTERIO.TORTERIOAcadConn

    ''' <summary>Connection to the CAD program's command line.</summary>
    Public NotInheritable Class TORTERIOAcConn

        Private Sub New()
        End Sub

        ''' <summary>Writes the text to the active document's command line (and to the debug log when asked).</summary>
        Public Shared Sub AcSendMessage(Text As String, LeadingNewLine As Boolean, TrailingNewLine As Boolean, EchoToDebug As Boolean)
            Dim AcadDoc As Document = Application.DocumentManager.MdiActiveDocument
            If AcadDoc IsNot Nothing Then
                AcadDoc.Editor.WriteMessage(If(LeadingNewLine, vbLf, "") & Text & If(TrailingNewLine, vbLf, ""))
            End If
            If EchoToDebug Then Debug.Print(Text)
        End Sub

    End Class

    ''' <summary>Drawing database helpers shared by the CBox modules.</summary>
    Public NotInheritable Class TORTERIOAcTools

        Private Sub New()
        End Sub

        Public Shared Function getModelSpace(TrAct As Transaction, Db As Database, Mode As OpenMode) As BlockTableRecord
            Dim BlkTbl As BlockTable = CType(TrAct.GetObject(Db.BlockTableId, OpenMode.ForRead), BlockTable)
            Return CType(TrAct.GetObject(BlkTbl(BlockTableRecord.ModelSpace), Mode), BlockTableRecord)
        End Function

        ''' <summary>
        ''' Returns the layer's id, creating the layer with the colour index when it does not exist.
        ''' Line weight, transparency, line type and the plot/on flags are host layer settings that
        ''' the stand-in's layers do not hold.
        ''' </summary>
        Public Shared Function createLayer(TrAct As Transaction, Db As Database, LayerName As String, ColorIndex As Short,
                                           Optional LineWeight As Integer = -1, Optional Transparency As Double = 0.0, Optional LineType As String = "",
                                           Optional IsPlottable As Boolean = True, Optional IsOn As Boolean = True, Optional LineWeightScale As Integer = 0) As ObjectId
            Dim LyrTbl As LayerTable = CType(TrAct.GetObject(Db.LayerTableId, OpenMode.ForRead), LayerTable)
            If LyrTbl.Has(LayerName) Then Return LyrTbl(LayerName)
            LyrTbl.UpgradeOpen()
            Dim LyrRec As New LayerTableRecord With {.Name = LayerName, .Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, ColorIndex)}
            Dim LyrId As ObjectId = LyrTbl.Add(LyrRec)
            TrAct.AddNewlyCreatedDBObject(LyrRec, True)
            Return LyrId
        End Function

        ''' <summary>
        ''' Id of the block definition with this name, Null when there is none. Layouts are never
        ''' returned, xrefs only when ExcludeXRefs is False.
        ''' </summary>
        Public Shared Function getBlockDefByBlockName(BlockName As String, IgnoreCase As Boolean, ExcludeXRefs As Boolean, Db As Database, TrAct As Transaction) As ObjectId
            Dim BlkTbl As BlockTable = CType(TrAct.GetObject(Db.BlockTableId, OpenMode.ForRead), BlockTable)
            For Each BtrId As ObjectId In BlkTbl
                Dim Btr As BlockTableRecord = CType(TrAct.GetObject(BtrId, OpenMode.ForRead), BlockTableRecord)
                If Btr.IsLayout OrElse (ExcludeXRefs AndAlso Btr.IsFromExternalReference) Then Continue For
                If String.Compare(Btr.Name, BlockName, IgnoreCase) = 0 Then Return BtrId
            Next
            Return ObjectId.Null
        End Function

        ''' <summary>
        ''' Places a reference to the block definition in the space, with one attribute reference
        ''' per attribute definition (its default text), as an insert in the CAD program does.
        ''' Returns the new reference's id, Null when the definition is not valid.
        ''' </summary>
        Public Shared Function insertBlockRef(BlockDefId As ObjectId, Space As BlockTableRecord, Position As Point3d, Optional Rotation As Double = 0.0,
                                              Optional Scale As Scale3d = Nothing, Optional LayerId As ObjectId = Nothing,
                                              Optional Db As Database = Nothing, Optional TrAct As Transaction = Nothing) As ObjectId
            If Not BlockDefId.IsValid OrElse BlockDefId.IsErased Then Return ObjectId.Null
            If Scale.X = 0 AndAlso Scale.Y = 0 AndAlso Scale.Z = 0 Then Scale = New Scale3d(1)
            Dim BlkDef As BlockTableRecord = CType(TrAct.GetObject(BlockDefId, OpenMode.ForRead), BlockTableRecord)
            Dim BlkRef As New BlockReference(Position, BlockDefId) With {.Rotation = Rotation, .ScaleFactors = Scale}
            If Not LayerId.IsNull Then BlkRef.Layer = CType(TrAct.GetObject(LayerId, OpenMode.ForRead), LayerTableRecord).Name
            If Not Space.IsWriteEnabled Then Space.UpgradeOpen()
            Dim BlkRefId As ObjectId = Space.AppendEntity(BlkRef)
            TrAct.AddNewlyCreatedDBObject(BlkRef, True)
            For Each EntId As ObjectId In BlkDef
                Dim AttDef As AttributeDefinition = TryCast(TrAct.GetObject(EntId, OpenMode.ForRead), AttributeDefinition)
                If AttDef IsNot Nothing Then
                    Dim AttRef As New AttributeReference()
                    AttRef.SetAttributeFromBlock(AttDef, BlkRef.BlockTransform)
                    BlkRef.AttributeCollection.AppendAttribute(AttRef)
                    TrAct.AddNewlyCreatedDBObject(AttRef, True)
                End If
            Next
            Return BlkRefId
        End Function

        ''' <summary>First attribute reference with this tag (ignoring case), Nothing when there is none.</summary>
        Public Shared Function BlockRefGetAttRef(TrAct As Transaction, AttCol As AttributeCollection, Tag As String) As AttributeReference
            For Each AttId As ObjectId In AttCol
                If AttId.IsValid AndAlso Not AttId.IsErased Then
                    Dim AttRef As AttributeReference = CType(TrAct.GetObject(AttId, OpenMode.ForRead), AttributeReference)
                    If AttRef.Tag.ToUpper = Tag.ToUpper Then Return AttRef
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>Text of the attribute with this tag (ignoring case), "" when there is none.</summary>
        Public Shared Function BlockRefGetAttValue(TrAct As Transaction, AttCol As AttributeCollection, Tag As String) As String
            Dim AttRef As AttributeReference = BlockRefGetAttRef(TrAct, AttCol, Tag)
            If AttRef Is Nothing Then Return ""
            Return AttRef.TextString
        End Function

        ''' <summary>
        ''' Sets the text of the attribute with this tag (ignoring case unless CaseSensitive; every
        ''' attribute with the tag when AllWithTag). Returns False when no attribute has the tag.
        ''' </summary>
        Public Shared Function BlockRefSetAttValue(TrAct As Transaction, AttCol As AttributeCollection, Tag As String, Value As String,
                                                   Optional CaseSensitive As Boolean = False, Optional AllWithTag As Boolean = False) As Boolean
            Dim Found As Boolean = False
            For Each AttId As ObjectId In AttCol
                If AttId.IsValid AndAlso Not AttId.IsErased Then
                    Dim AttRef As AttributeReference = CType(TrAct.GetObject(AttId, OpenMode.ForWrite), AttributeReference)
                    If String.Compare(AttRef.Tag, Tag, Not CaseSensitive) = 0 Then
                        AttRef.TextString = Value
                        Found = True
                        If Not AllWithTag Then Exit For
                    End If
                End If
            Next
            Return Found
        End Function

        ''' <summary>
        ''' Block references whose block name and layer match the comma-separated wildcard lists,
        ''' in model space only or in every layout; Nothing when none is found.
        ''' </summary>
        Public Shared Function getSelectionSet_ByBlockNames(AcadEditor As Editor, BlockNames As String, LayerNames As String, ModelSpaceOnly As Boolean) As SelectionSet
            Dim Filter As New List(Of TypedValue) From {
                New TypedValue(DxfCode.Start, "INSERT"),
                New TypedValue(DxfCode.BlockName, BlockNames),
                New TypedValue(DxfCode.LayerName, LayerNames)}
            If ModelSpaceOnly Then Filter.Add(New TypedValue(DxfCode.LayoutName, "Model"))
            Dim SelRes As PromptSelectionResult = AcadEditor.SelectAll(New SelectionFilter(Filter.ToArray))
            If SelRes.Status <> PromptStatus.OK Then Return Nothing
            Return SelRes.Value
        End Function

        ''' <summary>The selected objects, opened for read in the transaction.</summary>
        Public Shared Function SelectionSet_to_DBObjectCollection(SelSet As SelectionSet, TrAct As Transaction) As DBObjectCollection
            Dim ObjCol As New DBObjectCollection
            For Each ObjId As ObjectId In SelSet.GetObjectIds
                ObjCol.Add(TrAct.GetObject(ObjId, OpenMode.ForRead))
            Next
            Return ObjCol
        End Function

        ''' <summary>The object with this handle, opened for read; Nothing when there is none or it is erased.</summary>
        Public Shared Function getObjectByHandle(TrAct As Transaction, Db As Database, HandleValue As Long) As DBObject
            Dim ObjId As ObjectId = ObjectId.Null
            If Db.TryGetObjectId(New Handle(HandleValue), ObjId) AndAlso ObjId.IsValid AndAlso Not ObjId.IsErased Then
                Return TrAct.GetObject(ObjId, OpenMode.ForRead)
            End If
            Return Nothing
        End Function

        ''' <summary>Name of the reference's block; with EffectiveName that of the dynamic block's definition.</summary>
        Public Shared Function getBlockName(TrAct As Transaction, BlkRef As BlockReference, EffectiveName As Boolean) As String
            If EffectiveName AndAlso BlkRef.IsDynamicBlock Then
                Return CType(TrAct.GetObject(BlkRef.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord).Name
            End If
            Return BlkRef.Name
        End Function

        ''' <summary>Moves a text, attribute or block reference to the point.</summary>
        Public Shared Sub setPositionPoint(Ent As Entity, Position As Point3d)
            If TypeOf Ent Is DBText Then
                CType(Ent, DBText).Position = Position
            ElseIf TypeOf Ent Is BlockReference Then
                CType(Ent, BlockReference).Position = Position
            End If
        End Sub

    End Class

End Namespace
