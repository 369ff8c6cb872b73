' Stand-in for the host CAD program's application API (BricsCAD .NET, namespace
' Bricscad.ApplicationServices): open documents, document locks, xref locks and modal dialogs.
Imports Teigha.DatabaseServices

Namespace Bricscad.ApplicationServices

    Public NotInheritable Class Application
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection()

        ''' <summary>Shows the form modally, as the host does, and returns how it was closed.</summary>
        Public Shared Function ShowModalDialog(formToShow As System.Windows.Forms.Form) As System.Windows.Forms.DialogResult
            Return formToShow.ShowDialog()
        End Function
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document

        ''' <summary>Opens a new, empty drawing and makes it the active document.</summary>
        Public Function Add(templateFileName As String) As Document
            Dim doc As New Document(New Database(True, False))
            MdiActiveDocument = doc
            Return doc
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Bricscad.EditorInput.Editor

        Friend Sub New(db As Database)
            Database = db
            Editor = New Bricscad.EditorInput.Editor(Me)
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Database.Filename
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock()
        End Function
    End Class

    ''' <summary>The document lock; the stand-in has one user and nothing to lock against.</summary>
    Public Class DocumentLock
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Holds an xref drawing open for editing while it exists.</summary>
    Public Class XrefFileLock
        Implements IDisposable

        Private Shared ReadOnly Locked As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private mPath As String

        Public Shared Function LockFile(xrefBlockId As ObjectId) As XrefFileLock
            Dim path As String = CType(xrefBlockId.Obj, BlockTableRecord).PathName
            If Not Locked.Add(path) Then Throw New InvalidOperationException("Xref is locked already: " & path)
            Return New XrefFileLock With {.mPath = path}
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If mPath IsNot Nothing Then Locked.Remove(mPath)
            mPath = Nothing
        End Sub
    End Class

End Namespace
