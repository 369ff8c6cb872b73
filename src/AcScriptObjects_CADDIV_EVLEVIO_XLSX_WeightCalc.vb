' Adds a drawing command that evaluates the material entities in model space and writes a weight
' report into a spreadsheet workbook. executeFunction checks activation and calls
' weightCalcToXLSX. That method validates the settings, opens the workbook, finds the room list,
' material and template sheets, and loads the first two into shared lists. It then scans model
' space twice, first for the single room block and then for material polylines and blocks, and the
' valid items land in the shared table of CadMatEntityItem. A copy of the template, named after
' the room, receives category headers, one line per material and sum formulas before the workbook
' is saved.
Imports System.Windows.Forms
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports Teigha.DatabaseServices
Imports Bricscad.ApplicationServices
Imports Bricscad.Windows


<Serializable>
Partial Public Class AcScriptObjects_CADDIV_EVLEVIO_XLSX_WeightCalc
    Inherits CBoxBase

    ''' <summary>
    ''' The room block must sit on exactly this layer, compared ignoring case.
    ''' </summary>
    Private pRoomBlockLayer As String = "LGC_214_Weightcalculation_Info"
    ''' <summary>
    ''' Room and material block names may list several names separated by ';'. The list is split and
    ''' passed to the name check.
    ''' </summary>
    Private pRoomBlockName As String = "LGC_Weightcalculation_Roomdefinition"
    Private pMaterialBlockName As String = "LGC_Weightcalculation_Dummy"
    ''' <summary>
    ''' Material layers start with this prefix, and the rest of the layer name holds category and
    ''' material type, for example 'LGC_214_Weightcalculation_WALL_STEEL'.
    ''' </summary>
    Private pMaterialLayerNamePrefix As String = "LGC_214_Weightcalculation_"
    ''' <summary>
    ''' Separates the category from the material type in the rest of the layer name.
    ''' </summary>
    Private pMaterialLayerSplitChar As String = "_"
    ''' <summary>
    ''' Workbook path. It is empty by default, so the run stops until it is set.
    ''' </summary>
    Private pXLSFileName As String = ""
    Private pXLSTabName_ROOMLIST As String = "Roomlist"
    Private pXLSTabName_MATERIAL As String = "Materialreport"
    Private pXLSTabName_TEMPLATE As String = "Template"
    ''' <summary>
    ''' When True, an existing result sheet with the same name is deleted and rebuilt. When False,
    ''' such a sheet stops the run.
    ''' </summary>
    Private pXLSTabResultOverwrite As Boolean = False

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' Uses German text when the language code starts with 'DE' and English otherwise.
            ' Every message of this class uses the same switch.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Material/Gewicht auslesen nach XSLX."
            Else
                Return "Material/Weight evaluate and export to XLSX."
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return Me.AcScriptItemGroupName & ": " & vbCrLf &
                       "Liest Blöcke und Polylinien aus DWG, basierend auf Layer ergibt sich Material/Typ/Kategorie und befüllt XLSX für Gewichtsauswertung."

            Else
                Return Me.AcScriptItemGroupName & ": " & vbCrLf &
                       "Evaluates blocks and polylines from DWG, based on layername the values for material/type/category are evaluated and exported to XLSX for weight analysation."

            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name comes from a table indexed by the numeric language code.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_USERSPECLISTGC(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    'optional, override standard name
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Material/Gewicht auslesen nach XSLX."
            Else
                Return "Material/Weight evaluate and export to XLSX."
            End If
        End Get
    End Property


    Public Overrides Function AcScriptItemDescriptionsLong() As String

        Dim res As String = ""

        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            res = "Liest Blöcke und Polylinien aus DWG, basierend auf Layer ergibt sich Material/Typ/Kategorie und befüllt XLSX für Gewichtsauswertung."
        Else
            res = "Evaluates blocks and polylines from DWG, based on layername the values for material/type/category are evaluated and exported to XLSX for weight analysation."
        End If

        Return res

    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*;EVLEVIO"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2025-06-26"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2025-06-30"
        End Get
    End Property

    ''' <summary>
    ''' Nothing is initialised, and the Try body cannot throw, so the result is True.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean

        Dim res As Boolean = False

        Try
            'something to initialize
            res = True

        Catch ex As Exception

        End Try

        Return res

    End Function

    Private mTORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppName() As String
        Get
            Return mTORTERIORegAppName
        End Get
    End Property
    Private mTORTERIORegAppID As String = "5930"
    Public Overrides ReadOnly Property TORTERIORegAppID() As String
        Get
            Return mTORTERIORegAppID
        End Get
    End Property

    ''' <summary>
    ''' Runs the evaluation only when the base class reports this assembly as activated. Otherwise
    ''' it only issues a message and returns False.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean

        Dim res As Boolean = True

        '-----------------------CHECK ACTIVATION--------------------------------
        Dim pMEIA As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        If Me.IsActivated(pMEIA) = True Then
            res = weightCalcToXLSX(AcadDoc)
        Else
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & Me.TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").")
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & Me.TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").")
            End If
            res = False
        End If
        Return res

    End Function

    ''' <summary>
    ''' Evaluates the drawing's room block and material entities into a result sheet of the workbook
    ''' (the work behind the activation check).
    ''' </summary>
    Public Function weightCalcToXLSX(ByRef AcadDoc As Document) As Boolean
        ' Each failed check below sets res to False, but the checks go on, so the user sees every
        ' missing setting in one run. Later stages run only while res stays True.
        Dim res As Boolean = True

            '-----------------------CHECK VARIABLES/INPUT---------------------------------------------------
            If String.IsNullOrWhiteSpace(pRoomBlockLayer.Trim) = True Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein gültiger Layernamen-Filter für Raumblöcke angegeben, Funktion abgebrochen.")
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No valid Layername-Filter for room blocks defined, function cancelled.")
                End If
                res = False
            End If
            If String.IsNullOrWhiteSpace(pRoomBlockName.Trim) = True Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein gültiger Raumblocknamen-Filter angegeben, Funktion abgebrochen.")
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No valid room blockname-Filter defined, function cancelled.")
                End If
                res = False
            End If
            If String.IsNullOrWhiteSpace(pMaterialBlockName.Trim) = True Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein gültiger Materialblocknamen-Filter angegeben, Funktion abgebrochen.")
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No valid material blockname-Filter defined, function cancelled.")
                End If
                res = False
            End If
            If String.IsNullOrWhiteSpace(pMaterialLayerNamePrefix.Trim) = True Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein gültiger Materiallayername-Prefix angegeben, Funktion abgebrochen.")
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No valid material layername prefix defined, function cancelled.")
                End If
                res = False
            End If

            If String.IsNullOrWhiteSpace(pXLSFileName.Trim) = True Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein XLSX-Dateiname/-pfad angegeben, Funktion abgebrochen.")
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No XLSX-file/path defined, function cancelled.")
                End If
                res = False
            Else
                ' Existence is tested again at run time because the setter only warns.
                If My.Computer.FileSystem.FileExists(pXLSFileName) = False Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-Datei existiert nicht, Funktion abgebrochen.")
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-File does not exist, function cancelled.")
                    End If
                    res = False
                End If
            End If

            If String.IsNullOrWhiteSpace(pXLSTabName_ROOMLIST.Trim) = True Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Tabellenname für Raumliste nicht angegeben, Funktion abgebrochen.")
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Sheetname for room list not defined, function cancelled.")
                End If
                res = False
            End If
            If String.IsNullOrWhiteSpace(pXLSTabName_MATERIAL.Trim) = True Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Tabellenname für Material nicht angegeben, Funktion abgebrochen.")
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Sheetname for material not defined, function cancelled.")
                End If
                res = False
            End If
            If String.IsNullOrWhiteSpace(pXLSTabName_TEMPLATE.Trim) = True Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Tabellenname für Template/Vorlage nicht angegeben, Funktion abgebrochen.")
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Sheetname for template not defined, function cancelled.")
                End If
                res = False
            End If

            'open xlsx
            Dim XlsPkg As OfficeOpenXml.ExcelPackage = Nothing
            ' These stay Nothing when not found. The counter below tells whether all three were
            ' matched.
            Dim XlsSheet_Roomlist As OfficeOpenXml.ExcelWorksheet = Nothing
            Dim XlsSheet_Material As OfficeOpenXml.ExcelWorksheet = Nothing
            Dim XlsSheet_Template As OfficeOpenXml.ExcelWorksheet = Nothing

            If res = True Then
                Try
                    ' Opens the workbook in memory. Nothing is written to the file until Save at
                    ' the end of a successful run.
                    XlsPkg = New OfficeOpenXml.ExcelPackage(New System.IO.FileInfo(pXLSFileName))

                    ' Sheet names are matched ignoring case, and the loop stops as soon as all
                    ' three are found.
                    Dim SheetFoundCounter As Integer = 0
                    For Each sheet As OfficeOpenXml.ExcelWorksheet In XlsPkg.Workbook.Worksheets
                        With sheet
                            Select Case .Name.ToUpper
                                Case pXLSTabName_ROOMLIST.ToUpper
                                    XlsSheet_Roomlist = sheet
                                    SheetFoundCounter += 1
                                Case pXLSTabName_MATERIAL.ToUpper
                                    XlsSheet_Material = sheet
                                    SheetFoundCounter += 1
                                Case pXLSTabName_TEMPLATE.ToUpper
                                    XlsSheet_Template = sheet
                                    SheetFoundCounter += 1
                            End Select
                            If SheetFoundCounter = 3 Then Exit For
                        End With
                    Next
                    ' Names the missing roles, for example 'MATERIAL,TEMPLATE' when only the room
                    ' list exists.
                    If SheetFoundCounter < 3 Then
                        Dim missingSheets As String = ""
                        If XlsSheet_Roomlist Is Nothing Then missingSheets &= "ROOMLIST,"
                        If XlsSheet_Material Is Nothing Then missingSheets &= "MATERIAL,"
                        If XlsSheet_Template Is Nothing Then missingSheets &= "TEMPLATE,"
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Eine oder mehrere Tabellen in XLSX-Datei nicht vorhanden (" & missingSheets.TrimEnd(",") & ").")
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("One or more sheets missing inside XLSX-file (" & missingSheets.TrimEnd(",") & ").")
                        End If
                        res = False
                    End If

                Catch ex As Exception
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zugriff auf XLSX-Datei.", ex)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error accessing XLSX-file.", ex)
                    End If
                    res = False
                End Try
            End If

            'read Excel list and materialreport
            If res = True Then

                ' The material list must be loaded here, before any CadMatEntityItem is built,
                ' because that constructor calls findItem.
                If res = True Then res = XlsRoomListItem.getXlsContent(XlsSheet_Roomlist)
                If res = True Then res = XlsMaterialListItem.getXlsContent(XlsSheet_Material)

            End If

            '-----------------------EVALUATE ITEMS----------------------------------------------------------------
            If res = True Then

                Dim ActTransaction As Transaction = Nothing
                Dim DocLck As DocumentLock = Nothing

                Try

                    ' The lock and the transaction are held for the whole scan and export and
                    ' released in Finally.
                    DocLck = AcadDoc.LockDocument()
                    ActTransaction = AcadDoc.Database.TransactionManager.StartTransaction()

                    'get blockrefs in modelspace
                    Dim RoomItem As RoomEntItem = Nothing
                    ' Empties the shared table so rows from an earlier run are not exported again.
                    CadMatEntityItem.resetTable()

                    Dim CadMatList As New List(Of CadMatEntityItem)

                    ' Both passes walk model space opened for read only.
                    Dim AcadDoc_MS As BlockTableRecord = getModelSpace(ActTransaction, AcadDoc.Database, OpenMode.ForRead)
                    If res = True Then
                        ' First pass: find the one room block reference on the room layer. Its
                        ' attributes supply project, deck, room number and name for every material
                        ' row, so finding a second one stops the run.
                        For Each ObjId As ObjectId In AcadDoc_MS
                            If ObjId.IsValid = True AndAlso ObjId.IsErased = False Then
                                If ObjId.ObjectClass.DxfName.ToUpper = "INSERT" Then
                                    Dim Ent As Entity = ActTransaction.GetObject(ObjId, OpenMode.ForRead)
                                    ' The layer must equal the room layer, ignoring case. The
                                    ' block name of the reference is then checked against the
                                    ' ';'-separated room block names.
                                    If Ent.Layer.ToUpper = pRoomBlockLayer.ToUpper AndAlso CBoxToolsCAD.isStringPartOfList(getBlockName(ActTransaction, Ent, True), pRoomBlockName.Split(";"c), False) Then
                                        If RoomItem Is Nothing Then
                                            ' The room block's attributes are read only here. A
                                            ' later match never builds another RoomEntItem.
                                            RoomItem = New RoomEntItem(Ent, ActTransaction)
                                        Else
                                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Mehr als ein Raumblock vorhanden (nicht zulässig), Funktion abgebrochen.")
                                            Else
                                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("More than one room block found (not allowed), function cancelled.")
                                            End If
                                            ' The scan continues after this, so each extra room
                                            ' block adds the same message.
                                            res = False
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If

                    'get other material blocks and polylines
                    If res = True AndAlso RoomItem IsNot Nothing Then
                        ' Second pass, only when a room block exists: collect polylines and material
                        ' block references whose layer starts with the material prefix.
                        For Each ObjId As ObjectId In AcadDoc_MS
                            Dim Ent As Entity = Nothing
                            If ObjId.IsValid = True AndAlso ObjId.IsErased = False Then
                                ' Skips the room block itself, recognised by its handle.
                                If ObjId.Handle.Value <> RoomItem.EntHandle.Value Then
                                    ' DXF class names containing POLYLI cover both LWPOLYLINE and
                                    ' POLYLINE entities.
                                    If ObjId.ObjectClass.DxfName.ToUpper Like "*POLYLI*" Then
                                        Ent = ActTransaction.GetObject(ObjId, OpenMode.ForRead)
                                    ElseIf ObjId.ObjectClass.DxfName.ToUpper = "INSERT" Then
                                        Ent = ActTransaction.GetObject(ObjId, OpenMode.ForRead)
                                        ' Block references are kept only when their name matches a
                                        ' material block name. Any other entity class is ignored.
                                        If Not CBoxToolsCAD.isStringPartOfList(getBlockName(ActTransaction, Ent, True), pMaterialBlockName.Split(";"c), False) Then Ent = Nothing
                                    Else
                                        'n/a
                                    End If
                                    If Ent IsNot Nothing Then
                                        ' Trailing separators are removed from the prefix and '_'
                                        ' is appended before the test, which ignores case. So
                                        ' 'LGC_214_Weightcalculation_' becomes
                                        ' 'LGC_214_WEIGHTCALCULATION_'.
                                        If Ent.Layer.ToUpper.StartsWith(pMaterialLayerNamePrefix.TrimEnd(pMaterialLayerSplitChar).ToUpper & "_") Then

                                            ' Invalid items are reported by handle but do not stop
                                            ' the run. Only valid ones are collected and counted
                                            ' below.
                                            Dim MatItem As New CadMatEntityItem(Ent, RoomItem, pMaterialLayerNamePrefix, pMaterialLayerSplitChar)
                                            If MatItem.isValid = True Then
                                                CadMatList.Add(MatItem)
                                            Else
                                                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine gültige Kategorie oder Material über Layer gegeben (Handle: &h" & Hex(ObjId.Handle.Value) & ").")
                                                Else
                                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No valid category or material defined by layer name (Handle: &h" & Hex(ObjId.Handle.Value) & ").")
                                                End If
                                            End If

                                        End If
                                    End If
                                End If
                            End If
                            If res = False Then Exit For
                        Next
                    End If

                    If res = True AndAlso RoomItem Is Nothing OrElse RoomItem.isValid = False Then
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Raumblock vorhanden oder auswertbar, Funktion abgebrochen.")
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No room block found or valid, function cancelled.")
                        End If
                        res = False
                    End If
                    ' At least one valid material item is needed to build the sheet.
                    If res = True AndAlso CadMatList.Count <= 0 Then
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Materialblöcke/-polylinien vorhanden, Funktion abgebrochen.")
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No material blocks/polylines found, function cancelled.")
                        End If
                        res = False
                    End If

                    ' Stays Nothing unless the result sheet is found or created below.
                    Dim XlsCategorySheet As OfficeOpenXml.ExcelWorksheet = Nothing
                    If res = True Then
                        If res = True Then

                            ' The result sheet is named after the room, for example '101_Galley'.
                            Dim destSheetName As String = RoomItem.getXlsSheetName

                            'create and add result-worksheet
                            For Each Sheet As OfficeOpenXml.ExcelWorksheet In XlsPkg.Workbook.Worksheets
                                ' Looks for an existing sheet with that name, ignoring case.
                                If Sheet.Name.ToUpper = destSheetName.ToUpper Then
                                    XlsCategorySheet = Sheet
                                    Exit For
                                End If
                            Next
                            ' With overwrite on, the old sheet is removed from the workbook and
                            ' disposed, so a fresh copy is made below.
                            If XlsCategorySheet IsNot Nothing AndAlso pXLSTabResultOverwrite = True Then
                                XlsPkg.Workbook.Worksheets.Delete(XlsCategorySheet)
                                XlsCategorySheet.Dispose()
                                XlsCategorySheet = Nothing
                            End If
                            If XlsCategorySheet Is Nothing Then
                                ' The result sheet starts as a copy of the template, so its header
                                ' rows and formatting come with it.
                                XlsCategorySheet = XlsPkg.Workbook.Worksheets.Copy(pXLSTabName_TEMPLATE, destSheetName)
                                res = True
                            Else
                                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-Zieltabelle existiert bereits, Funktion abgebrochen.")
                                Else
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-destination sheet already exists, function cancelled.")
                                End If
                                res = False
                            End If
                        End If

                    End If

                    If res = True Then

                        'add items to XLSX
                        Dim XlsRowID As Integer = 7 'first 6 rows inside template are used for header
                        ' Sorting by category and then material type puts rows of the same
                        ' category together, with equal material types next to each other. The
                        ' grouping below relies on this order.
                        Dim myView As New DataView(CadMatEntityItem.CadMatEntitiesTable)
                        myView.Sort = "CATEGORY ASC,MATTYPE ASC"
                        Dim lastKey As String = ""
                        Dim lastAttrKey As String = ""
                        Dim lastCatCount As Integer = 0
                        Dim lastItemCount As Integer = 1
                        Dim lastCatInXLSID As Integer = 0
                        Dim listCatRowsInXLS As New List(Of Integer)
                        Dim ViewRowIndex As Integer
                        ' Example trace with sorted rows (FLOOR,Tile), (FLOOR,Tile), (WALL,Steel).
                        ' Row 7 gets header '1 FLOOR', row 8 gets line '1.1 Tile', and K7 becomes
                        ' =SUM(K8:K8). The second Tile adds its quantities into row 8. WALL then
                        ' gives header '2 WALL' in row 9, line '2.1 Steel' in row 10 and K9
                        ' =SUM(K10:K10). The grand total in K6 becomes =K7+K9.
                        While ViewRowIndex < myView.Count

                            Dim ViewRow As DataRow = myView(ViewRowIndex).Row
                            ' Back reference stored by CadMatEntityItem in each row.
                            Dim iInst As CadMatEntityItem = ViewRow("internalClassItem")

                            ' A new category starts here. The item counter is reset to 0 so the
                            ' first line becomes n.1, and template row 7 is copied as the header
                            ' format for columns A to L.
                            If lastKey <> iInst.Category Then
                                lastCatCount += 1
                                lastItemCount = 0
                                'copy category-header from template-sheet to new xlsx-sheet
                                XlsSheet_Template.Cells(7, 1, 7, 12).Copy(XlsCategorySheet.Cells(XlsRowID, 1, XlsRowID, 12))
                                ' Writes the category number and name into columns E and F of the
                                ' copied header.
                                iInst.writeItemToXLSX_CategoryHeaderLine(XlsCategorySheet, XlsRowID, lastCatCount)
                                lastKey = iInst.Category
                                ' Kept so that each later line of this category can rewrite the
                                ' header's sum.
                                lastCatInXLSID = XlsRowID
                                listCatRowsInXLS.Add(XlsRowID)
                                XlsRowID += 1
                            End If

                            ' A new row key starts a new sheet line styled like template row 8.
                            ' The header sum is rewritten each time to end at this line, so after
                            ' the category's last line it covers all of them.
                            If lastAttrKey <> iInst.XlsRowKey Then
                                lastItemCount += 1
                                'copy null-template-line from template-sheet to new xlsx-sheet as first line after category-headerline
                                XlsSheet_Template.Cells(8, 1, 8, 12).Copy(XlsCategorySheet.Cells(XlsRowID, 1, XlsRowID, 12))

                                'write category-sum into header-line
                                XlsCategorySheet.Cells(lastCatInXLSID, 11).Formula = "=SUM(K" & (lastCatInXLSID + 1).ToString & ":K" & XlsRowID.ToString & ")"

                                ' Writes a fresh line numbered with the category and item
                                ' counters, so the third material of the second category becomes
                                ' '2.3'.
                                iInst.writeItemToXLSX(XlsCategorySheet, XlsRowID, False, lastCatCount, lastItemCount)

                                lastAttrKey = iInst.XlsRowKey
                                XlsRowID += 1
                            Else
                                ' The key matches the line just written, so the quantities are
                                ' added into that line (XlsRowID - 1) instead of starting a new
                                ' one.
                                iInst.writeItemToXLSX(XlsCategorySheet, (XlsRowID - 1), True, lastCatCount, lastItemCount)
                            End If

                            ViewRowIndex += 1
                        End While

                        ' The project goes into C1 and today's date, as yyyy-MM-dd, into C2 of the
                        ' result sheet.
                        XlsCategorySheet.SetValue(1, 3, RoomItem.Project)

                        XlsCategorySheet.SetValue(2, 3, Format(Now, "yyyy-MM-dd"))

                        'write grand-total into header-line
                        Dim strFormula As String = "="
                        ' Adds the K cell of each category header, and TrimEnd then drops the last
                        ' '+'. Rows 7 and 9 give =K7+K9 in K6.
                        For Each RowID As Integer In listCatRowsInXLS
                            strFormula &= "K" & RowID.ToString & "+"
                        Next
                        XlsCategorySheet.Cells(6, 11).Formula = strFormula.TrimEnd("+")


                        ' The workbook file is written only here. Every failure path disposes the
                        ' package without saving and leaves the file unchanged. Setting the
                        ' package to Nothing stops the final Dispose from running again.
                        XlsPkg.Save()
                        XlsPkg.Dispose()
                        XlsPkg = Nothing
                    End If

                Catch ex As Exception
                    ' Any exception during the scan or the export ends here with False.
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Attribut-Befüllen aus Polygoneigenschaften aufgetreten!")
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error occured during evaluating polygon properties and saving to attributes!")
                    End If
                    res = False
                Finally
                    ' The transaction is disposed without a commit, since the run only reads the
                    ' drawing.
                    If ActTransaction IsNot Nothing Then
                        ActTransaction.Dispose()
                        ActTransaction = Nothing
                    End If
                    If DocLck IsNot Nothing Then
                        DocLck.Dispose()
                    End If
                End Try

            End If

        ' Releases the package when an earlier stage stopped the run before saving.
        If XlsPkg IsNot Nothing Then XlsPkg.Dispose()
        Return res
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty cell and trimmed text otherwise. The isValid checks treat both
    ''' Nothing and empty text as missing.
    ''' </summary>
    Private Shared Function getXlsValue_STR(ByRef Sheet As OfficeOpenXml.ExcelWorksheet, RowID As Integer, ColID As Integer) As String
        Dim Res As String = Nothing
        Dim tmpVal = Sheet.GetValue(RowID, ColID)
        If tmpVal IsNot Nothing Then
            Res = tmpVal.ToString.Trim
        End If
        Return Res
    End Function
    ''' <summary>
    ''' Returns -1 for an empty cell. Otherwise Val reads a leading number with '.' as the decimal
    ''' mark, so '12.5 kg' gives 12.5 and text without a leading number gives 0.
    ''' </summary>
    Private Shared Function getXlsValue_DBL(ByRef Sheet As OfficeOpenXml.ExcelWorksheet, RowID As Integer, ColID As Integer) As Double
        Dim Res As Double = -1
        Dim tmpVal = Sheet.GetValue(RowID, ColID)
        If tmpVal IsNot Nothing Then
            Res = Val(tmpVal)
        End If
        Return Res
    End Function
    Private Shared Function getXlsValue_INT(ByRef Sheet As OfficeOpenXml.ExcelWorksheet, RowID As Integer, ColID As Integer) As Integer
        Dim Res As Integer = -1
        Dim tmpVal = Sheet.GetValue(RowID, ColID)
        If tmpVal IsNot Nothing Then
            Res = Val(tmpVal)
        End If
        Return Res
    End Function

    ''' <summary>
    ''' The settings below appear in a property grid under Function-Details. The name filter setters
    ''' store the value as given, and the run trims it only for its emptiness checks.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Room Block-Layer")>
    <System.ComponentModel.Description("Layer filter for room block, wildchar '?' and '*' allowed, multiple names separated with semicolon ';'." & vbCrLf & "Layername der Raumblöcke, Wildchar '?' und '*' zulässig, Mehrfachangaben durch ';' getrennt anzugeben.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property RoomBlockLayer As String
        Get
            Return pRoomBlockLayer
        End Get
        Set(value As String)
            pRoomBlockLayer = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Room Block-Name")>
    <System.ComponentModel.Description("Name of block used as room block, wildchar '?' and '*' allowed, multiple names separated with semicolon ';'." & vbCrLf & "Blockname der Blockeinfügungen für Raumblöcke, Wildchar '?' und '*' zulässig, Mehrfachangaben durch ';' getrennt anzugeben.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property RoomBlockName As String
        Get
            Return pRoomBlockName
        End Get
        Set(value As String)
            pRoomBlockName = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Material Block-Name")>
    <System.ComponentModel.Description("Name of block used as material block, wildchar '?' and '*' allowed, multiple names separated with semicolon ';'." & vbCrLf & "Blockname der Materialblöcke, Wildchar '?' und '*' zulässig, Mehrfachangaben durch ';' getrennt anzugeben.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property MaterialBlockName As String
        Get
            Return pMaterialBlockName
        End Get
        Set(value As String)
            pMaterialBlockName = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Material Layer-Name Prefix")>
    <System.ComponentModel.Description("Layername-Prefix for layers containing material definition blocks and polylines, wildchar '?' and '*' allowed, multiple names separated with semicolon ';'." & vbCrLf & "Layername-Prefix von Layern von Materialblöcken und/oder Materialpolylinien, Wildchar '?' und '*' zulässig, Mehrfachangaben durch ';' getrennt anzugeben.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property MaterialLayerNamePrefix As String
        Get
            Return pMaterialLayerNamePrefix
        End Get
        Set(value As String)
            pMaterialLayerNamePrefix = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("XLSX File")>
    <System.ComponentModel.Description("Excel Path-/Filename with source data and destination table" & vbCrLf & "Excel Datei mit Quelldaten und Zieltabelle")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_XLSX_OPEN), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property XLSFileName As String
        Get
            Return pXLSFileName
        End Get
        Set(value As String)
            ' The trimmed value is stored even when the checks below fail, and they only show a
            ' message box. For example, 'plan.xls' triggers the extension message and '.xlsx'
            ' alone triggers the missing-name message.
            pXLSFileName = value.Trim
            If value.Trim.Length = 0 OrElse value.Trim.ToUpper.Replace(".XLSX", "") = "" Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Dateiname 'XLSX File' nicht gültig/nicht angegeben.", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("Filename in 'XLSX File' not valid/not specified.", MsgBoxStyle.OkOnly)
                End If
            ElseIf pXLSFileName.ToUpper.EndsWith(".XLSX") = False Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Angegebener Dateiname 'XLSX File' ist kein gültiger Typ (zulässig: *.XLSX).", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("File specified in 'XLSX File' does not have an allowed extension (allowed: .XLSX).", MsgBoxStyle.OkOnly)
                End If
            ElseIf My.Computer.FileSystem.FileExists(value.Trim) = False Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Angegebener Dateiname 'XLSX File' existiert nicht.", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("File specified in 'XLSX File' does not exist.", MsgBoxStyle.OkOnly)
                End If
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Sheet Name - Roomlist")>
    <System.ComponentModel.Description("Excel Worksheet Name - Roomlist" & vbCrLf & "Excel Arbeitsblattname - Raumliste")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property XLSTabName_ROOMLIST As String
        Get
            Return pXLSTabName_ROOMLIST
        End Get
        Set(value As String)
            ' Sheet names are stored trimmed. An empty name only warns here, and the run stops on
            ' it later.
            pXLSTabName_ROOMLIST = value.Trim
            If value.Trim.Length = 0 Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("'Sheet Name - Roomlist' nicht angegeben.", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("'Sheet Name - Roomlist' not not specified.", MsgBoxStyle.OkOnly)
                End If
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Sheet Name - Material")>
    <System.ComponentModel.Description("Excel Worksheet Name - Material" & vbCrLf & "Excel Arbeitsblattname - Material")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property XLSTabName_MATERIAL As String
        Get
            Return pXLSTabName_MATERIAL
        End Get
        Set(value As String)
            pXLSTabName_MATERIAL = value.Trim
            If value.Trim.Length = 0 Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("'Sheet Name - Material' nicht angegeben.", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("'Sheet Name - Material' not not specified.", MsgBoxStyle.OkOnly)
                End If
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Sheet Name - Template")>
    <System.ComponentModel.Description("Excel Worksheet Name - Template to create the result" & vbCrLf & "Excel Arbeitsblattname - Vorlage zum Erstellen der Ergebnistabelle")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property XLSTabName_TEMPLATE As String
        Get
            Return pXLSTabName_TEMPLATE
        End Get
        Set(value As String)
            pXLSTabName_TEMPLATE = value.Trim
            If value.Trim.Length = 0 Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("'Sheet Name - Template' nicht angegeben.", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("'Sheet Name - Template' not not specified.", MsgBoxStyle.OkOnly)
                End If
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Sheet Result overwrite")>
    <System.ComponentModel.Description("Excel result overwrite, if already existing" & vbCrLf & "Excel Ergebnistabelle überschreiben, wennd diese schon existiert")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property XLSTabResultOverwrite As Boolean
        Get
            Return pXLSTabResultOverwrite
        End Get
        Set(value As Boolean)
            pXLSTabResultOverwrite = value
        End Set
    End Property

End Class
