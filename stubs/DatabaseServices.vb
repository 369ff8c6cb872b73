' Stand-in for the host CAD program's drawing database API (BricsCAD .NET, namespace
' Teigha.DatabaseServices): an in-memory drawing with handles, block and layer tables, entities and
' transactions that roll back what they opened, added or erased unless they are committed.
Imports System.Reflection
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Enum DxfCode
        [Operator] = -4
        Start = 0
        Text = 1
        BlockName = 2
        LayerName = 8
        LayoutName = 410
    End Enum

    Public Structure Handle
        Public ReadOnly Value As Long

        Public Sub New(value As Long)
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    Public Class RXClass
        Public ReadOnly Property DxfName As String

        Friend Sub New(dxfName As String)
            Me.DxfName = dxfName
        End Sub
    End Class

    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject

        Friend Sub New(obj As DBObject)
            Me.Obj = obj
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId(Nothing)
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property

        ''' <summary>True while the object is resident in its database.</summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.Database IsNot Nothing AndAlso Obj.Database.Contains(Obj)
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.IsErased
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                If Obj Is Nothing Then Return New Handle(0)
                Return Obj.Handle
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                If Obj Is Nothing Then Return Nothing
                Return Obj.Database
            End Get
        End Property

        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return New RXClass(Obj.DxfName)
            End Get
        End Property

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator

        Public Overrides Function Equals(other As Object) As Boolean
            Return TypeOf other Is ObjectId AndAlso CType(other, ObjectId).Obj Is Obj
        End Function

        Public Overrides Function GetHashCode() As Integer
            If Obj Is Nothing Then Return 0
            Return Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Obj)
        End Function

        Public Overrides Function ToString() As String
            Return "(" & Handle.ToString() & ")"
        End Function
    End Structure

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object

        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode)
            Me.Value = value
        End Sub
    End Structure

    Public Class DBObjectCollection
        Inherits ObjectModel.Collection(Of DBObject)
    End Class

    Public Class ObjectIdCollection
        Inherits ObjectModel.Collection(Of ObjectId)

        Public Sub New()
        End Sub

        Public Sub New(ids() As ObjectId)
            For Each id As ObjectId In ids
                Add(id)
            Next
        End Sub
    End Class

    ''' <summary>Base of everything stored in a drawing database.</summary>
    Public MustInherit Class DBObject
        Implements IDisposable

        Friend mDatabase As Database
        Friend mHandle As Long
        Friend mErased As Boolean
        Friend mWriteEnabled As Boolean
        Friend mOwner As DBObject

        Friend MustOverride ReadOnly Property DxfName As String

        Public ReadOnly Property ObjectId As ObjectId
            Get
                If mDatabase Is Nothing Then Return ObjectId.Null
                Return New ObjectId(Me)
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(mHandle)
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return mDatabase
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return mErased
            End Get
        End Property

        ''' <summary>True for a proxy of a custom object whose application is missing; the stand-in has none.</summary>
        Public ReadOnly Property IsAProxy As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return mWriteEnabled
            End Get
        End Property

        Public Sub UpgradeOpen()
            mWriteEnabled = True
        End Sub

        ''' <summary>
        ''' Erase only sets the flag, even on an object opened for read; in BricsCAD erasing an
        ''' object that is not open for write throws eNotOpenForWrite.
        ''' </summary>
        Public Sub [Erase]()
            mErased = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Shared Iterator Function StateFields(t As Type) As IEnumerable(Of FieldInfo)
            While t IsNot Nothing AndAlso t IsNot GetType(Object)
                For Each f As FieldInfo In t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    Yield f
                Next
                t = t.BaseType
            End While
        End Function

        Private Shared Function CopyValue(value As Object) As Object
            If value IsNot Nothing AndAlso value.GetType().IsGenericType AndAlso value.GetType().GetGenericTypeDefinition() Is GetType(List(Of )) Then
                Return Activator.CreateInstance(value.GetType(), value)
            End If
            Return value
        End Function

        ''' <summary>A copy of every field (lists copied), for a transaction to restore on rollback.</summary>
        Friend Function CaptureState() As Dictionary(Of FieldInfo, Object)
            Dim state As New Dictionary(Of FieldInfo, Object)
            For Each f As FieldInfo In StateFields(Me.GetType())
                state(f) = CopyValue(f.GetValue(Me))
            Next
            Return state
        End Function

        Friend Sub RestoreState(state As Dictionary(Of FieldInfo, Object))
            For Each kv As KeyValuePair(Of FieldInfo, Object) In state
                kv.Key.SetValue(Me, CopyValue(kv.Value))
            Next
        End Sub

        ''' <summary>A non-resident copy of this object.</summary>
        Friend Function CloneObject() As DBObject
            Dim c As DBObject = CType(MemberwiseClone(), DBObject)
            For Each f As FieldInfo In StateFields(Me.GetType())
                f.SetValue(c, CopyValue(f.GetValue(Me)))
            Next
            c.mDatabase = Nothing
            c.mHandle = 0
            c.mErased = False
            c.mOwner = Nothing
            Return c
        End Function
    End Class

    Public Class TextStyleTableRecord
        Inherits DBObject
        Public Property Name As String = "Standard"

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "STYLE"
            End Get
        End Property
    End Class

    Public MustInherit Class Entity
        Inherits DBObject

        Private mLayer As String = "0"
        Private mColor As Teigha.Colors.Color = New Teigha.Colors.Color()

        Public Property Layer As String
            Get
                Return mLayer
            End Get
            Set(value As String)
                ' Any name is stored here, even one the drawing's layer table lacks, and without
                ' write access; BricsCAD rejects a layer name the drawing does not have.
                mLayer = value
            End Set
        End Property

        Public Property Color As Teigha.Colors.Color
            Get
                Return mColor
            End Get
            Set(value As Teigha.Colors.Color)
                mColor = value
            End Set
        End Property

        Public MustOverride Sub TransformBy(transform As Matrix3d)
    End Class

    Public MustInherit Class Curve
        Inherits Entity

        Public MustOverride ReadOnly Property EndParam As Double
        Public MustOverride Function GetDistanceAtParameter(value As Double) As Double
        Public MustOverride ReadOnly Property Area As Double
        Public Property Closed As Boolean
    End Class

    ''' <summary>A lightweight polyline of straight segments (bulges are stored but not drawn as arcs).</summary>
    Public Class Polyline
        Inherits Curve

        Private mVertices As New List(Of Point2d)
        Private mElevation As Double

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LWPOLYLINE"
            End Get
        End Property

        Public Property Elevation As Double
            Get
                Return mElevation
            End Get
            Set(value As Double)
                mElevation = value
            End Set
        End Property

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return mVertices.Count
            End Get
        End Property

        ''' <summary>
        ''' This stub drops the bulge and both widths, so every segment stays straight and
        ''' GetDistanceAtParameter and Area work on chords; BricsCAD keeps them and draws a bulged
        ''' segment as an arc.
        ''' </summary>
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            mVertices.Insert(index, pt)
        End Sub

        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return mVertices(index)
        End Function

        Public Overrides ReadOnly Property EndParam As Double
            Get
                If mVertices.Count = 0 Then Return 0
                Return If(Closed, mVertices.Count, mVertices.Count - 1)
            End Get
        End Property

        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            Dim dist As Double = 0
            Dim whole As Integer = CInt(Math.Floor(value))
            For i As Integer = 0 To Math.Min(whole, CInt(EndParam)) - 1
                dist += mVertices(i).GetDistanceTo(mVertices((i + 1) Mod mVertices.Count))
            Next
            If value > whole AndAlso whole < EndParam Then
                dist += (value - whole) * mVertices(whole).GetDistanceTo(mVertices((whole + 1) Mod mVertices.Count))
            End If
            Return dist
        End Function

        ''' <summary>The enclosed area (shoelace formula), taken as if the outline were closed.</summary>
        Public Overrides ReadOnly Property Area As Double
            Get
                Dim sum As Double = 0
                For i As Integer = 0 To mVertices.Count - 1
                    Dim a As Point2d = mVertices(i), b As Point2d = mVertices((i + 1) Mod mVertices.Count)
                    sum += a.X * b.Y - b.X * a.Y
                Next
                Return Math.Abs(sum) / 2
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            For i As Integer = 0 To mVertices.Count - 1
                Dim p As Point3d = New Point3d(mVertices(i).X, mVertices(i).Y, mElevation).TransformBy(transform)
                mVertices(i) = New Point2d(p.X, p.Y)
                If i = 0 Then mElevation = p.Z
            Next
        End Sub
    End Class

    Public Class DBText
        Inherits Entity

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TEXT"
            End Get
        End Property

        Public Property Position As Point3d
        Public Property TextString As String = ""
        Public Property Height As Double = 2.5
        Public Property Rotation As Double
        Public Property TextStyleId As ObjectId

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
            Dim x As Vector3d = Vector3d.XAxis.TransformBy(transform)
            Height *= x.Length
            Rotation += Math.Atan2(x.Y, x.X)
        End Sub
    End Class

    Public Class AttributeDefinition
        Inherits DBText

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTDEF"
            End Get
        End Property

        Public Property Tag As String = ""
        Public Property Prompt As String = ""
        Public Property Invisible As Boolean

        Public Sub New()
        End Sub

        Public Sub New(position As Point3d, text As String, tag As String, prompt As String, style As ObjectId)
            Me.Position = position
            TextString = text
            Me.Tag = tag
            Me.Prompt = prompt
            TextStyleId = style
        End Sub
    End Class

    Public Class AttributeReference
        Inherits DBText

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTRIB"
            End Get
        End Property

        Public Property Tag As String = ""
        Public Property Invisible As Boolean

        Public Sub New()
        End Sub

        Public Sub New(position As Point3d, text As String, tag As String, style As ObjectId)
            Me.Position = position
            TextString = text
            Me.Tag = tag
            TextStyleId = style
        End Sub

        ''' <summary>Takes tag, text, layer, visibility and placement from the definition, moved by the reference's transform.</summary>
        Public Sub SetAttributeFromBlock(definition As AttributeDefinition, blockTransform As Matrix3d)
            Tag = definition.Tag
            TextString = definition.TextString
            Invisible = definition.Invisible
            Layer = definition.Layer
            Height = definition.Height
            Rotation = definition.Rotation
            Position = definition.Position
            TextStyleId = definition.TextStyleId
            TransformBy(blockTransform)
        End Sub
    End Class

    ''' <summary>The attribute references of one block reference.</summary>
    Public Class AttributeCollection
        Implements IEnumerable

        Private ReadOnly mOwner As BlockReference

        Friend Sub New(owner As BlockReference)
            mOwner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mOwner.mAttIds.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return mOwner.mAttIds(index)
            End Get
        End Property

        ''' <summary>
        ''' No write check on the owning reference here; BricsCAD throws eNotOpenForWrite when the
        ''' block reference is not open for write.
        ''' </summary>
        Public Function AppendAttribute(attribute As AttributeReference) As ObjectId
            Dim id As ObjectId = mOwner.Database.AddObject(attribute, mOwner)
            mOwner.mAttIds.Add(id)
            Return id
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mOwner.mAttIds.ToList().GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity

        Friend mAttIds As New List(Of ObjectId)

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "INSERT"
            End Get
        End Property

        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As Scale3d = New Scale3d(1)
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Property BlockTableRecord As ObjectId

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return CType(BlockTableRecord.Obj, BlockTableRecord).Name
            End Get
        End Property

        ''' <summary>
        ''' Always False in this stub, so DynamicBlockTableRecord returns the reference's own record
        ''' and an effective-name lookup gives the plain block name; BricsCAD answers True for
        ''' references to dynamic blocks.
        ''' </summary>
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                Return BlockTableRecord
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property

        ''' <summary>Definition space to world: position, then normal, rotation and scale.</summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim def As BlockTableRecord = CType(BlockTableRecord.Obj, BlockTableRecord)
                Return Matrix3d.Displacement(Position.GetAsVector()) * Matrix3d.PlaneToWorld(Normal) *
                    Matrix3d.RotationZ(Rotation) * Matrix3d.Scaling(ScaleFactors) *
                    Matrix3d.Displacement(Point3d.Origin - def.Origin)
            End Get
        End Property

        ''' <summary>Adds transformed, non-resident copies of the definition's entities to the collection.</summary>
        Public Sub Explode(entitySet As DBObjectCollection)
            Dim def As BlockTableRecord = CType(BlockTableRecord.Obj, BlockTableRecord)
            Dim transform As Matrix3d = BlockTransform
            For Each id As ObjectId In def
                Dim copy As Entity = CType(id.Obj.CloneObject(), Entity)
                copy.TransformBy(transform)
                entitySet.Add(copy)
            Next
        End Sub

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
            Dim x As Vector3d = Vector3d.XAxis.TransformBy(transform)
            Rotation += Math.Atan2(x.Y, x.X)
        End Sub
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Implements IEnumerable

        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"

        Friend mEntityIds As New List(Of ObjectId)
        Friend mXrefPath As String = ""

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "BLOCK_RECORD"
            End Get
        End Property

        Public Property Name As String = ""
        Public Property Origin As Point3d

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Name.StartsWith("*Model_Space", StringComparison.OrdinalIgnoreCase) OrElse Name.StartsWith("*Paper_Space", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return mXrefPath <> ""
            End Get
        End Property

        ''' <summary>
        ''' Always False here; BricsCAD gives True for an xref attached as an overlay.
        ''' </summary>
        Public ReadOnly Property IsFromOverlayReference As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property PathName As String
            Get
                Return mXrefPath
            End Get
        End Property

        ''' <summary>The drawing saved under this xref's path, Nothing when none is.</summary>
        Public Function GetXrefDatabase(includeUnresolved As Boolean) As Database
            Return Database.FindSaved(mXrefPath)
        End Function

        ''' <summary>
        ''' This stub does not check that the record is open for write; BricsCAD throws
        ''' eNotOpenForWrite when it is not.
        ''' </summary>
        Public Function AppendEntity(entity As Entity) As ObjectId
            Dim id As ObjectId = Database.AddObject(entity, Me)
            mEntityIds.Add(id)
            Return id
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mEntityIds.Where(Function(id) Not id.IsErased AndAlso id.IsValid).ToList().GetEnumerator()
        End Function
    End Class

    Public Class LayerTableRecord
        Inherits DBObject

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LAYER"
            End Get
        End Property

        Public Property Name As String = ""
        Public Property Color As Teigha.Colors.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, 7)
    End Class

    ''' <summary>A symbol table: records found by name, ignoring case.</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable

        Friend mRecordIds As New List(Of ObjectId)

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TABLE"
            End Get
        End Property

        Protected MustOverride Function RecordName(record As DBObject) As String

        Public Function Has(name As String) As Boolean
            Return Not Find(name).IsNull
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim id As ObjectId = Find(name)
                If id.IsNull Then Throw New Exception("eKeyNotFound: " & name)
                Return id
            End Get
        End Property

        Private Function Find(name As String) As ObjectId
            For Each id As ObjectId In Me
                If String.Equals(RecordName(id.Obj), name, StringComparison.OrdinalIgnoreCase) Then Return id
            Next
            Return ObjectId.Null
        End Function

        ''' <summary>
        ''' As with AppendEntity, the table need not be open for write here, while BricsCAD requires
        ''' it.
        ''' </summary>
        Public Function Add(record As DBObject) As ObjectId
            If Has(RecordName(record)) Then Throw New Exception("eDuplicateRecordName: " & RecordName(record))
            Dim id As ObjectId = Database.AddObject(record, Me)
            mRecordIds.Add(id)
            Return id
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mRecordIds.Where(Function(id) Not id.IsErased AndAlso id.IsValid).ToList().GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable

        Protected Overrides Function RecordName(record As DBObject) As String
            Return CType(record, BlockTableRecord).Name
        End Function
    End Class

    Public Class LayerTable
        Inherits SymbolTable

        Protected Overrides Function RecordName(record As DBObject) As String
            Return CType(record, LayerTableRecord).Name
        End Function
    End Class

    ''' <summary>One drawing: its objects by handle, its tables and its transaction manager.</summary>
    Public Class Database
        Implements IDisposable

        Private Shared ReadOnly Saved As New Dictionary(Of String, Database)(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly mObjects As New Dictionary(Of Long, DBObject)
        Private mNextHandle As Long = &H20

        Public ReadOnly Property TransactionManager As TransactionManager
        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property LayerTableId As ObjectId
        Public ReadOnly Property Textstyle As ObjectId
        Public Property Filename As String = ""

        ''' <summary>
        ''' Both arguments are ignored; every database gets only layer 0, model space, paper space
        ''' and one text style record, whereas BricsCAD's default drawing also holds linetypes, a
        ''' text style table and more.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            TransactionManager = New TransactionManager()
            Dim bt As New BlockTable()
            BlockTableId = AddObject(bt, Nothing)
            Dim lt As New LayerTable()
            LayerTableId = AddObject(lt, Nothing)
            Textstyle = AddObject(New TextStyleTableRecord(), Nothing)
            lt.Add(New LayerTableRecord With {.Name = "0"})
            bt.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
            bt.Add(New BlockTableRecord With {.Name = BlockTableRecord.PaperSpace})
        End Sub

        ''' <summary>Makes the object resident: gives it the next handle and notes it in the open transaction.</summary>
        Friend Function AddObject(obj As DBObject, owner As DBObject) As ObjectId
            If obj.mDatabase IsNot Nothing Then Throw New Exception("eAlreadyInDb")
            obj.mDatabase = Me
            obj.mOwner = owner
            obj.mHandle = mNextHandle
            mNextHandle += 1
            mObjects(obj.mHandle) = obj
            TransactionManager.NoteCreated(obj)
            Return obj.ObjectId
        End Function

        Friend Sub RemoveObject(obj As DBObject)
            mObjects.Remove(obj.mHandle)
        End Sub

        Friend Function Contains(obj As DBObject) As Boolean
            Dim found As DBObject = Nothing
            Return mObjects.TryGetValue(obj.mHandle, found) AndAlso found Is obj
        End Function

        Public Function TryGetObjectId(objHandle As Handle, ByRef id As ObjectId) As Boolean
            Dim found As DBObject = Nothing
            If mObjects.TryGetValue(objHandle.Value, found) Then
                id = found.ObjectId
                Return True
            End If
            id = ObjectId.Null
            Return False
        End Function

        ''' <summary>Gives the drawing its file name and registers it under that path (so it can be attached as an xref).</summary>
        Public Sub SaveAs(path As String)
            ' Only a line of text is written, not a drawing file, and the database is remembered
            ' under its full path so that GetXrefDatabase can find it; BricsCAD writes a DWG file.
            Filename = IO.Path.GetFullPath(path)
            IO.File.WriteAllText(Filename, "in-memory drawing (host stand-in)")
            Saved(Filename) = Me
        End Sub

        Friend Shared Function FindSaved(path As String) As Database
            Dim db As Database = Nothing
            If String.IsNullOrEmpty(path) Then Return Nothing
            Saved.TryGetValue(IO.Path.GetFullPath(path), db)
            Return db
        End Function

        ''' <summary>Adds an xref block named blockName that refers to the drawing saved under path.</summary>
        Public Function AttachXref(path As String, blockName As String) As ObjectId
            Dim bt As BlockTable = CType(BlockTableId.Obj, BlockTable)
            Return bt.Add(New BlockTableRecord With {.Name = blockName, .mXrefPath = path})
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Friend ReadOnly mStack As New List(Of Transaction)

        Public Function StartTransaction() As Transaction
            Dim tr As New Transaction(Me)
            mStack.Add(tr)
            Return tr
        End Function

        ''' <summary>
        ''' Here this is an ordinary transaction on the same stack; BricsCAD returns an
        ''' OpenCloseTransaction, a separate kind.
        ''' </summary>
        Public Function StartOpenCloseTransaction() As Transaction
            Return StartTransaction()
        End Function

        Public ReadOnly Property TopTransaction As Transaction
            Get
                If mStack.Count = 0 Then Return Nothing
                Return mStack(mStack.Count - 1)
            End Get
        End Property

        Friend Sub NoteCreated(obj As DBObject)
            ' Every object made resident while a transaction is open is noted in the top one at
            ' once, so it is rolled back even when AddNewlyCreatedDBObject is never called; in
            ' BricsCAD that call is what hands a new object to the transaction.
            If TopTransaction IsNot Nothing Then TopTransaction.AddNewlyCreatedDBObject(obj, True)
        End Sub
    End Class

    ''' <summary>
    ''' Keeps the state of every object it opens and every object added while it is the top
    ''' transaction. Commit hands them to the enclosing transaction (or keeps the changes); Dispose
    ''' or Abort without Commit restores the states and removes the added objects.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable

        Private ReadOnly mManager As TransactionManager
        Private ReadOnly mStates As New Dictionary(Of DBObject, Dictionary(Of FieldInfo, Object))
        Private ReadOnly mCreated As New List(Of DBObject)
        Private mEnded As Boolean

        Friend Sub New(manager As TransactionManager)
            mManager = manager
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False)
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            If id.IsNull OrElse Not id.IsValid Then Throw New Exception("eInvalidObjectId")
            If id.IsErased AndAlso Not openErased Then Throw New Exception("eWasErased")
            Dim obj As DBObject = id.Obj
            If Not mCreated.Contains(obj) AndAlso Not mStates.ContainsKey(obj) Then mStates(obj) = obj.CaptureState()
            obj.mWriteEnabled = (mode = OpenMode.ForWrite)
            Return obj
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If add AndAlso Not mCreated.Contains(obj) Then mCreated.Add(obj)
        End Sub

        Public Sub Commit()
            If mEnded Then Return
            mEnded = True
            mManager.mStack.Remove(Me)
            Dim outer As Transaction = mManager.TopTransaction
            If outer IsNot Nothing Then
                For Each kv In mStates
                    If Not outer.mCreated.Contains(kv.Key) AndAlso Not outer.mStates.ContainsKey(kv.Key) Then outer.mStates(kv.Key) = kv.Value
                Next
                For Each obj As DBObject In mCreated
                    outer.AddNewlyCreatedDBObject(obj, True)
                Next
            End If
        End Sub

        Public Sub Abort()
            If mEnded Then Return
            mEnded = True
            mManager.mStack.Remove(Me)
            For Each kv In mStates
                kv.Key.RestoreState(kv.Value)
            Next
            For Each obj As DBObject In mCreated
                If obj.mDatabase IsNot Nothing Then obj.mDatabase.RemoveObject(obj)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Abort()
        End Sub
    End Class

End Namespace
