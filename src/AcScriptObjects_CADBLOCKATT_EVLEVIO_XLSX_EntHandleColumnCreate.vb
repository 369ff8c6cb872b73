' Matches rows of an Excel worksheet to block references in the open drawing, and writes each
' matched block's handle and the drawing's file name back into that row. executeFunction checks
' activation and then calls EntHandleToXLSX. That method locks the document, opens a transaction,
' requests a selection set from the name and layer patterns, then opens the workbook with EPPlus
' and walks the data rows. Each row supplies X, Y, Z and a direction text, found through header
' names in the header row. returnDirVector turns the text into a unit vector, and isCorrectBlock
' compares the row with each block's insertion point and Z axis. The property-grid properties fill
' the private fields that choose the file, sheet, rows, columns and blocks.
Imports Bricscad.BoundaryRepresentation
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices

Imports TypedValue = Teigha.DatabaseServices.TypedValue
Imports DxfCode = Teigha.DatabaseServices.DxfCode

Imports CBoxToolsCAD.CBoxConstants
Imports System.Drawing.ColorConverter
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports System.IO
Imports OfficeOpenXml.DataValidation
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Reflection

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports Teigha.Geometry
Imports System.Linq
Imports Teigha.Colors
Imports TD_Mgd = Teigha.DatabaseServices
Imports BrxMgd = Bricscad.DatabaseServices
Imports System.Math

<Serializable>
Public Class AcScriptObjects_CADBLOCKATT_EVLEVIO_XLSX_EntHandleColumnCreate
    Inherits CBoxBase

    Private Const tDebug As Boolean = False

    ''' <summary>
    ''' Full path of the workbook that is opened, filled and saved in place. EntHandleToXLSX
    ''' requires it to be non-blank and to exist on disk.
    ''' </summary>
    Private pFilePath As String = ""
    ''' <summary>
    ''' Worksheet looked up by this name in the workbook. If no sheet has this name, the run stops
    ''' with a message.
    ''' </summary>
    Private pSheetName As String = "Tabelle 1"
    ''' <summary>
    ''' Layer pattern for the block selection. When blank it becomes "*", and semicolons are turned
    ''' into commas before use.
    ''' </summary>
    Private pBlockLayer As String = ""
    Private pBlockName As String = ""

    ''' <summary>
    ''' Fallback handle column, used when no header cell matches pColNameEntHandle. The file-name
    ''' column is always this value + 1 and the reference-file column + 2. With the default 28,
    ''' these are columns AB, AC and AD.
    ''' </summary>
    Private pColNumHandle As Integer = 28
    ''' <summary>
    ''' First data row scanned. Scanning runs through the last used row of the sheet.
    ''' </summary>
    Private pStartRow As Integer = 3
    Private pHeaderRow As Integer = 2

    ''' <summary>
    ''' Header text searched for the handle column. It is matched exactly, without trimming, unlike
    ''' the position headers.
    ''' </summary>
    Private pColNameEntHandle As String = "_EntHandle"
    Private pColNameEntFile As String = "_EntFileName"
    Private pColNameRefFile As String = "_RefFileName"

    ''' <summary>
    ''' Position and direction header texts, compared after trimming the header cell. Each data row
    ''' must hold a value under each of them.
    ''' </summary>
    Private pColNameXPos As String = "POS_X"
    Private pColNameYPos As String = "POS_Y"
    Private pColNameZPos As String = "POS_Z"
    Private pColNameDirection As String = "RICHTUNG"


    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' Both language branches return the same text.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                AcScriptItemName = "XLSX EntHandleColumnCreate"
            Else
                AcScriptItemName = "XLSX EntHandleColumnCreate"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The text keeps a literal {0} placeholder, which is not filled in here.
                AcScriptItemDescription = String.Concat(AcScriptItemGroupName, ": {0}" & vbCrLf & "XLSX EntHandleColumnCreate")
            Else
                AcScriptItemDescription = String.Concat(AcScriptItemGroupName, ": {0}" & vbCrLf & "XLSX EntHandleColumnCreate")
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            AcScriptItemGroupName = CBoxToolsCAD.CBoxConstants.CBoxGroupName_USERSPECLISTGC(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            AcScriptItemEnabled = True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                AcScriptItemName_DISPLAY = "XLSX EntHandleColumnCreate"
            Else
                AcScriptItemName_DISPLAY = "XLSX EntHandleColumnCreate"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        ' The long description is empty in both languages.
        Dim longDescription As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            longDescription = "" &
                    ""
        Else
            longDescription = "" &
                    ""
        End If
        AcScriptItemDescriptionsLong = longDescription
    End Function


    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            ' Semicolon-separated list of patterns; the first entry ends in a wildcard.
            Return "TORTERIO_*;EVLEVIO"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            DateFunctionIntroduction = "2022-07-27" 'yyyy-MM-dd
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            DateFunctionLastUpdate = "2023-05-08" 'yyyy-MM-dd
        End Get
    End Property


    'TORTERIORegApp
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

    Public Overrides Function initAssembly(Path As String) As Boolean
        ' Path is not used. The Try block cannot fail, so the result is always True.
        initAssembly = False

        Try
            initAssembly = True
        Catch ex As Exception
        End Try
    End Function


    Public Overrides Function executeFunction(AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        executeFunction = True

        ' Activation is checked against this assembly. When it is not activated, the user gets a
        ' message naming the registration app and the assembly, and the result is False.
        If Me.IsActivated([Assembly].GetExecutingAssembly) Then
            Dim acTransAction As TD_Mgd.Transaction = Nothing
            Dim acDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
            Try
                ' EntHandleToXLSX catches its own errors. This outer Catch only reports exceptions
                ' that escape it.
                executeFunction = EntHandleToXLSX(AcadDoc)

            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Fehler", ex, MsgTypes.All)
                Else
                    MessageAdd2("Error", ex, MsgTypes.All)
                End If
                executeFunction = False
            Finally
                ' acTransAction and acDocLock are never assigned in this method, so these
                ' disposals have nothing to release here.
                If acTransAction IsNot Nothing Then
                    acTransAction.Dispose()
                    acTransAction = Nothing
                End If
                If acDocLock IsNot Nothing Then acDocLock.Dispose()
            End Try
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & [Assembly].GetExecutingAssembly.GetName.Name & ").")
            Else
                MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & [Assembly].GetExecutingAssembly.GetName.Name & ").")
            End If
            executeFunction = False
        End If
    End Function

    ''' <summary>
    ''' Holds the document lock and a read transaction while it reads the model space blocks,
    ''' and only writes to the workbook. Returns False when no blocks, no workbook, no worksheet,
    ''' or an error stops the run.
    ''' </summary>
    Public Function EntHandleToXLSX(ByRef AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        ' Editor is needed for the selection set, and Database for the transaction and the file
        ' name written to the sheet.
        Dim AcadDB As Database = AcadDoc.Database
        Dim AcadEditor As Editor = AcadDoc.Editor
        Dim acDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing

        Dim acTransAction As TD_Mgd.Transaction = Nothing
        Dim acXlsPackage As ExcelPackage = Nothing
        Dim FuncSuccess As Boolean = True

        Dim acBlkTblRec As BlockTableRecord
        Dim strBlockName As String = ""
        Dim strBlockLayer As String = ""

        ' FuncSuccess is always True at this point, so this block always runs.
        If FuncSuccess Then
            Try
                ' The lock and the transaction are released in Finally, whether the run succeeds
                ' or fails.
                acDocLock = AcadDoc.LockDocument()

                acTransAction = AcadDoc.Database.TransactionManager.StartTransaction
                acBlkTblRec = getModelSpace(acTransAction, AcadDB, TD_Mgd.OpenMode.ForRead)

                ' A blank name means all blocks ("*"); a list such as "A;B" is passed on as "A,B".
                ' IIf returns Object, hence the ToString.
                strBlockName = IIf(String.IsNullOrWhiteSpace(pBlockName), "*", pBlockName.Replace(";", ",")).ToString
                strBlockLayer = IIf(String.IsNullOrWhiteSpace(pBlockLayer), "*", pBlockLayer.Replace(";", ",")).ToString

                Dim acSelSet As SelectionSet = getSelectionSet_ByBlockNames(AcadEditor, strBlockName, strBlockLayer, True)

                ' An empty or missing selection ends the run with a message and False. The
                ' workbook is not opened in that case.
                If acSelSet Is Nothing OrElse acSelSet.GetObjectIds.Length <= 0 Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Keine Blöcke Gefunden")
                    Else
                        MessageAdd2("No Blocks Found")
                    End If
                    FuncSuccess = False
                Else
                    ' The selected objects are opened through acTransAction. They stay valid only
                    ' while the transaction is alive, which covers the whole row loop.
                    Dim acEntCol As DBObjectCollection = SelectionSet_to_DBObjectCollection(acSelSet, acTransAction)

                    If Not String.IsNullOrWhiteSpace(pFilePath) AndAlso File.Exists(pFilePath) Then
                        ' EPPlus opens the existing file. Changes reach the disk only through
                        ' acXlsPackage.Save.
                        acXlsPackage = New ExcelPackage(New FileInfo(pFilePath))

                        Dim acXlsWorkSheet As ExcelWorksheet = acXlsPackage.Workbook.Worksheets(pSheetName)

                        If acXlsWorkSheet IsNot Nothing Then
                            ' The used range is taken once, before any header is written. The
                            ' columns added below are therefore beyond intXlsLastCol and are not
                            ' scanned as row data.
                            Dim intXlsLastRow As Integer = acXlsWorkSheet.Dimension.End.Row
                            Dim intXlsLastCol As Integer = acXlsWorkSheet.Dimension.End.Column

                            ' Starts at the configured column, and is overwritten if a header cell
                            ' in pHeaderRow equals pColNameEntHandle exactly.
                            Dim intColHandle As Integer = pColNumHandle

                            'Handle Spalte finden
                            For i As Integer = 1 To intXlsLastCol
                                ' The first matching column from the left wins. Cells without a
                                ' value are skipped.
                                If acXlsWorkSheet.GetValue(pHeaderRow, i) IsNot Nothing Then
                                    If acXlsWorkSheet.GetValue(pHeaderRow, i).ToString = pColNameEntHandle Then
                                        intColHandle = i
                                        Exit For
                                    End If
                                End If
                            Next

                            ' The handle header is written only when the search fell back to
                            ' pColNumHandle. The file-name and reference-file headers are always
                            ' written at pColNumHandle + 1 and + 2, even when the handle sits
                            ' elsewhere.
                            If intColHandle = pColNumHandle Then acXlsWorkSheet.SetValue(pHeaderRow, pColNumHandle, pColNameEntHandle)
                            acXlsWorkSheet.SetValue(pHeaderRow, pColNumHandle + 1, pColNameEntFile)
                            acXlsWorkSheet.SetValue(pHeaderRow, pColNumHandle + 2, pColNameRefFile)

                            ' Each row starts from zero coordinates, no direction, and "all
                            ' filled" set to True. A row with none of the four headers present
                            ' keeps True and is still matched with these defaults.
                            For intCurXlsRow As Integer = pStartRow To intXlsLastRow
                                Dim dblPosX As Double = 0, dblPosY As Double = 0, dblPosZ As Double = 0
                                Dim vecDir As Vector3d = Nothing
                                Dim blnAllValueFilled As Boolean = True
                                Dim intNumProperties As Integer = 0

                                ' An exception in one row is reported and the loop moves on to the
                                ' next row. The workbook is still saved at the end.
                                Try
                                    For intXlsCol As Integer = 1 To intXlsLastCol
                                        ' Position headers are read from HeaderRow, like the
                                        ' handle header.
                                        Dim ObjHeader As Object = acXlsWorkSheet.GetValue(pHeaderRow, intXlsCol)

                                        ' An empty position or direction cell clears
                                        ' blnAllValueFilled, so the row is skipped.
                                        If ObjHeader IsNot Nothing Then
                                            Select Case ObjHeader.ToString.Trim
                                                Case pColNameXPos
                                                    If Not String.IsNullOrWhiteSpace(Convert.ToString(acXlsWorkSheet.GetValue(intCurXlsRow, intXlsCol))) Then
                                                        ' Val reads the leading numeric part of a text,
                                                        ' using a period as the decimal separator. For
                                                        ' example, "12.5 m" gives 12.5 and "abc" gives 0.
                                                        dblPosX = Val(acXlsWorkSheet.GetValue(intCurXlsRow, intXlsCol))
                                                        intNumProperties += 1
                                                    Else
                                                        blnAllValueFilled = False
                                                    End If
                                                Case pColNameYPos
                                                    If Not String.IsNullOrWhiteSpace(Convert.ToString(acXlsWorkSheet.GetValue(intCurXlsRow, intXlsCol))) Then
                                                        dblPosY = Val(acXlsWorkSheet.GetValue(intCurXlsRow, intXlsCol))
                                                        intNumProperties += 1
                                                    Else
                                                        blnAllValueFilled = False
                                                    End If
                                                Case pColNameZPos
                                                    If Not String.IsNullOrWhiteSpace(Convert.ToString(acXlsWorkSheet.GetValue(intCurXlsRow, intXlsCol))) Then
                                                        dblPosZ = Val(acXlsWorkSheet.GetValue(intCurXlsRow, intXlsCol))
                                                        intNumProperties += 1
                                                    Else
                                                        blnAllValueFilled = False
                                                    End If
                                                Case pColNameDirection
                                                    If Not String.IsNullOrWhiteSpace(Convert.ToString(acXlsWorkSheet.GetValue(intCurXlsRow, intXlsCol))) Then
                                                        ' The row is kept only if the text is one of the six
                                                        ' axis codes. The returned Boolean replaces
                                                        ' blnAllValueFilled directly.
                                                        blnAllValueFilled = returnDirVector(acXlsWorkSheet.GetValue(intCurXlsRow, intXlsCol).ToString, vecDir)
                                                        intNumProperties += 1
                                                    Else
                                                        blnAllValueFilled = False
                                                    End If
                                            End Select
                                        End If

                                        ' Scanning stops at the first empty or unusable value or
                                        ' once all four values are read, so columns after that
                                        ' point in the row are never looked at.
                                        If Not blnAllValueFilled Then
                                            Exit For
                                        ElseIf intNumProperties = 4 Then
                                            Exit For
                                        End If

                                    Next

                                    If blnAllValueFilled Then
                                        ' Spreadsheet values are used unrounded here.
                                        ' isCorrectBlock rounds only the block side, so a cell
                                        ' must hold at most four decimals to match.
                                        Dim BlockPosition As Point3d = New Point3d(dblPosX, dblPosY, dblPosZ)
                                        Dim IsFound As Boolean = False

                                        ' Each selected object is cast to BlockReference. Only the
                                        ' first block that matches gets its handle written, even
                                        ' if several blocks share the same position and direction.
                                        For Each ent As BlockReference In acEntCol
                                            If isCorrectBlock(ent, BlockPosition, vecDir) Then
                                                ' Handle.Value is a Long written as uppercase hex
                                                ' with a "&h" prefix. For example, 255 is written as
                                                ' "&hFF".
                                                acXlsWorkSheet.SetValue(intCurXlsRow, intColHandle, "&h" & Hex(ent.Handle.Value))
                                                ' The drawing's file name always goes to
                                                ' pColNumHandle + 1, independent of where the handle
                                                ' column was found.
                                                acXlsWorkSheet.SetValue(intCurXlsRow, pColNumHandle + 1, AcadDoc.Database.Filename)
                                                IsFound = True
                                                Exit For
                                            End If
                                        Next

                                        ' A row without a matching block keeps whatever handle and
                                        ' file name it already held.
                                        If Not IsFound Then
                                            Debug.Print("xxxxxxx")
                                        End If
                                    End If
                                Catch ex As Exception
                                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        MessageAdd2("", ex, MsgTypes.All)
                                    Else
                                        MessageAdd2("", ex, MsgTypes.All)
                                    End If
                                End Try


                            Next

                            ' Saved before the transaction commits. The commit only ends the read
                            ' transaction, since the drawing itself is not changed.
                            acXlsPackage.Save()
                        Else
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                MessageAdd2("Arbeitsblatt '" & pSheetName & "' nicht gefunden.")
                            Else
                                MessageAdd2("Worksheet '" & pSheetName & "' not found.")
                            End If
                            ' A missing sheet or file sets FuncSuccess to False, so the
                            ' transaction is disposed without a commit.
                            FuncSuccess = False
                        End If
                    Else
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            MessageAdd2("Excel Datei '" & pFilePath & "' nicht gefunden")
                        Else
                            MessageAdd2("Excel Template '" & pFilePath & "' not Found")
                        End If
                        FuncSuccess = False
                    End If
                End If

                If FuncSuccess Then
                    acTransAction.Commit()
                End If

            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Funktion fehlgeschlagen", ex, MsgTypes.All)
                Else
                    MessageAdd2("Error running function", ex, MsgTypes.All)
                End If
                FuncSuccess = False
            Finally
                ' Disposal order is transaction, then document lock, then the Excel package. The
                ' transaction must end while the lock is still held.
                If acTransAction IsNot Nothing Then
                    acTransAction.Dispose()
                    acTransAction = Nothing
                End If
                If acDocLock IsNot Nothing Then
                    acDocLock.Dispose()
                    acDocLock = Nothing
                End If
                If acXlsPackage IsNot Nothing Then acXlsPackage.Dispose()
            End Try

        End If

        ' The result is False after any reported problem in the steps above; a failing single row
        ' does not change it.
        EntHandleToXLSX = FuncSuccess
    End Function

    ''' <summary>
    ''' Maps a direction text to a unit axis vector through the ByRef Vector argument. The
    ''' comparison is case-insensitive but not trimmed, so "(+x)" is accepted and " (+X)" is
    ''' rejected.
    ''' </summary>
    Private Function returnDirVector(DirString As String, ByRef Vector As Vector3d) As Boolean
        returnDirVector = True

        'Control Structure SELECT
        Select Case DirString.ToUpper

            Case "(-X)"
                Vector = New Vector3d(-1, 0, 0)

            Case "(+X)"
                Vector = New Vector3d(1, 0, 0)

            Case "(-Y)"
                Vector = New Vector3d(0, -1, 0)

            Case "(+Y)"
                Vector = New Vector3d(0, 1, 0)

            Case "(-Z)"
                Vector = New Vector3d(0, 0, -1)

            Case "(+Z)"
                Vector = New Vector3d(0, 0, 1)

            ' Unknown text returns False and leaves Vector unchanged.
            Case Else
                returnDirVector = False
        End Select

        'End Control Structure SELECT
    End Function


    ''' <summary>
    ''' A block matches when its insertion point, rounded to four decimals per axis, equals Position
    ''' exactly, and its block transform's Z axis points the same way as Dir. For example, X =
    ''' 1.23456 rounds to 1.2346, so the cell must read 1.2346. Math.Round rounds halves to the
    ''' nearest even digit.
    ''' </summary>
    Private Function isCorrectBlock(BlockRef As BlockReference, Position As Point3d, Dir As Vector3d) As Boolean
        isCorrectBlock = False
        Dim BlkRefPoint As Point3d = BlockRef.Position
        ' The Z axis of the block transform includes rotation and mirroring of the insert, not
        ' just its normal vector.
        Dim BlkRefCoordinateSystem3d As CoordinateSystem3d = BlockRef.BlockTransform.CoordinateSystem3d

        If Round(BlkRefPoint.X, 4) = Position.X Then
            If Round(BlkRefPoint.Y, 4) = Position.Y Then
                If Round(BlkRefPoint.Z, 4) = Position.Z Then
                    ' IsCodirectionalTo uses the library's default tolerance. It accepts
                    ' same-direction vectors of any length, and rejects opposite ones such as (-Z)
                    ' against (+Z).
                    If BlkRefCoordinateSystem3d.Zaxis.IsCodirectionalTo(Dir) Then
                        isCorrectBlock = True
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Rounds every element of the matrix's array form to roundDigits places, then builds a new
    ''' matrix from those values.
    ''' </summary>
    Private Function roundMatrix(Mat3D As Matrix3d, roundDigits As Integer) As Matrix3d
        Dim vals() As Double = Mat3D.ToArray
        For i As Integer = LBound(vals) To UBound(vals)
            vals(i) = Round(vals(i), roundDigits)
        Next
        roundMatrix = New Matrix3d(vals)
    End Function

    <Browsable(True)>
    <DisplayName("File Path")>
    <Description("Excel Vorlagedatei Pfad" & vbCrLf &
                 "Excel Template Path")>
    <Category("Function-Details")>
    <Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_XLSX_CREATE), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property FilePath As String
        Get
            Return pFilePath
        End Get
        Set(value As String)
            ' The trimmed value is stored before it is checked. Invalid names only raise a message
            ' box and are kept.
            pFilePath = value.Trim
            ' A bare ".xlsx" becomes empty after removing the extension, so it counts as not
            ' specified. A name without the .XLSX ending triggers the extension message.
            If value.Trim.Length = 0 OrElse value.Trim.ToUpper.Replace(".XLSX", "") = "" Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Dateiname 'FileName (to read from)' nicht gültig/nicht angegeben.")
                Else
                    MsgBox("Filename in 'FileName (to read from)' not valid/not specified.")
                End If
            ElseIf Not pFilePath.ToUpper.EndsWith(".XLSX") Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Angegebener Dateiname 'FileName (to read from)' ist kein gültiger Typ (zulässig: *.XLSX).")
                Else
                    MsgBox("File specified in 'FileName (to read from)' does not have an allowed extension (allowed: .XLSX).")
                End If
            ElseIf My.Computer.FileSystem.FileExists(value.Trim) = False Then
                Exit Property
            End If
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Sheet Name")>
    <Description("Excel Vorlagedatei Arbeitsblattname" & vbCrLf &
                 "Excel Template Worksheet Name")>
    <Category("Function-Details")>
    Public Property SheetName As String
        Get
            Return pSheetName
        End Get
        Set(value As String)
            ' Stored trimmed even when empty, while the message shows the untrimmed input. An
            ' empty name later fails the worksheet lookup.
            pSheetName = value.Trim
            If value.Trim.Length = 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Arbeitsblattname '" & value & "' nicht gültig/nicht angegeben.")
                Else
                    MsgBox("Sheetname in '" & value & "' not valid/not specified.")
                End If
            End If
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Block Layer")>
    <Description("Template Block Layer" & vbCrLf &
                 "Template Block Layer")>
    <Category("Function-Details")>
    Public Property BlockLayer As String
        Get
            Return pBlockLayer
        End Get
        Set(value As String)
            ' Stored as typed. Blank means all layers, and semicolons work as list separators at
            ' run time.
            pBlockLayer = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Block Name")>
    <Description("Template Block Name" & vbCrLf &
                 "Template Block Name")>
    <Category("Function-Details")>
    Public Property BlockName As String
        Get
            Return pBlockName
        End Get
        Set(value As String)
            ' Stored as typed. Blank means all block names, and semicolons work as list separators
            ' at run time.
            pBlockName = value
        End Set
    End Property


    <Browsable(True)>
    <DisplayName("Handle Column")>
    <Description("Handle Column" & vbCrLf &
                 "Handle Column")>
    <Category("Function-Details")>
    Public Property HandleColumn As Integer
        Get
            Return pColNumHandle
        End Get
        Set(value As Integer)
            ' Not checked. The value and the two columns after it are written to directly, so it
            ' must leave room for + 2 within the sheet.
            pColNumHandle = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("StartRow")>
    <Description("StartRow" & vbCrLf &
                 "StartRow")>
    <Category("Function-Details")>
    Public Property StartRow As Integer
        Get
            Return pStartRow
        End Get
        Set(value As Integer)
            ' Rows from this value to the last used row are scanned. If it is greater than the
            ' last used row, nothing is matched, but the headers are still written and the file is
            ' saved.
            pStartRow = value
        End Set
    End Property


    <Browsable(True)>
    <DisplayName("Header Row")>
    <Description("StartRow" & vbCrLf &
                 "StartRow")>
    <Category("Function-Details")>
    Public Property HeaderRow As Integer
        Get
            Return pHeaderRow
        End Get
        Set(value As Integer)
            ' The handle search and all position and direction headers are read from this row. It
            ' should lie above StartRow so that the header row is not also read as data.
            pHeaderRow = value
        End Set
    End Property



End Class
