' Stand-in for the host CAD program's editor API (BricsCAD .NET, namespace Bricscad.EditorInput):
' the command line and object selection with real filtering. GetSelection stands in for the
' user's pick: it selects every object that the filter lets through, as a user picking all would.
Imports Teigha.DatabaseServices

Namespace Bricscad.EditorInput

    Public Enum PromptStatus
        None = 5000
        [Error] = -5001
        Cancel = -5002
        OK = 5100
    End Enum

    Public Class SelectionFilter
        Private ReadOnly mValues() As TypedValue

        Public Sub New(values() As TypedValue)
            mValues = values
        End Sub

        Public Function GetFilter() As TypedValue()
            Return mValues
        End Function
    End Class

    Public Class SelectionSet
        Private ReadOnly mIds As List(Of ObjectId)

        Friend Sub New(ids As List(Of ObjectId))
            mIds = ids
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mIds.Count
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return mIds.ToArray()
        End Function
    End Class

    Public Class PromptSelectionOptions
        Public Property AllowDuplicates As Boolean
        Public Property AllowSubSelections As Boolean
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet

        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status
            Me.Value = value
        End Sub
    End Class

    Public Class SelectionAddedEventArgs
        Inherits EventArgs

        Friend ReadOnly Removed As New HashSet(Of Integer)

        Public ReadOnly Property AddedObjects As SelectionSet

        Friend Sub New(added As SelectionSet)
            AddedObjects = added
        End Sub

        ''' <summary>Drops the added object at this index from the selection being made.</summary>
        Public Sub Remove(index As Integer)
            Removed.Add(index)
        End Sub
    End Class

    Public Delegate Sub SelectionAddedEventHandler(sender As Object, e As SelectionAddedEventArgs)

    Public Class Editor
        Private ReadOnly mDocument As Bricscad.ApplicationServices.Document

        Public Event SelectionAdded As SelectionAddedEventHandler

        Friend Sub New(document As Bricscad.ApplicationServices.Document)
            mDocument = document
        End Sub

        ''' <summary>Writes to the command line, here standard output.</summary>
        Public Sub WriteMessage(message As String, ParamArray parameter() As Object)
            If parameter IsNot Nothing AndAlso parameter.Length > 0 Then message = String.Format(message, parameter)
            Console.Write(message)
        End Sub

        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Return Run(filter)
        End Function

        ''' <summary>Stands in for the user's pick: selects every object that the filter lets through.</summary>
        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            Return Run(filter)
        End Function

        Private Function Run(filter As SelectionFilter) As PromptSelectionResult
            Dim db As Database = mDocument.Database
            Dim values() As TypedValue = If(filter Is Nothing, New TypedValue() {}, filter.GetFilter())
            ' Only a layout-name value of "Model" narrows the search in this stub; any other
            ' layout name is ignored and every layout is scanned, unlike the host program, whose
            ' filter keeps only entities on the named layout.
            Dim modelOnly As Boolean = values.Any(Function(v) v.TypeCode = DxfCode.LayoutName AndAlso String.Equals(CStr(v.Value), "Model", StringComparison.OrdinalIgnoreCase))
            Dim found As New List(Of ObjectId)
            For Each spaceId As ObjectId In CType(BlockTableIdObject(db), BlockTable)
                Dim space As BlockTableRecord = CType(spaceId.Obj, BlockTableRecord)
                If Not space.IsLayout Then Continue For
                If modelOnly AndAlso Not String.Equals(space.Name, BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase) Then Continue For
                For Each id As ObjectId In space
                    If Matches(id.Obj, values) Then found.Add(id)
                Next
            Next
            If found.Count > 0 Then
                Dim e As New SelectionAddedEventArgs(New SelectionSet(found.ToList()))
                RaiseEvent SelectionAdded(Me, e)
                found = found.Where(Function(id, i) Not e.Removed.Contains(i)).ToList()
            End If
            If found.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(found))
        End Function

        Private Shared Function BlockTableIdObject(db As Database) As DBObject
            Return db.BlockTableId.Obj
        End Function

        Private Shared Function Matches(obj As DBObject, values() As TypedValue) As Boolean
            For Each v As TypedValue In values
                Dim pattern As String = CStr(v.Value)
                ' Only object type, layer and block name are checked here. Every other DXF code,
                ' including the logical grouping operators, is passed over and matches everything,
                ' unlike the host program's filter.
                Select Case v.TypeCode
                    Case DxfCode.Start
                        If Not WildcardMatch(obj.DxfName, pattern) Then Return False
                    Case DxfCode.LayerName
                        If Not (TypeOf obj Is Entity AndAlso WildcardMatch(CType(obj, Entity).Layer, pattern)) Then Return False
                    Case DxfCode.BlockName
                        If Not (TypeOf obj Is BlockReference AndAlso WildcardMatch(CType(obj, BlockReference).Name, pattern)) Then Return False
                End Select
            Next
            Return True
        End Function

        ''' <summary>Comma-separated patterns with * and ?, ignoring case.</summary>
        Friend Shared Function WildcardMatch(text As String, patterns As String) As Boolean
            For Each p As String In patterns.Split(","c)
                ' In this stub, # and [ are escaped so they match literally. The host program's
                ' wildcards treat # as any digit and also support other wildcard characters.
                Dim likePattern As String = p.Trim().ToUpperInvariant().Replace("[", "[[]").Replace("#", "[#]")
                If text.ToUpperInvariant() Like likePattern Then Return True
            Next
            Return False
        End Function
    End Class

End Namespace
