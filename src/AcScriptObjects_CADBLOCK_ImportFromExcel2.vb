' Reads points from a worksheet of an Excel workbook and inserts one block reference per row into
' the model space of the active drawing. Each block is placed on the layer named in its row, gets
' attribute values from configured columns, and is colored by the interval its scaled Z value
' falls into. executeFunction checks module activation and calls importFromExcel. That method
' validates settings with checkSettings, resolves and opens the file, and collects distinct layer
' names with parseLayers. It then shows them in a modal grid where a scale per layer is entered.
' After confirmation, insertBlocks maps attribute columns with parseColNumbers, reads rows into
' BlockInsert records with blocksFromSheet, and writes everything in one transaction that is
' committed only if every row succeeds.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Drawing
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput


Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports CBoxToolsCAD.CBoxConstants
Imports Teigha.DatabaseServices

Imports OfficeOpenXml
Imports System.IO
Imports CBoxToolsCAD.CBoxTypeConverters
Imports System.Windows.Forms
Imports System.Drawing.Design


''' <summary>
''' Marked Serializable so the settings fields travel with the object; the two NonSerialized fields
''' below hold runtime objects (a worksheet and the dialog) and are left out.
''' </summary>
<Serializable()> _
Public Class AcScriptObjects_CADBLOCK_ImportFromExcel2
    Inherits CBoxBase

    ''' <summary>
    ''' Default name of the block definition that insertBlocks looks up through BlockName; if no
    ''' valid definition of that name is found, nothing is inserted and the run fails.
    ''' </summary>
    Private pBlockName As String = "CBoxBlock_CIRCLE_ID"
    Private pBlockLayerName As String = "CBoxExcelPnt"
    ''' <summary>
    ''' Preferred workbook path; when it is blank or the file does not exist, importFromExcel falls
    ''' back to the path returned by getFileNameXLSX.
    ''' </summary>
    Private pSourceFilePath As String = ""
    ''' <summary>
    ''' Decides how every column setting is read: True means the text is matched against row 1 and
    ''' data starts at row 2, False means a 1-based column number with data from row 1.
    ''' </summary>
    Private pHasColumnHeader As Boolean = False
    ''' <summary>
    ''' Attribute mapping text "Col|Tag;Col|Tag", checked by checkSettings and parsed by
    ''' parseColNumbers; for example "3|NAME;5|DIAM" copies column 3 into tag NAME and column 5 into
    ''' tag DIAM.
    ''' </summary>
    Private pAttributes As String = ""

    ''' <summary>
    ''' Resolved separately by parseLayers and by blocksFromSheet; both read the same column, so
    ''' every layer name a row carries has a scale entry after the dialog.
    ''' </summary>
    Private pLayerColumn As String = ""
    Private pXCoordCol As String = ""
    Private pYCoordCol As String = ""
    Private pZCoordCol As String = ""
    ''' <summary>
    ''' Multiplies every Z value before insertion and before the color lookup; the ZScaleFactor
    ''' setter refuses 0, so the value starts and stays non-zero.
    ''' </summary>
    Private pZScaleFactor As Double = 1


    ''' <summary>
    ''' Header texts of the two grid columns built in importFromExcel; column 0 holds the layer name
    ''' and column 1 the scale read back after the dialog closes.
    ''' </summary>
    Private pDGVLayerHeader As String = "Layer"
    Private pDGVDiameterHeader As String = "Skalierung"

    Private pAttributColumnDict As Dictionary(Of Integer, String)

    <NonSerialized()>
    Private pSheet As ExcelWorksheet

    ''' <summary>
    ''' Created anew on each import run and disposed after the dialog, so it is never part of the
    ''' persisted settings.
    ''' </summary>
    <NonSerialized()>
    Private pAppForm As F_Excel_ImportFromExcel2 = Nothing

    'comparision intervals
    Private pStart1 As Double
    ''' <summary>
    ''' Bounds are inclusive, and either may be the larger one because assignColor tests both
    ''' orders. All six default to 0, so with unchanged settings a Z of exactly 0 falls into
    ''' interval 1 and every other Z gets black.
    ''' </summary>
    Private pEnd1 As Double

    Private pStart2 As Double
    Private pEnd2 As Double

    Private pStart3 As Double
    Private pEnd3 As Double

    ''' <summary>
    ''' Colors are kept as separate bytes because the Color properties are excluded from XML; the
    ''' defaults make interval 1 blue, interval 2 green and interval 3 red.
    ''' </summary>
    Private pColor1RGB_R As Byte = 0
    Private pColor1RGB_G As Byte = 0
    Private pColor1RGB_B As Byte = 255

    Private pColor2RGB_R As Byte = 0
    Private pColor2RGB_G As Byte = 255
    Private pColor2RGB_B As Byte = 0

    Private pColor3RGB_R As Byte = 255
    Private pColor3RGB_G As Byte = 0
    Private pColor3RGB_B As Byte = 0

    ''' <summary>
    ''' German text when LanguageCodeShort starts with "DE" in any case, English otherwise; the same
    ''' test chooses the language of every message in this class.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Excel-Daten: als Blöcke einfügen 2"
            Else
                Return "Excel-Sheet: insert blocks 2"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Prefixes the group name from AcScriptItemGroupName, followed by a line break, to the item
    ''' name.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine &
                    "Excel-Daten: als Blöcke einfügen 2"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine &
                    "Excel-Sheet: insert blocks 2"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxGroupName_BLOCK(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Excel-Daten: als Blöcke einfügen 2"
            Else
                Return "Excel-Sheet: insert blocks 2"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The German text has three sentences covering coloring by Z, attributes, layers and per-layer
    ''' scale; the English text has one sentence followed by a trailing line break.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim Ret As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            Ret = "Fügt Blöcke laut Koordinaten- und Skalierungswerten der Tabelle in die Zeichnung ein und färbt diese nach Z-Position."
            Ret &= ControlChars.NewLine & "Weiterhin werden aus der Tabelle für jeden Block die zugehörigen Attribute und Layer gelesen."
            Ret &= ControlChars.NewLine & "Für jeden Layer kann ein Skalierfaktor der Blöcke auf diesem Layer angegeben werden."

        Else
            Ret = "Inserts blocks according to coordinates and scale factors listed in a data sheet"
            Ret &= ControlChars.NewLine
        End If

        Return Ret
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*,DALLAVIO"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2022-02-14"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-02-28"
        End Get
    End Property

    ''' <summary>
    ''' The registration app name also appears in the "not activated" message of executeFunction,
    ''' together with the assembly name.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

    ''' <summary>
    ''' One parsed sheet row: position, layer name and a tag-to-value map. Scale defaults to 1;
    ''' insertBlocks takes the scale from the per-layer dictionary instead of this property.
    ''' </summary>
    Private Class BlockInsert
        Private pX As Double
        Private pY As Double
        Private pZ As Double
        Private pPnt3D As Teigha.Geometry.Point3d
        Private pAttributes As Dictionary(Of String, String)
        Private pLayerName As String
        Private pScale As Double

        Public Sub New(X As Double, Y As Double, Z As Double, LayerName As String, Attributes As Dictionary(Of String, String), Optional Scale As Double = 1)
            pX = X
            pY = Y
            pZ = Z
            ' The point keeps the unscaled Z; insertBlocks builds its own point with Z multiplied
            ' by ZScaleFactor.
            pPnt3D = New Teigha.Geometry.Point3d(X, Y, Z)
            pAttributes = Attributes
            pLayerName = LayerName
            pScale = Scale
        End Sub

        Friend ReadOnly Property X As Double
            Get
                Return pX
            End Get
        End Property
        Friend ReadOnly Property Y As Double
            Get
                Return pY
            End Get
        End Property
        Friend ReadOnly Property Z As Double
            Get
                Return pZ
            End Get
        End Property
        Friend ReadOnly Property Pnt As Teigha.Geometry.Point3d
            Get
                Return pPnt3D
            End Get
        End Property
        Friend ReadOnly Property Attributes As Dictionary(Of String, String)
            Get
                Return pAttributes
            End Get
        End Property
        Friend ReadOnly Property Layer As String
            Get
                Return pLayerName
            End Get
        End Property
        Friend Property Scale As Double
            Get
                Return pScale
            End Get
            Set(value As Double)
                ' Values of 0 or below are ignored and leave the previous scale in place.
                If value > 0 Then
                    pScale = value
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Returns True without using the path; the Try only wraps the assignment.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim Ret As Boolean = False
        Try
            Ret = True
        Catch ex As Exception

        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Runs the import only if IsActivated accepts this assembly. Any exception escaping
    ''' importFromExcel becomes a generic localized message and a False result, so callers only see
    ''' the Boolean.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim Ret As Boolean = True

        If IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then
            Try
                Ret = importFromExcel(AcadDoc)
            Catch ex As Exception
                Ret = False
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Fehler beim importieren der Excel Daten.", Nothing, MsgTypes.Undefined, False, Nothing)
                Else
                    MessageAdd2("Error importing data from Excel.", Nothing, MsgTypes.Undefined, False, Nothing)
                End If
            End Try
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, MsgTypes.Undefined, False, Nothing)
            Else
                MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, MsgTypes.Undefined, False, Nothing)
            End If
            Ret = False
        End If

        Return Ret
    End Function

    ''' <summary>
    ''' Runs in fixed stages: settings check, file resolution, opening, layer collection, dialog,
    ''' scale validation and insertion. Each stage runs only while Ret is still True, so the first
    ''' failure reports once and skips the rest. The AcadDoc argument is not passed on; insertBlocks
    ''' works on the active document.
    ''' </summary>
    Public Function importFromExcel(ByRef AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim Ret As Boolean = True

        Dim ErrMsgs As List(Of String) = Nothing

        ' When checkSettings returns False it has added exactly one message, because its checks
        ' stop at the first failure; the list it creates is what gets joined here.
        If Not checkSettings(ErrMsgs) Then
            Ret = False
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Fehler in den Einstellungen: " & vbNewLine & Join(ErrMsgs.ToArray, vbNewLine), Nothing, MsgTypes.Undefined, False, Nothing)
            Else
                MessageAdd2("Invalid Settings: " & vbNewLine & Join(ErrMsgs.ToArray, vbNewLine), Nothing, MsgTypes.Undefined, False, Nothing)
            End If
        End If

        Dim ExcelSheetPath As String = ""


        If Ret Then
            ' The configured path wins if the file exists; otherwise getFileNameXLSX is asked with
            ' an empty argument, and its result is used only if that file exists too.
            If Not String.IsNullOrWhiteSpace(pSourceFilePath) AndAlso
                    File.Exists(pSourceFilePath) Then
                ExcelSheetPath = pSourceFilePath
            Else
                Try
                    Dim AutoPath As String = AcScriptObjects_ExcelExport_CommonFunctions.getFileNameXLSX("")
                    If Not String.IsNullOrWhiteSpace(AutoPath) AndAlso
                            My.Computer.FileSystem.FileExists(AutoPath) Then
                        ExcelSheetPath = AutoPath
                    Else '-> for errormessage see below
                        Ret = False
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            MessageAdd2("Excel-Datei nicht angegeben", Nothing, MsgTypes.Undefined, False, Nothing)
                        Else
                            MessageAdd2("Excel-File not defined", Nothing, MsgTypes.Undefined, False, Nothing)
                        End If
                    End If
                Catch ex As Exception
                    Ret = False
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Excel-Datei nicht gültig", ex, MsgTypes.Undefined, False, Nothing)
                    Else
                        MessageAdd2("Excel-File not valid", ex, MsgTypes.Undefined, False, Nothing)
                    End If
                End Try
            End If

        End If

        Dim ExcelPackage As ExcelPackage = Nothing
        If Ret Then
            Try
                ' A failure to open the workbook is reported together with the exception and stops
                ' the import before any dialog appears.
                ExcelPackage = New ExcelPackage(New FileInfo(ExcelSheetPath))
            Catch ex As Exception
                Ret = False
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Data Sheet konnte nicht geöffnet werden", ex, MsgTypes.Undefined, False, Nothing)
                Else
                    MessageAdd2("Data Sheet could not be opened", ex, MsgTypes.Undefined, False, Nothing)
                End If
            End Try
        End If

        Dim StartSheet As ExcelWorksheet
        If Ret Then
            If ExcelPackage IsNot Nothing Then

                ' Only this worksheet is read; parseLayers and insertBlocks both receive it.
                StartSheet = ExcelPackage.Workbook.Worksheets(1)

                If StartSheet IsNot Nothing Then
                    pAppForm = New F_Excel_ImportFromExcel2
                    ' parseLayers returns each distinct non-empty layer name once with 0 as a
                    ' placeholder value; the grid shows 1.0 instead, and the values read back
                    ' below replace the placeholders.
                    Dim Layers As Dictionary(Of String, Double) = parseLayers(StartSheet)

                    If Layers.Count > 0 Then
                        ' Rows and columns are cleared before rebuilding so the grid holds exactly
                        ' one row per layer found in the sheet.
                        pAppForm.DGV_Layers.Rows.Clear()
                        pAppForm.DGV_Layers.Columns.Clear()

                        With pAppForm.DGV_Layers
                            .Columns.Add("layNames", pDGVLayerHeader)
                            .Columns.Add("PntDiam", pDGVDiameterHeader)
                            ' Typing column 1 as Double makes the grid parse entered text into a
                            ' Double, which the scale check below relies on.
                            .Columns(1).ValueType = GetType(Double)

                            For Each Name In Layers
                                .Rows.Add(Name.Key, 1.0)
                            Next
                        End With

                        pAppForm.Update()

                        If Not pAppForm.Visible Then
                            ' ShowModalDialog blocks until the dialog closes, so the grid is read
                            ' only after the user has finished editing.
                            Bricscad.ApplicationServices.Application.ShowModalDialog(pAppForm)
                        End If

                        '-> list ev. modified
                        If pAppForm.DGV_Layers.Rows.Count > 0 Then
                            ' Scales are validated and blocks inserted only when the form's pStart
                            ' flag is True afterwards; otherwise the form is disposed and the
                            ' method returns True without touching the drawing.
                            If pAppForm.pStart Then
                                'check scale values
                                For Each Row As System.Windows.Forms.DataGridViewRow In pAppForm.DGV_Layers.Rows
                                    Dim LayerName As String = Row.Cells(0).Value.ToString
                                    ' The cell holds the Double that the grid parsed in the
                                    ' user's culture ("0,5" under German), so it is read as a
                                    ' number, not as text. An emptied cell gives 0, which is then
                                    ' rejected as not > 0.
                                    Dim Scale As Double = If(IsNumeric(Row.Cells(1).Value), CDbl(Row.Cells(1).Value), 0)
                                    ' The first non-positive scale stops the loop with a message
                                    ' naming the layer and the value, and no block is inserted.
                                    ' For example, 0.5 for layer "L1" is stored, while 0 or -2
                                    ' aborts the run.
                                    If Scale > 0 Then
                                        ' The key is the same cell text that parseLayers put into
                                        ' the grid, so each layer's placeholder 0 is overwritten
                                        ' with the accepted scale.
                                        Layers(Row.Cells(0).Value.ToString) = Scale
                                    Else
                                        Ret = False
                                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                            MessageAdd2("Ungültiger Skalierung für Layer '" & LayerName & "' : '" & Scale & "'. Muss eine Zahl > 0 sein", Nothing, MsgTypes.Undefined, False, Nothing)
                                        Else
                                            MessageAdd2("Invalid scale value for Layer '" & LayerName & "' : '" & Scale & "'. Has to be a number > 0.", Nothing, MsgTypes.Undefined, False, Nothing)
                                        End If
                                        Exit For
                                    End If
                                Next

                                'insert blocks
                                If Ret Then
                                    ' insertBlocks reads the sheet again on its own; Layers only
                                    ' supplies the scale for each layer name.
                                    Ret = insertBlocks(Layers, StartSheet)
                                End If
                            End If
                            pAppForm.Dispose()
                        Else
                            Ret = False
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                MessageAdd2("Keine layer gefunden", Nothing, MsgTypes.Undefined, False, Nothing)
                            Else
                                MessageAdd2("No layers found", Nothing, MsgTypes.Undefined, False, Nothing)
                            End If
                        End If
                    Else
                        Ret = False
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            MessageAdd2("Keine layer in Quelldatei gefunden", Nothing, MsgTypes.Undefined, False, Nothing)
                        Else
                            MessageAdd2("No layers found in source file", Nothing, MsgTypes.Undefined, False, Nothing)
                        End If
                    End If
                Else
                    Ret = False
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Quelldatei ist leer", Nothing, MsgTypes.Undefined, False, Nothing)
                    Else
                        MessageAdd2("Source file is empty", Nothing, MsgTypes.Undefined, False, Nothing)
                    End If
                End If
            Else
                Ret = False
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Quelldatei nicht gefunden", Nothing, MsgTypes.Undefined, False, Nothing)
                Else
                    MessageAdd2("Source file not found", Nothing, MsgTypes.Undefined, False, Nothing)
                End If
            End If
        End If
        ' Disposing the package releases the workbook file; this is reached on every path through
        ' the method that does not throw.
        If ExcelPackage IsNot Nothing Then ExcelPackage.Dispose()

        Return Ret
    End Function

    ''' <summary>
    ''' Resolves a column setting to a 1-based index. In header mode the whole text is compared
    ''' case-insensitively with row 1, the first match wins, and -1 means not found, so "x" finds a
    ''' header "X". In number mode Val reads leading digits: "3" gives 3, "3b" gives 3 and "abc"
    ''' gives 0.
    ''' </summary>
    Private Function getColNumber(Sheet As ExcelWorksheet, Name As String) As Integer
        Dim ColNbr As Integer = -1
        If pHasColumnHeader Then
            ' Sheet.Dimension limits the scan to the used columns of the sheet.
            For i = 1 To Sheet.Dimension.End.Column
                If Sheet.GetValue(1, i) IsNot Nothing Then
                    Dim CurrName As String = Sheet.GetValue(1, i).ToString
                    If CurrName.ToUpper = Name.ToUpper Then
                        ColNbr = i
                        Exit For
                    End If
                End If
            Next
        Else
            ColNbr = CInt(Val(Name))
        End If

        Return ColNbr
    End Function

    ''' <summary>
    ''' Turns the Attributes text into a column-index-to-tag map in the ByRef dictionary. It returns
    ''' False if any header name is not found. In number mode "3|NAME;5|DIAM" yields {3:"NAME",
    ''' 5:"DIAM"}; in header mode "ID|NAME" yields the index of the row-1 cell reading "id" in any
    ''' case.
    ''' </summary>
    Public Function parseColNumbers(ByRef Sheet As ExcelWorksheet, ByRef Attributes As Dictionary(Of Integer, String)) As Boolean
        Dim Ret As Boolean = True
        If Sheet IsNot Nothing Then
            Dim AttributesString As New Dictionary(Of String, String)

            For Each part In Split(pAttributes, ";")
                ' Empty parts and parts without "|" are skipped here. Only Parts(0) and Parts(1)
                ' are used, so "3|A|B" maps column 3 to tag "A".
                If part.Length > 0 AndAlso
                    part.Contains("|") Then
                    Dim Parts As String() = Split(part, "|")
                    ' A column key listed twice makes Add throw outside any Try, so that exception
                    ' goes up to the caller.
                    AttributesString.Add(Parts(0), Parts(1))
                End If
            Next

            For Each Attr In AttributesString
                If pHasColumnHeader Then
                    Try
                        ' getColNumber returns -1 for an unknown header, which is reported
                        ' here and makes the result False.
                        Dim ColNbrLoc As Integer = getColNumber(Sheet, Attr.Key)
                        If ColNbrLoc < 1 Then Throw New ArgumentException(Attr.Key)
                        Attributes.Add(ColNbrLoc, Attr.Value)
                    Catch ex As Exception
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            MessageAdd2("Spalte für Attribut '" & Attr.Value & "' ungültig", ex, MsgTypes.Undefined, False, Nothing)
                        Else
                            MessageAdd2("Column for attribute '" & Attr.Value & "' not valid", ex, MsgTypes.Undefined, False, Nothing)
                        End If
                        Ret = False
                        ' Missing header names are reported one by one and the loop continues, so
                        ' every unknown name is listed before False is returned.
                        Continue For
                    End Try

                Else
                    ' CInt throws on a non-numeric key; in number mode checkSettings has already
                    ' required an integer before each "|".
                    Attributes.Add(CInt(Attr.Key), Attr.Value)
                End If
            Next
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' Reads one BlockInsert per data row. Column indexes are resolved once; then each row collects
    ''' its non-empty attribute cells, its layer text and three coordinates. An exception in any row
    ''' reports that row number and makes the whole result Nothing, so insertBlocks receives either
    ''' all rows or none.
    ''' </summary>
    Private Function blocksFromSheet(ByRef Sheet As ExcelWorksheet, Attributes As Dictionary(Of Integer, String)) As List(Of BlockInsert)
        Dim RetList As New List(Of BlockInsert)
        Dim Ret As Boolean = True

        ' The used range's last row bounds the loop, so blank rows inside that range are still
        ' read and fail on the layer cell.
        Dim MaxRow As Integer = Sheet.Dimension.End.Row
        Dim minRow As Integer = 1
        Dim colLayer As Integer = getColNumber(Sheet, LayerColumn)
        Dim colX As Integer = getColNumber(Sheet, XCoordCol)
        Dim colY As Integer = getColNumber(Sheet, YCoordCol)
        Dim colZ As Integer = getColNumber(Sheet, ZCoordCol)
        ' In header mode a coordinate name missing from row 1 stops the read; only Z may be
        ' set to -1 (no Z-value).
        If pHasColumnHeader AndAlso (colX < 1 OrElse colY < 1 OrElse (colZ < 1 AndAlso ZCoordCol <> "-1")) Then
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Koordinaten-Spalte nicht gefunden (X: '" & XCoordCol & "', Y: '" & YCoordCol & "', Z: '" & ZCoordCol & "')", Nothing, MsgTypes.Undefined, False, Nothing)
            Else
                MessageAdd2("Coordinate column not found (X: '" & XCoordCol & "', Y: '" & YCoordCol & "', Z: '" & ZCoordCol & "')", Nothing, MsgTypes.Undefined, False, Nothing)
            End If
            Return Nothing
        End If

        If ColumnHeaders Then minRow = 2 'skip header
        For i = minRow To MaxRow
            Try
                Dim XLoc As Double = 0
                Dim YLoc As Double = 0
                Dim ZLoc As Double = 0
                Dim attr As New Dictionary(Of String, String)

                For Each Att In Attributes
                    Dim AttCol As Integer = Att.Key
                    If Sheet.GetValue(i, AttCol) IsNot Nothing Then
                        ' Tags map to the cell text; an empty cell adds no entry, so insertBlocks
                        ' does not write that tag for this block.
                        attr.Add(Att.Value, Sheet.GetValue(i, AttCol).ToString) 'NOTE: tags not trimmed
                    End If
                Next
                ' An empty layer cell yields Nothing, and ToString then raises, which the Catch
                ' turns into the row error.
                Dim LayerName As String = Sheet.GetValue(i, colLayer).ToString

                ' Val reads the leading number with "." as the decimal separator. Text "12.5m"
                ' gives 12.5, text "1,5" gives 1, and text without leading digits gives 0 instead
                ' of an error.
                XLoc = Val(Sheet.GetValue(i, colX))
                YLoc = Val(Sheet.GetValue(i, colY))
                ZLoc = Val(Sheet.GetValue(i, colZ))

                ' Z is stored unscaled, and the block scale stays at its default of 1.
                RetList.Add(New BlockInsert(XLoc, YLoc, ZLoc, LayerName, attr))
            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Fehler beim Evaluieren der Punkte in der Excel-Datei (Zeilennummer: " & i.ToString & ")", ex, MsgTypes.Undefined, False, Nothing)
                Else
                    MessageAdd2("Error evaluating points inside Excel-file (Row: " & i.ToString & ")", ex, MsgTypes.Undefined, False, Nothing)
                End If
                Ret = False
            End Try

            ' The first failing row ends the loop, so only one row error is reported.
            If Not Ret Then Exit For
        Next

        If Not Ret Then RetList = Nothing

        Return RetList
    End Function

    ''' <summary>
    ''' Inserts all rows in one transaction on the model space of the active document. The block
    ''' definition is looked up once. Each row then gets its layer from createLayer, a position with
    ''' scaled Z, a uniform scale from Layers, its attribute values and a color chosen by Z. The
    ''' commit happens only when every row has succeeded.
    ''' </summary>
    Private Function insertBlocks(Layers As Dictionary(Of String, Double), Sheet As ExcelWorksheet) As Boolean
        Dim Ret As Boolean = True

        Dim AcadDoc As Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim AcadDB As Database = AcadDoc.Database

        Dim AcadDocLock As DocumentLock = Nothing
        Dim AcadTransaction As Transaction = Nothing


        '-> Method 1: combined method
        'first compose column-number dictionary (called Attributes here)
        Dim attrToUse As New Dictionary(Of Integer, String)
        ' A False result from parseColNumbers does not stop the rows being read below, but it
        ' prevents the insertion.
        Ret = parseColNumbers(Sheet, attrToUse)

        If Sheet IsNot Nothing Then
            Dim BlocksToInsert As List(Of BlockInsert) = blocksFromSheet(Sheet, attrToUse)
            If Ret AndAlso BlocksToInsert IsNot Nothing AndAlso BlocksToInsert.Count > 0 Then
                Try
                    ' The document lock is taken before the transaction starts, and both are
                    ' released in Finally, transaction first.
                    AcadDocLock = AcadDoc.LockDocument
                    AcadTransaction = AcadDoc.Database.TransactionManager.StartTransaction()
                    Dim AcadModelSpace As BlockTableRecord = getModelSpace(AcadTransaction, AcadDB, OpenMode.ForWrite)

                    Dim CBoxBlockDef As Teigha.DatabaseServices.ObjectId = getBlockDefByBlockName(BlockName, True, True, AcadDB, AcadTransaction)
                    If CBoxBlockDef.IsValid AndAlso Not CBoxBlockDef.IsErased Then
                        For Each Blck In BlocksToInsert
                            ' Layer names come from the same column parseLayers used, so this
                            ' lookup finds the dialog's scale; for example, 2.0 becomes
                            ' Scale3d(2), doubling the block on all three axes.
                            Dim Scale As Double = Layers(Blck.Layer)
                            Dim NewLayerLoc As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(AcadTransaction, AcadDB, Blck.Layer, 7) 'NOTE: for laywer colors see 7 > color-Index

                            ' Example: a Z of 0.4 with ZScaleFactor 10 places the block at Z 4,
                            ' and that scaled value also picks the color below.
                            Dim PosLoc As New Teigha.Geometry.Point3d(Blck.X, Blck.Y, Blck.Z * ZScaleFactor) 'apply scalefactor to Z-coordinate
                            Dim BlckRefId As Teigha.DatabaseServices.ObjectId = insertBlockRef(CBoxBlockDef, AcadModelSpace, PosLoc,,
                                    New Teigha.Geometry.Scale3d(Scale), NewLayerLoc, AcadDB, AcadTransaction)
                            ' The new reference is opened ForWrite through its returned id so that
                            ' its attributes and color can be changed.
                            Dim BlckRefEnt As BlockReference = CType(AcadTransaction.GetObject(BlckRefId, OpenMode.ForWrite), BlockReference) 'open the entity for write

                            ' assign (block) attributes
                            Dim attCollect As Teigha.DatabaseServices.AttributeCollection = BlckRefEnt.AttributeCollection
                            For Each attLoc In Blck.Attributes
                                ' Tags come from the Attributes text. A tag missing from this
                                ' block reference makes BlockRefSetAttValue return False, which
                                ' cancels the whole run, not just this block.
                                If TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(AcadTransaction, attCollect, attLoc.Key, attLoc.Value) Then
                                    'ok
                                Else
                                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        MessageAdd2("Attribut '" & attLoc.Key & "' wurde nicht gefunden, Funktion abgebrochen", Nothing, MsgTypes.Undefined, False, Nothing)
                                    Else
                                        MessageAdd2("Attribute '" & attLoc.Key & "' not found, function canceled", Nothing, MsgTypes.Undefined, False, Nothing)
                                    End If
                                    Ret = False
                                End If

                                If Not Ret Then Exit For
                            Next

                            'assign colors to block insert
                            BlckRefEnt.Color = assignColor(PosLoc.Z)

                            If Not Ret Then Exit For
                        Next
                    Else
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            MessageAdd2("Block konnte nicht eingefuegt werden, Blockdefinition für '" & BlockName & "' existiert nicht", Nothing, MsgTypes.Undefined, False, Nothing)
                        Else
                            MessageAdd2("Block could not be inserted, blockdefinition '" & BlockName & "' does not exist", Nothing, MsgTypes.Undefined, False, Nothing)
                        End If
                        Ret = False
                    End If
                    ' Without a commit, disposing the transaction in Finally discards every block
                    ' and layer created in this run.
                    If Ret Then
                        AcadTransaction.Commit()
                    End If

                Catch ex As Exception
                    Ret = False
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Block konnte nicht eingefuegt werden", ex, MsgTypes.Undefined, False, Nothing)
                    Else
                        MessageAdd2("Block could not be inserted", ex, MsgTypes.Undefined, False, Nothing)
                    End If
                Finally
                    If AcadTransaction IsNot Nothing Then
                        AcadTransaction.Dispose()
                        AcadTransaction = Nothing
                    End If
                    If AcadDocLock IsNot Nothing Then
                        AcadDocLock.Dispose()
                        AcadDocLock = Nothing
                    End If
                End Try
            Else
                'list is empty or error
                Ret = False
                ' Reached when parseColNumbers failed, blocksFromSheet returned Nothing, or the
                ' sheet had no data rows after the header.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Fehler beim auslesen der Quelldaten", Nothing, MsgTypes.Undefined, False, Nothing)
                Else
                    MessageAdd2("Error reading source data", Nothing, MsgTypes.Undefined, False, Nothing)
                End If
            End If

        Else
            'failure to open file
            Ret = False
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Quelldaten Datei nicht gefunden", Nothing, MsgTypes.Undefined, False, Nothing)
            Else
                MessageAdd2("Source data not found", Nothing, MsgTypes.Undefined, False, Nothing)
            End If
        End If

        Return Ret
    End Function

    ''' <summary>
    ''' Collects the distinct layer names of the layer column for the dialog. The column is found
    ''' like in getColNumber, but in number mode pLayerColumn is converted with CInt. Each value is
    ''' 0 and is filled in later from the grid.
    ''' </summary>
    Private Function parseLayers(ByRef Sheet As ExcelWorksheet) As Dictionary(Of String, Double)
        Dim Layers As New Dictionary(Of String, Double)
        ' Sheet.Dimension gives the used range that bounds both the header scan and the row loop.
        Dim ColMaxNbr As Integer = Sheet.Dimension.End.Column
        Dim minRow As Integer = 1
        Dim MaxRow As Integer = Sheet.Dimension.End.Row
        Dim ColNbr As Integer = 0


        If pHasColumnHeader Then minRow = 2

        Try
            If pHasColumnHeader Then

                For i = 1 To ColMaxNbr
                    If Sheet.GetValue(1, i) IsNot Nothing Then
                        Dim CurrName As String = Sheet.GetValue(1, i).ToString
                        If CurrName.ToUpper = pLayerColumn.ToUpper Then
                            ColNbr = i
                            Exit For
                        End If
                    End If
                Next

            Else
                ColNbr = CInt(pLayerColumn)
            End If

            ' ColNbr stays 0 when no header matches, so nothing is collected and the empty
            ' dictionary makes importFromExcel report that no layers were found.
            If ColNbr > 0 Then
                For i = minRow To MaxRow
                    Dim LayerName = Sheet.GetValue(i, ColNbr)
                    If LayerName IsNot Nothing Then
                        ' Keys use the default case-sensitive comparison, so "L1" and "l1" become
                        ' two separate layers with separate scales.
                        If Not Layers.ContainsKey(LayerName.ToString) Then
                            Layers.Add(LayerName.ToString, 0)
                        End If
                    End If
                Next
            Else
            End If
        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            Else
            End If
        End Try

        Return Layers
    End Function

    Private Function getLayerValues(Layers As Dictionary(Of String, Double)) As Dictionary(Of String, Double)
        Dim RetDict As New Dictionary(Of String, Double)


        Dim AppForm As New F_Excel_ImportFromExcel2
        AppForm.DGV_Layers.DataSource = Layers
        AppForm.Show()

        Return RetDict
    End Function

    ''' <summary>
    ''' Validates settings before any file access. Checks stop at the first failure and add exactly
    ''' one message to the ByRef list, which is created if Nothing. Number mode needs the four
    ''' column settings to parse as Integer, and each attribute part needs "|" with an integer
    ''' before it. Header mode needs the four names to be non-blank, and each attribute part needs
    ''' "|" with a non-blank name before it.
    ''' </summary>
    Private Function checkSettings(ByRef ErrMsgReturnValue As List(Of String)) As Boolean
        Dim Ret As Boolean = True
        If ErrMsgReturnValue Is Nothing Then ErrMsgReturnValue = New List(Of String)

        If Not pHasColumnHeader Then
            'check for numbers above 0
            Dim tmpNum As Integer = 0
            If Ret Then
                ' TryParse checks only the format, so 0 and negative numbers such as "-1" pass.
                Ret = Integer.TryParse(LayerColumn, tmpNum)
                If Not Ret Then ErrMsgReturnValue.Add("Layer Column Number")
            End If
            If Ret Then
                Ret = Integer.TryParse(XCoordCol, tmpNum)
                If Not Ret Then ErrMsgReturnValue.Add("X Coordinate Column Number")
            End If
            If Ret Then
                Ret = Integer.TryParse(YCoordCol, tmpNum)
                If Not Ret Then ErrMsgReturnValue.Add("Y Coordinate Column Number")
            End If
            If Ret Then
                Ret = Integer.TryParse(ZCoordCol, tmpNum)
                If Not Ret Then ErrMsgReturnValue.Add("Z Coordinate Column Number")
            End If

            If Ret Then
                If Not String.IsNullOrWhiteSpace(Attributes) Then
                    ' Unlike parseColNumbers, empty parts count as errors here: "3|NAME;" ends
                    ' with an empty part and fails as "Attributes Syntax (Part: '')".
                    For Each part In Split(Attributes, ";")
                        If part.Length > 0 AndAlso
                                    part.Contains("|") Then
                            Dim Parts As String() = Split(part, "|")

                            'check: first part must be convertible to integer
                            If Not Integer.TryParse(Parts(0), tmpNum) Then
                                ErrMsgReturnValue.Add("Attributes Syntax (Part: '" & part & "')")
                                Ret = False
                                Exit For
                            End If
                        Else
                            ErrMsgReturnValue.Add("Attributes Syntax (Part: '" & part & "')")
                            Ret = False
                            Exit For
                        End If
                    Next
                End If
            End If


        Else
            'check for names not emtpy
            If Ret Then
                Ret = Not String.IsNullOrWhiteSpace(LayerColumn)
                If Not Ret Then ErrMsgReturnValue.Add("Layer Column Name")
            End If
            If Ret Then
                Ret = Not String.IsNullOrWhiteSpace(XCoordCol)
                If Not Ret Then ErrMsgReturnValue.Add("X Coordinate Column Name")
            End If
            If Ret Then
                Ret = Not String.IsNullOrWhiteSpace(YCoordCol)
                If Not Ret Then ErrMsgReturnValue.Add("Y Coordinate Column Name")
            End If
            If Ret Then
                Ret = Not String.IsNullOrWhiteSpace(ZCoordCol)
                If Not Ret Then ErrMsgReturnValue.Add("Z Coordinate Column Name")
            End If
            If Ret Then
                If Not String.IsNullOrWhiteSpace(Attributes) Then
                    ' Only the column name before "|" is checked; whether it exists in row 1 is
                    ' found out later by parseColNumbers.
                    For Each part In Split(Attributes, ";")
                        If part.Length > 0 AndAlso
                                    part.Contains("|") Then
                            Dim Parts As String() = Split(part, "|")
                            If String.IsNullOrWhiteSpace(Parts(0)) Then
                                ErrMsgReturnValue.Add("Attributes Syntax (Part: '" & part & "')")
                                Ret = False
                                Exit For
                            End If
                        Else
                            ErrMsgReturnValue.Add("Attributes Syntax (Part: '" & part & "')")
                            Ret = False
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

        Return Ret
    End Function

    Private Function explodeBlocks(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef Space As BlockTableRecord, ByRef Blocks As List(Of BlockReference)) As DBObjectCollection
        'With TD this gets done within the db.explode -> just do here, so the lines inside block definition should also receive color value
        Dim DBObjectCol As New DBObjectCollection
        For Each blck In Blocks
            Dim ResultBlock As New DBObjectCollection
            For Each attReff As Teigha.DatabaseServices.ObjectId In blck.AttributeCollection 'erase attributes
                Dim currAtt = CType(TrAct.GetObject(attReff, OpenMode.ForWrite), AttributeReference)
                currAtt.TextString = ""
                currAtt.Erase()
            Next
            blck.Explode(ResultBlock)
            For Each currEnt As Teigha.DatabaseServices.Entity In ResultBlock
                'check for attributes
                If currEnt.GetType.Name.ToUpper = "ATTRIBUTEDEFINITION" Then
                    Continue For
                End If

                currEnt.Color = blck.Color
                Space.AppendEntity(currEnt)
                TrAct.AddNewlyCreatedDBObject(currEnt, True)
                DBObjectCol.Add(currEnt)
            Next
            blck.Erase() 'erase original block insert afterwords
        Next
        Return DBObjectCol
    End Function

    ''' <summary>
    ''' Maps a Z value to a color: the first interval whose bounds contain it wins, tested in the
    ''' order 1, 2, 3. Each interval is tested in both bound orders, because "Case a To b" matches
    ''' only when a is not greater than b. For example, with 0..10, 10..20 and 20..30, Z 10 gives
    ''' color 1, and bounds given as 10..0 still match Z 5.
    ''' </summary>
    Private Function assignColor(ZPos As Double) As Teigha.Colors.Color
        Dim Ret As Teigha.Colors.Color = Teigha.Colors.Color.FromRgb(0, 0, 0)

        Select Case ZPos
            Case pStart1 To pEnd1
                Ret = Teigha.Colors.Color.FromRgb(Color1.R, Color1.G, Color1.B)
            Case pEnd1 To pStart1
                Ret = Teigha.Colors.Color.FromRgb(Color1.R, Color1.G, Color1.B)

            Case pStart2 To pEnd2
                Ret = Teigha.Colors.Color.FromRgb(Color2.R, Color2.G, Color2.B)
            Case pEnd2 To pStart2
                Ret = Teigha.Colors.Color.FromRgb(Color2.R, Color2.G, Color2.B)

            Case pStart3 To pEnd3
                Ret = Teigha.Colors.Color.FromRgb(Color3.R, Color3.G, Color3.B)
            Case pEnd3 To pStart3
                Ret = Teigha.Colors.Color.FromRgb(Color3.R, Color3.G, Color3.B)

        End Select

        Return Ret
    End Function

    ''' <summary>
    ''' Switching this changes the meaning of every column setting and of the keys in Attributes,
    ''' and it moves the first data row from 1 to 2.
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("Column Headers")> _
    <Description("Use Column Header Name" & ControlChars.NewLine &
             "Verwende Spalten Namen.")> _
    <Category("Function-Details")> _
    Public Property ColumnHeaders As Boolean
        Get
            Return pHasColumnHeader
        End Get
        Set(value As Boolean)
            pHasColumnHeader = value
        End Set
    End Property

    ''' <summary>
    ''' The file editor lets the path be picked in the property grid; importFromExcel still checks
    ''' that the file exists.
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("Excel-File Path")> _
    <Description("Path to source data. The first sheet will be used" & ControlChars.NewLine &
                 "Pfad zu Quelldaten. Es wird das erste Datenblatt verwendet")> _
    <Category("Function-Details")> _
    <Editor(GetType(FileSelectTypeEditor_XLSX_OPEN), GetType(UITypeEditor))>
    Public Property SourceFilePath As String
        Get
            Return pSourceFilePath
        End Get
        Set(value As String)
            pSourceFilePath = value
        End Set
    End Property

    <Browsable(True)> _
    <DisplayName("Blockname")> _
    <Description("Name of block to be inserted" & ControlChars.NewLine &
                 "Blockname des einzufügenden Blocks.")> _
    <Category("Function-Details")> _
    Public Property BlockName As String
        Get
            Return pBlockName
        End Get
        Set(value As String)
            pBlockName = value
        End Set
    End Property

    ''' <summary>
    ''' In number mode each key before "|" must be an integer; in header mode it must match a row-1
    ''' header text.
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("Attributes")> _
    <Description("List of column names/numbers and attributes. '<ColumnName/Number>|<BlockAttributeName>;...'" & ControlChars.NewLine &
                 "")> _
    <Category("Function-Details")> _
    Public Property Attributes As String
        Get
            Return pAttributes
        End Get
        Set(value As String)
            pAttributes = value
        End Set
    End Property

    ''' <summary>
    ''' The interval bounds are stored without checks; assignColor accepts either order, and
    ''' overlapping intervals resolve to the lower number.
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("Color Start 1")> _
    <Description("Starting Z value for color 1" & ControlChars.NewLine &
             "Anfang des Z-Koordinaten Bereichs für Farbe 1")> _
    <Category("Function-Details")> _
    Public Property Col1Start As Double
        Get
            Return pStart1
        End Get
        Set(value As Double)
            pStart1 = value
        End Set
    End Property

    <Browsable(True)> _
    <DisplayName("Color End 1")> _
    <Description("Ending Z value for color 1" & ControlChars.NewLine &
             "Ende des Z-Koordinaten Bereichs für Farbe 1")> _
    <Category("Function-Details")> _
    Public Property Col1End As Double
        Get
            Return pEnd1
        End Get
        Set(value As Double)
            pEnd1 = value
        End Set
    End Property

    <Browsable(True)> _
    <DisplayName("Color Start 2")> _
    <Description("Starting Z value for color 2" & ControlChars.NewLine &
             "Anfang des Z-Koordinaten Bereichs für Farbe 2")> _
    <Category("Function-Details")> _
    Public Property Col2Start As Double
        Get
            Return pStart2
        End Get
        Set(value As Double)
            pStart2 = value
        End Set
    End Property

    <Browsable(True)> _
    <DisplayName("Color End 2")> _
    <Description("Ending Z value for color 2" & ControlChars.NewLine &
             "Ende des Z-Koordinaten Bereichs für Farbe 2")> _
    <Category("Function-Details")> _
    Public Property Col2End As Double
        Get
            Return pEnd2
        End Get
        Set(value As Double)
            pEnd2 = value
        End Set
    End Property

    <Browsable(True)> _
    <DisplayName("Color Start 3")> _
    <Description("Starting Z value for color 3" & ControlChars.NewLine &
             "Anfang des Z-Koordinaten Bereichs für Farbe 3")> _
    <Category("Function-Details")> _
    Public Property Col3Start As Double
        Get
            Return pStart3
        End Get
        Set(value As Double)
            pStart3 = value
        End Set
    End Property

    <Browsable(True)> _
    <DisplayName("Color End 3")> _
    <Description("Ending Z value for color 3" & ControlChars.NewLine &
             "Ende des Z-Koordinaten Bereichs für Farbe 3")> _
    <Category("Function-Details")> _
    Public Property Col3End As Double
        Get
            Return pEnd3
        End Get
        Set(value As Double)
            pEnd3 = value
        End Set
    End Property

    <Browsable(True)> _
    <DisplayName("Layer Column Name/Number")> _
    <Description("Name/number of column containing layer names" & ControlChars.NewLine &
                 "Spaltennummer/name mit Layernamen.")> _
    <Category("Function-Details")> _
    Public Property LayerColumn As String
        Get
            Return pLayerColumn
        End Get
        Set(value As String)
            pLayerColumn = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps this Color out of XML. The hidden byte properties below share its fields and
    ''' are what gets stored. FromArgb with three arguments gives an opaque color, so alpha is never
    ''' kept.
    ''' </summary>
    <Browsable(True)> _
    <XmlIgnore()>
    <DisplayName("Color1")> _
    <Description("Color for interval 1" & ControlChars.NewLine &
                 "Farbe für interval 1.")> _
    <Category("Function-Details")>
    Public Property Color1 As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromArgb(pColor1RGB_R, pColor1RGB_G, pColor1RGB_B)
        End Get
        Set(value As System.Drawing.Color)
            pColor1RGB_R = value.R
            pColor1RGB_G = value.G
            pColor1RGB_B = value.B
        End Set
    End Property
    ''' <summary>
    ''' Hidden from the property grid but public, so XML serialization writes and restores this
    ''' component.
    ''' </summary>
    <Browsable(False)>
    Public Property Color1RGB_R As Byte
        Get
            Return pColor1RGB_R
        End Get
        Set(value As Byte)
            pColor1RGB_R = value
        End Set
    End Property
    <Browsable(False)>
    Public Property Color1RGB_G As Byte
        Get
            Return pColor1RGB_G
        End Get
        Set(value As Byte)
            pColor1RGB_G = value
        End Set
    End Property
    <Browsable(False)>
    Public Property Color1RGB_B As Byte
        Get
            Return pColor1RGB_B
        End Get
        Set(value As Byte)
            pColor1RGB_B = value
        End Set
    End Property

    ''' <summary>
    ''' Stored like Color1, through the three hidden byte properties that follow.
    ''' </summary>
    <Browsable(True)> _
    <XmlIgnore()>
    <DisplayName("Color2")> _
    <Description("Color for interval 2" & ControlChars.NewLine &
                 "Farbe für interval 2.")> _
    <Category("Function-Details")>
    Public Property Color2 As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromArgb(pColor2RGB_R, pColor2RGB_G, pColor2RGB_B)
        End Get
        Set(value As System.Drawing.Color)
            pColor2RGB_R = value.R
            pColor2RGB_G = value.G
            pColor2RGB_B = value.B
        End Set
    End Property
    <Browsable(False)>
    Public Property Color2RGB_R As Byte
        Get
            Return pColor2RGB_R
        End Get
        Set(value As Byte)
            pColor2RGB_R = value
        End Set
    End Property
    <Browsable(False)>
    Public Property Color2RGB_G As Byte
        Get
            Return pColor2RGB_G
        End Get
        Set(value As Byte)
            pColor2RGB_G = value
        End Set
    End Property
    <Browsable(False)>
    Public Property Color2RGB_B As Byte
        Get
            Return pColor2RGB_B
        End Get
        Set(value As Byte)
            pColor2RGB_B = value
        End Set
    End Property


    ''' <summary>
    ''' Stored like Color1, through the three hidden byte properties that follow.
    ''' </summary>
    <Browsable(True)> _
    <XmlIgnore()>
    <DisplayName("Color3")> _
    <Description("Color for interval 3" & ControlChars.NewLine &
                 "Farbe für interval 3.")> _
    <Category("Function-Details")> _
    Public Property Color3 As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromArgb(pColor3RGB_R, pColor3RGB_G, pColor3RGB_B)
        End Get
        Set(value As System.Drawing.Color)
            pColor3RGB_R = value.R
            pColor3RGB_G = value.G
            pColor3RGB_B = value.B
        End Set
    End Property
    <Browsable(False)>
    Public Property Color3RGB_R As Byte
        Get
            Return pColor3RGB_R
        End Get
        Set(value As Byte)
            pColor3RGB_R = value
        End Set
    End Property
    <Browsable(False)>
    Public Property Color3RGB_G As Byte
        Get
            Return pColor3RGB_G
        End Get
        Set(value As Byte)
            pColor3RGB_G = value
        End Set
    End Property
    <Browsable(False)>
    Public Property Color3RGB_B As Byte
        Get
            Return pColor3RGB_B
        End Get
        Set(value As Byte)
            pColor3RGB_B = value
        End Set
    End Property

    ''' <summary>
    ''' In header mode a name missing from row 1 makes blocksFromSheet report the coordinate columns
    ''' and return Nothing.
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("X Coordinate Column Name/Number")> _
    <Description("Name/Number of column containing X-coordiantes" & ControlChars.NewLine &
                 "Spaltennummer/name mit X-Koordinaten.")> _
    <Category("Function-Details")> _
    Public Property XCoordCol As String
        Get
            Return pXCoordCol
        End Get
        Set(value As String)
            pXCoordCol = value
        End Set
    End Property

    <Browsable(True)> _
    <DisplayName("Y Coordinate Column Name/Number")> _
    <Description("Name/Number of column containing Y-coordiantes" & ControlChars.NewLine &
                 "Spaltennummer/name mit Y-Koordinaten.")> _
    <Category("Function-Details")> _
    Public Property YCoordCol As String
        Get
            Return pYCoordCol
        End Get
        Set(value As String)
            pYCoordCol = value
        End Set
    End Property

    ''' <summary>
    ''' In header mode, "-1" lets blocksFromSheet continue even when no row-1 header matches it;
    ''' checkSettings accepts "-1" in both modes.
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("Z Coordinate Column Name/Number")> _
    <Description("Name/Number of column containing Z-coordinates (-1 if no Z-value specified)" & ControlChars.NewLine &
                 "Spaltennummer/name mit Z-Koordinaten (-1 wenn kein Z-Wert definiert).")> _
    <Category("Function-Details")> _
    Public Property ZCoordCol As String
        Get
            Return pZCoordCol
        End Get
        Set(value As String)
            pZCoordCol = value
        End Set
    End Property

    ''' <summary>
    ''' The setter refuses 0 with a message box and keeps the old value. Negative values are
    ''' accepted and mirror Z; for example, 0.001 turns a sheet Z of 2500 into 2.5.
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("Z Coordinate Scale Factor")> _
    <Description("Scale factor for Z-cooridinate" & ControlChars.NewLine &
                 "Skalierfaktor für Z-Koordinate.")> _
    <Category("Function-Details")> _
    Public Property ZScaleFactor As Double
        Get
            Return pZScaleFactor
        End Get
        Set(value As Double)
            If Not value = 0 Then
                pZScaleFactor = value
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert für 'Z Coordinate Scale Factor' muss <> 0 sein.")
                Else
                    MsgBox("Value for 'Z Coordinate Scale Factor' has to be <> 0.")
                End If
            End If

        End Set
    End Property
End Class
