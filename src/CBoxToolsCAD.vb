Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Global

''' <summary>CAD helpers, names and property editors shared by the CBox modules.</summary>
Public NotInheritable Class CBoxToolsCAD

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Inserts a reference to the block definition with this name (see
    ''' TORTERIOAcTools.insertBlockRef); Null when the drawing has no such definition.
    ''' </summary>
    Public Shared Function insertBlockRef(BlockName As String, Space As BlockTableRecord, Position As Point3d, Rotation As Double, Scale As Scale3d, LayerId As ObjectId,
                                          IgnoreCase As Boolean, ExcludeXRefs As Boolean, Db As Database, TrAct As Transaction) As ObjectId
        Dim BlockDefId As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBlockDefByBlockName(BlockName, IgnoreCase, ExcludeXRefs, Db, TrAct)
        If BlockDefId.IsNull Then Return ObjectId.Null
        Return TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.insertBlockRef(BlockDefId, Space, Position, Rotation, Scale, LayerId, Db, TrAct)
    End Function

    ''' <summary>True when the text matches one of the patterns (wildcards * and ?).</summary>
    Public Shared Function isStringPartOfList(Text As String, Patterns() As String, CaseSensitive As Boolean) As Boolean
        For Each Pattern As String In Patterns
            Dim LikePattern As String = Pattern.Trim.Replace("[", "[[]").Replace("#", "[#]")
            If CaseSensitive Then
                If Text Like LikePattern Then Return True
            ElseIf Text.ToUpper Like LikePattern.ToUpper Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>Group names of the function tree, indexed by CBoxBase.LanguageCodeAsInt (0 English, 1 German).</summary>
    Public NotInheritable Class CBoxConstants
        Private Sub New()
        End Sub

        Public Shared ReadOnly CBoxGroupName_BLOCK As String() = {"Blocks", "Blöcke"}
        Public Shared ReadOnly CBoxGroupName_BLOCKATT As String() = {"Block attributes", "Block-Attribute"}
        Public Shared ReadOnly CBoxGroupName_USERSPECLISTGC As String() = {"User specific lists", "Benutzerspezifische Listen"}
    End Class

    ''' <summary>Property grid editors for file names.</summary>
    Public NotInheritable Class CBoxTypeConverters
        Private Sub New()
        End Sub

        ''' <summary>Chooses an existing *.xlsx file; cancel keeps the old value.</summary>
        Public Class FileSelectTypeEditor_XLSX_OPEN
            Inherits Drawing.Design.UITypeEditor

            Protected Overridable Function CreateDialog() As FileDialog
                Return New OpenFileDialog With {.CheckFileExists = True}
            End Function

            Public Overrides Function GetEditStyle(context As ComponentModel.ITypeDescriptorContext) As Drawing.Design.UITypeEditorEditStyle
                Return Drawing.Design.UITypeEditorEditStyle.Modal
            End Function

            Public Overrides Function EditValue(context As ComponentModel.ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
                Using FileDia As FileDialog = CreateDialog()
                    FileDia.Filter = "Excel (*.xlsx)|*.xlsx"
                    FileDia.FileName = If(value Is Nothing, "", value.ToString)
                    If FileDia.ShowDialog() = DialogResult.OK Then Return FileDia.FileName
                End Using
                Return value
            End Function
        End Class

        ''' <summary>Chooses a *.xlsx file to write, existing or new; cancel keeps the old value.</summary>
        Public Class FileSelectTypeEditor_XLSX_CREATE
            Inherits FileSelectTypeEditor_XLSX_OPEN

            Protected Overrides Function CreateDialog() As FileDialog
                Return New SaveFileDialog With {.OverwritePrompt = False}
            End Function
        End Class
    End Class

End Class

End Namespace
