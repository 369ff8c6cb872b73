' Turns one drawing entity, either a material block reference or a curve such as a polyline, into
' a row of a table that all instances share. Category and material type come from the entity's
' layer name and are looked up in the loaded material sheet. The constructor measures the curve,
' creates the shared table on first use and adds the row only when the material is known and has a
' quantity for its unit. Each row keeps a reference to its item, so the export can walk a sorted
' view of the table and call the item back to write a sheet line or a category header. resetTable
' must run before a new evaluation, otherwise rows from earlier runs stay in the table.
Partial Public Class AcScriptObjects_CADDIV_EVLEVIO_XLSX_WeightCalc

    Private Class CadMatEntityItem
        ''' <summary>
        ''' Row built by fillAndAddRow. It is kept even when it was not added to the table, because
        ''' XlsRowKey and both write methods read it.
        ''' </summary>
        Private pItemRow As System.Data.DataRow = Nothing
        Private pEnt As Teigha.DatabaseServices.Entity = Nothing
        ''' <summary>
        ''' True when the DXF class is INSERT. Every other entity takes the curve branch of the
        ''' constructor.
        ''' </summary>
        Private pEntIsBlock As Boolean = False
        Private pEntIsCurve As Boolean = False
        ''' <summary>
        ''' -1 means not measured. It stays -1 for block references, so a block whose material unit
        ''' is LM is refused in fillAndAddRow.
        ''' </summary>
        Private pLength As Double = -1
        ''' <summary>
        ''' Set only for closed curves and -1 otherwise, so an open polyline whose material unit is
        ''' M² is refused.
        ''' </summary>
        Private pArea As Double = -1
        Private pIsValid As Boolean = False
        Private pRoomEnt As RoomEntItem = Nothing
        ''' <summary>
        ''' Prefix and separator that Category and MaterialType use to cut the layer name apart.
        ''' </summary>
        Private pMatLayerNamePrefix As String
        Private pMatLayerSplitChar As String
        ''' <summary>
        ''' Shared by every instance and holds the rows of the current run. The first constructor
        ''' after resetTable creates it.
        ''' </summary>
        Private Shared pCadMatEntitiesTable As System.Data.DataTable = Nothing
        Private Shared pColumNameLineID As Integer = -1

        Public Sub New(ByRef Ent As Teigha.DatabaseServices.Entity, ByRef RoomEnt As RoomEntItem, MatLayerNamePrefix As String, MatLayerSplitChar As String)

            pEnt = Ent
            pRoomEnt = RoomEnt
            pMatLayerNamePrefix = MatLayerNamePrefix
            pMatLayerSplitChar = MatLayerSplitChar

            If pEnt.ObjectId.ObjectClass.DxfName = "INSERT" Then
                pEntIsBlock = True
            Else
                pEntIsBlock = False
                Dim EntCurve As Teigha.DatabaseServices.Curve = Ent
                If EntCurve Is Nothing Then
                    pEntIsCurve = False
                Else
                    pEntIsCurve = True
                    ' The distance at the end parameter is the full length along the curve. For
                    ' example, segments of 1000, 500 and 1000 give 2500.
                    pLength = EntCurve.GetDistanceAtParameter(EntCurve.EndParam)
                    If EntCurve.Closed = True Then
                        pArea = EntCurve.Area
                    End If
                End If
            End If

            ' The table must exist before fillAndAddRow asks it for a new row.
            If pCadMatEntitiesTable Is Nothing Then
                initMaterialDefinitionTable()
            End If

            If fillAndAddRow() = True Then
                ' Valid needs a row in the table, a block or a curve, and a non-empty category and
                ' material type. The caller keeps only valid items.
                Me.pIsValid = (pCadMatEntitiesTable IsNot Nothing AndAlso (pEntIsCurve = True OrElse pEntIsBlock = True) AndAlso String.IsNullOrEmpty(Me.Category) = False AndAlso String.IsNullOrEmpty(Me.MaterialType) = False)
            Else
                pIsValid = False
            End If

        End Sub

        ''' <summary>
        ''' Builds the table row and adds it only when valid. Returns False when the material is not
        ''' in the material sheet, when its unit is unknown or the entity has no length or area for
        ''' it, or when reading the layer name throws.
        ''' </summary>
        Private Function fillAndAddRow() As Boolean

            Dim res As Boolean = True

            Try
                ' The room columns repeat the attributes of the single room block, so every row of
                ' a run carries the same project, deck and room.
                Dim ItemRow = pCadMatEntitiesTable.NewRow

                ItemRow.Item("PROJECT") = pRoomEnt.Project
                ItemRow.Item("DECK") = pRoomEnt.Deck
                ItemRow.Item("ROOMNO.") = pRoomEnt.RoomNumber
                ItemRow.Item("ROOMNAME") = pRoomEnt.RoomName
                ItemRow.Item("CATEGORY") = Me.Category
                ' The lookup ignores case and runs on the trimmed layer parts. MATTYPE is then
                ' written with the material sheet's spelling, and that spelling drives the later
                ' sort and grouping.
                Dim matItem As XlsMaterialListItem = XlsMaterialListItem.findItem(Me.Category, Me.MaterialType)
                If matItem IsNot Nothing Then
                    ItemRow.Item("MATTYPE") = matItem.MatType
                    Select Case matItem.Unit.ToUpper
                        Case "PIECE"
                            ItemRow.Item("PIECE") = 1
                        Case "LM"
                            ' Length is divided by 1000, so 2500 gives 2.5. For a block pLength is
                            ' -1: the value -0.001 is written, but the row is refused.
                            ItemRow.Item("LM") = pLength / 1000
                            If pLength < 0 Then res = False
                        Case "M²".ToUpper
                            ' Area is divided by 1,000,000. A closed 2000 by 1500 rectangle has
                            ' area 3,000,000 and gives 3.
                            ItemRow.Item("M2") = pArea / 1000000
                            If pArea < 0 Then res = False
                        Case "M³".ToUpper

                        Case Else
                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unit '" & matItem.Unit & " aus XLSX ungültig.")
                            Else
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unit '" & matItem.Unit & " from XLSX invalid.")
                            End If
                            res = False
                    End Select
                    ItemRow.Item("KGPERUNIT") = matItem.KgPerUnit
                    ItemRow.Item("DENSITY") = matItem.Density
                    ItemRow.Item("COMMENTS") = matItem.Comments
                Else
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Material für " & Me.Category & " / " & Me.MaterialType & " in XLSX nicht definiert.")
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Material for " & Me.Category & " / " & Me.MaterialType & " in XLSX not defined.")
                    End If
                    res = False
                End If

                ' Back reference that lets the export loop get this item back from a sorted
                ' DataView row.
                ItemRow.Item("internalClassItem") = Me

                pItemRow = ItemRow
                ' A refused row is never added, so it does not appear in the export, although
                ' pItemRow still points to it.
                If res = True Then pCadMatEntitiesTable.Rows.Add(ItemRow)

            Catch ex As Exception
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Ableitung in DataRow.", ex)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error evaluating and saving as DataRow.", ex)
                End If
                res = False
            End Try

            Return res

        End Function

        Public ReadOnly Property Category As String
            Get
                ' Example with the prefix 'LGC_214_Weightcalculation_' (26 characters) and
                ' separator '_'. Layer 'LGC_214_Weightcalculation_WALL_STEEL_10' leaves
                ' 'WALL_STEEL_10', and the text before the first '_' gives the category 'WALL'.
                ' Here the prefix is cut by length only; the caller has already checked its text.
                Dim layername As String = Mid(pEnt.Layer, pMatLayerNamePrefix.Length + 1)
                ' Leading separators are stripped, so a prefix set up without its trailing
                ' separator still yields the same remainder.
                layername = layername.TrimStart(pMatLayerSplitChar)
                Dim pos As Integer = layername.IndexOf(pMatLayerSplitChar)
                ' If no separator follows the category, pos is -1 and Mid throws for the negative
                ' length. fillAndAddRow catches this and refuses the item.
                Return Mid(layername, 1, pos)
            End Get
        End Property

        Public ReadOnly Property MaterialType As String
            Get
                Dim layername As String = Mid(pEnt.Layer, pMatLayerNamePrefix.Length + 1)
                layername = layername.TrimStart(pMatLayerSplitChar)
                Dim pos As Integer = layername.IndexOf(pMatLayerSplitChar)
                Dim catname = Mid(layername, 1, pos)
                ' Returns everything after the category and one separator, so further separators
                ' stay in the material type: 'WALL_STEEL_10' gives 'STEEL_10'.
                Return Mid(layername, catname.Length + 2)
            End Get
        End Property

        Public ReadOnly Property XlsRowKey As String
            Get
                ' Joins the room fields, category and material type with '|||', for example
                ' 'P1|||D3|||101|||Galley|||WALL|||Steel'. The export loop merges consecutive
                ' sorted rows with equal keys into one sheet line.
                Return pItemRow.Item("PROJECT").ToString & "|||" & pItemRow.Item("DECK").ToString & "|||" & pItemRow.Item("ROOMNO.").ToString & "|||" & pItemRow.Item("ROOMNAME").ToString & "|||" & pItemRow.Item("CATEGORY").ToString & "|||" & pItemRow.Item("MATTYPE").ToString
            End Get
        End Property

        ''' <summary>
        ''' Creates the shared table, or a fresh one when reset is True. The last column holds the
        ''' item object itself.
        ''' </summary>
        Private Sub initMaterialDefinitionTable(Optional reset As Boolean = False)
            If pCadMatEntitiesTable Is Nothing OrElse reset = True Then
                resetTable()
                pCadMatEntitiesTable = New System.Data.DataTable
                pCadMatEntitiesTable.Columns.Add(New System.Data.DataColumn("PROJECT", GetType(String)))
                pCadMatEntitiesTable.Columns.Add(New System.Data.DataColumn("DECK", GetType(String)))
                pCadMatEntitiesTable.Columns.Add(New System.Data.DataColumn("ROOMNO.", GetType(String)))
                pCadMatEntitiesTable.Columns.Add(New System.Data.DataColumn("ROOMNAME", GetType(String)))
                pCadMatEntitiesTable.Columns.Add(New System.Data.DataColumn("NO.", GetType(String)))
                pCadMatEntitiesTable.Columns.Add(New System.Data.DataColumn("CATEGORY", GetType(String)))
                pCadMatEntitiesTable.Columns.Add(New System.Data.DataColumn("MATTYPE", GetType(String)))
                pCadMatEntitiesTable.Columns.Add(New System.Data.DataColumn("LM", GetType(Double)))
                pCadMatEntitiesTable.Columns.Add(New System.Data.DataColumn("M2", GetType(Double)))
                pCadMatEntitiesTable.Columns.Add(New System.Data.DataColumn("PIECE", GetType(Integer)))
                pCadMatEntitiesTable.Columns.Add(New System.Data.DataColumn("KGPERUNIT", GetType(Integer)))
                pCadMatEntitiesTable.Columns.Add(New System.Data.DataColumn("DENSITY", GetType(Double)))

                pCadMatEntitiesTable.Columns.Add(New System.Data.DataColumn("KG", GetType(Double)))
                pCadMatEntitiesTable.Columns.Add(New System.Data.DataColumn("COMMENTS", GetType(String)))

                pCadMatEntitiesTable.Columns.Add(New System.Data.DataColumn("internalClassItem", GetType(CadMatEntityItem)))
            End If
        End Sub

        ''' <summary>
        ''' Drops the shared table so the next constructor builds a new, empty one. The evaluation
        ''' calls this at its start.
        ''' </summary>
        Friend Shared Sub resetTable()
            pCadMatEntitiesTable = Nothing
        End Sub
        Friend Shared ReadOnly Property CadMatEntitiesTable As System.Data.DataTable
            Get
                Return pCadMatEntitiesTable
            End Get
        End Property

        Public ReadOnly Property isValid As Boolean
            Get
                Return pIsValid
            End Get
        End Property

        ''' <summary>
        ''' With addToPreviousValue False, fills a fresh line: the room fields, a 'main.sub' number
        ''' in column E (for example '2.3'), the material type, whichever of LM, M2 and PIECE were
        ''' set, and two formulas. With True, adds this item's quantities to the values already in
        ''' that line. Any exception returns False.
        ''' </summary>
        Public Function writeItemToXLSX(ByRef DestSheet As OfficeOpenXml.ExcelWorksheet, RowID As Integer, addToPreviousValue As Boolean, LineMainIndex As Integer, LineSubIndex As Integer) As Boolean
            Dim res As Boolean = True
            Try
                If addToPreviousValue = False Then
                    DestSheet.SetValue(RowID, 1, pItemRow.Item("PROJECT"))
                    DestSheet.SetValue(RowID, 2, pItemRow.Item("DECK"))
                    DestSheet.SetValue(RowID, 3, pItemRow.Item("ROOMNO."))
                    DestSheet.SetValue(RowID, 4, pItemRow.Item("ROOMNAME"))
                    DestSheet.SetValue(RowID, 5, LineMainIndex.ToString & "." & LineSubIndex.ToString)
                    DestSheet.SetValue(RowID, 6, pItemRow.Item("MATTYPE"))
                    ' Only the quantity column that matches the material unit is set. The others
                    ' hold DBNull and leave their cells empty.
                    If pItemRow.Item("LM") IsNot Nothing AndAlso Not IsDBNull(pItemRow.Item("LM")) Then
                        DestSheet.SetValue(RowID, 7, pItemRow.Item("LM"))
                    End If
                    If pItemRow.Item("M2") IsNot Nothing AndAlso Not IsDBNull(pItemRow.Item("M2")) Then
                        DestSheet.SetValue(RowID, 8, pItemRow.Item("M2"))
                    End If
                    If pItemRow.Item("PIECE") IsNot Nothing AndAlso Not IsDBNull(pItemRow.Item("PIECE")) Then
                        DestSheet.SetValue(RowID, 9, pItemRow.Item("PIECE"))
                    End If

                    ' Looks up the material type from column F in column B of the sheet literally
                    ' named Materialreport and returns that range's fourth column, E. E is where
                    ' the material sheet keeps kg per unit. For row 9 the formula reads
                    ' =VLOOKUP($F9,Materialreport!$B$3:$G$500,4,0).
                    DestSheet.Cells(RowID, 10).Formula = "=VLOOKUP($FXXX,Materialreport!$B$3:$G$500,4,0)".Replace("XXX", RowID.ToString)
                    ' Weight is kg per unit times each quantity column, and empty quantity cells
                    ' count as zero. Row 9 gives =J9*G9+J9*H9+J9*I9.
                    DestSheet.Cells(RowID, 11).Formula = "=JX*GX+JX*HX+JX*IX".Replace("X", RowID.ToString)
                Else
                    If pItemRow.Item("LM") IsNot Nothing AndAlso Not IsDBNull(pItemRow.Item("LM")) Then
                        ' Val turns the current cell into a number, with an empty cell giving 0.
                        ' For example, 2.5 already there plus 1.2 gives 3.7.
                        DestSheet.SetValue(RowID, 7, Val(DestSheet.GetValue(RowID, 7)) + Val(pItemRow.Item("LM")))
                    End If
                    If pItemRow.Item("M2") IsNot Nothing AndAlso Not IsDBNull(pItemRow.Item("M2")) Then
                        DestSheet.SetValue(RowID, 8, Val(DestSheet.GetValue(RowID, 8)) + Val(pItemRow.Item("M2")))
                    End If
                    If pItemRow.Item("PIECE") IsNot Nothing AndAlso Not IsDBNull(pItemRow.Item("PIECE")) Then
                        ' Pieces stay whole numbers: 2 plus 1 gives 3.
                        DestSheet.SetValue(RowID, 9, CInt(Val(DestSheet.GetValue(RowID, 9)) + CInt(Val(pItemRow.Item("PIECE")))))
                    End If
                End If

            Catch ex As Exception
                res = False
            End Try
            Return res
        End Function

        ''' <summary>
        ''' Writes the category number into column E and the category name into column F of a header
        ''' line copied from the template.
        ''' </summary>
        Public Function writeItemToXLSX_CategoryHeaderLine(ByRef DestSheet As OfficeOpenXml.ExcelWorksheet, RowID As Integer, LineMainIndex As Integer) As Boolean
            Dim res As Boolean = True
            Try
                DestSheet.SetValue(RowID, 5, LineMainIndex)
                DestSheet.SetValue(RowID, 6, pItemRow.Item("CATEGORY"))

            Catch ex As Exception
                res = False
            End Try
            Return res
        End Function

        Private Shared Function getColumNameLineID(ByRef ResultSheet As OfficeOpenXml.ExcelWorksheet) As Integer

            Dim res As Integer = pColumNameLineID
            If res < 0 Then

                'get the row with the colum-definitions inside template-sheet
                Dim maxRowID As Integer = ResultSheet.Dimension.End.Row
                Dim ColumDefStartRowID As Integer = -1
                For rowID As Integer = 1 To maxRowID
                    Dim testID As String = Convert.ToString(ResultSheet.GetValue(rowID, 1))
                    If testID.ToUpper = "WEIGHTCALCULATION" Then
                        ColumDefStartRowID = rowID + 1
                        Exit For
                    End If
                Next
                If ColumDefStartRowID > 0 Then

                    res = ColumDefStartRowID
                    pColumNameLineID = res
                Else
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Reihe in XLSX verifizierbar, welche die Spaltenüberschrift enthält.")
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No row in XLSX found, which can be used as column-id.")
                    End If
                    res = -1
                End If

            End If

            Return res

        End Function


    End Class

End Class
