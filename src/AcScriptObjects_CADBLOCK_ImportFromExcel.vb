' Imports point rows from an Excel worksheet and inserts one block reference per row into model
' space, colouring each block by its Z value. executeFunction checks module activation and then
' calls importFromExcel. importFromExcel resolves the workbook path and opens it with
' OfficeOpenXml. It has readSheet turn the rows into BlockInsert records keyed by ID, scans those
' records for the Z range, then inserts, colours and tags the blocks inside one document-locked
' transaction. assignColor maps each Z linearly between the two configured colours, and
' explodeBlocks can optionally replace the references with their entities before the single
' commit.
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools

''' <summary>
''' Script action derived from CBoxBase. The browsable properties below form its settings in a
''' property grid, the overridden read-only members supply name, group and description texts, and
''' executeFunction is the entry point that runs the import on a document.
''' </summary>
<Serializable()> Public Class AcScriptObjects_CADBLOCK_ImportFromExcel
    Inherits CBoxBase

#Region "Add Specific Properties and Functions here"

#Region "Properties"

    ''' <summary>
    ''' Name of the block definition inserted for every row. If insertBlockRef does not return a
    ''' valid, non-erased reference for it, the whole import stops without committing.
    ''' </summary>
    Private pBlockName As String = "CBoxBlock_CIRCLE_ID"
    ''' <summary>
    ''' Layer name passed to createLayer for each insert; all imported blocks go onto this one
    ''' layer.
    ''' </summary>
    Private pBlockLayerName As String = "CBoxExcelPnt"
    ''' <summary>
    ''' Tag of the attribute that receives the row ID as text. No property exposes it, so it always
    ''' keeps this value.
    ''' </summary>
    Private pBlockIDAttrName As String = "ID"
    ''' <summary>
    ''' Multiplier applied to every block scale; when no size column is set it is the scale itself.
    ''' The setter keeps it above 0.
    ''' </summary>
    Private pBlockScaleFactor As Double = 1.0
    ''' <summary>
    ''' Left empty, or pointing to a file that does not exist, makes importFromExcel fall back to
    ''' getFileNameXLSX.
    ''' </summary>
    Private pSourceFilePath As String = ""

    ''' <summary>
    ''' Column numbers are 1-based worksheet column indexes passed straight to GetValue; the
    ''' defaults read ID, X, Y and Z from columns 1 to 4.
    ''' </summary>
    Private pIDColNum As Integer = 1
    Private pXCoordColNum As Integer = 2
    Private pYCoordColNum As Integer = 3
    Private pZCoordColNum As Integer = 4
    ''' <summary>
    ''' -1 means the column is not used: readSheet only reads a column whose number is greater than
    ''' 0. Without a size column every block gets pBlockScaleFactor, and without a rotation column
    ''' every rotation is 0.
    ''' </summary>
    Private pBlockSizeColNum As Integer = -1
    Private pRotationAngleColNum As Integer = -1
    ''' <summary>
    ''' Multiplies the raw Z cell before it is stored, so it affects both the insertion elevation
    ''' and the colour range. A negative value flips the sign of every Z, so the largest raw values
    ''' become the lowest points.
    ''' </summary>
    Private pZScaleFactor As Double = 1.0
    ''' <summary>
    ''' 1-based row where reading starts; the default of 2 skips one header row.
    ''' </summary>
    Private pStartRow As Integer = 2
    Private pExplode As Boolean = False

    ''' <summary>
    ''' Colour endpoints are kept as separate bytes so they can be serialized. Min defaults to
    ''' (255,255,0) and Max to (255,0,0); assignColor gives the Min colour to the highest Z and the
    ''' Max colour to the lowest Z.
    ''' </summary>
    Private pMinColorRGB_R As Byte = 255
    Private pMinColorRGB_G As Byte = 255
    Private pMinColorRGB_B As Byte = 0
    Private pMaxColorRGB_R As Byte = 255
    Private pMaxColorRGB_G As Byte = 0
    Private pMaxColorRGB_B As Byte = 0

#End Region

#Region "Getter/Setter Paths"

    ''' <summary>
    ''' The Editor attribute attaches an .xlsx file picker in the property grid. The path is not
    ''' checked here; its existence is tested only when the import runs.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Excel-File Path")> _
    <System.ComponentModel.Description("Path to source data" & vbCrLf & "Pfad zu Quelldaten.")> _
    <System.ComponentModel.Category("Function-Details")> _
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_XLSX_OPEN), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property SourceFilePath As String
        Get
            Return pSourceFilePath
        End Get
        Set(ByVal value As String)
            pSourceFilePath = value
        End Set
    End Property

#End Region

#Region "Getter/Setter General"

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Blockname")> _
    <System.ComponentModel.Description("Name of block to be inserted" & vbCrLf & "Blockname des einzufügenden Blocks.")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property BlockName As String
        Get
            Return pBlockName
        End Get
        Set(ByVal value As String)
            pBlockName = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Block Layername")> _
    <System.ComponentModel.Description("Layer to insert blocks into" & vbCrLf & "Layer in welchen die Blöcke eingefügt werden sollen.")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property BlockLayerName As String
        Get
            Return pBlockLayerName
        End Get
        Set(ByVal value As String)
            pBlockLayerName = value
        End Set
    End Property


    ''' <summary>
    ''' Accepts a positive column number or the -1 sentinel. Zero and any other negative value show
    ''' a message in the current language and leave the previous value unchanged instead of
    ''' throwing.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Block Size Column Number")> _
    <System.ComponentModel.Description("Column number for scale factor of block insertion. (if -1, Block Scale Factor will be used)" & vbCrLf & "Spaltennummer für Skalierfaktor für Blockeinfügung. (wenn -1 dann wird Block Scale Factor verwendet)")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property BlockSizeColNum As Integer
        Get
            Return pBlockSizeColNum
        End Get
        Set(ByVal value As Integer)
            If value > 0 Then
                pBlockSizeColNum = value
            ElseIf value = -1 Then
                pBlockSizeColNum = -1
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert für Spaltennummer muss > 0 sein, oder -1 für 'kein Spalte für Skalierfaktor'.")
                Else
                    MsgBox("Value for column number has to be > 0, or -1 for 'no block scale value defined'.")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as the other validating setters: a value of 0 or less is reported in a message
    ''' box and the old factor stays.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Block Scale Factor")> _
    <System.ComponentModel.Description("Scale factor for block insertion" & vbCrLf & "Skalierfaktor für Blockeinfügung.")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property BlockScaleFactor As Double
        Get
            Return pBlockScaleFactor
        End Get
        Set(ByVal value As Double)
            If value > 0.0 Then
                pBlockScaleFactor = value
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert für Skalierfaktor muss > 0.0 sein.")
                Else
                    MsgBox("Value for block scalefactor has to be > 0.0")
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' XmlIgnore keeps the Color structure out of XML serialization. The value is actually held by
    ''' the three hidden byte properties, which this getter recombines into an opaque colour.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.Xml.Serialization.XmlIgnore()> _
    <System.ComponentModel.DisplayName("Max Depth Color")> _
    <System.ComponentModel.Description("Color for deepest point" & vbCrLf & "Farbe für tiefsten Punkt.")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property MaxColorRGB As System.Drawing.Color
        Get
            Return Drawing.Color.FromArgb(pMaxColorRGB_R, pMaxColorRGB_G, pMaxColorRGB_B)
        End Get
        Set(value As System.Drawing.Color)
            pMaxColorRGB_R = value.R
            pMaxColorRGB_G = value.G
            pMaxColorRGB_B = value.B
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid but public and read/write, so these bytes, and not the Color property,
    ''' are what persist the colour endpoint.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Property MinColorRGB_R As Byte
        Get
            Return pMinColorRGB_R
        End Get
        Set(value As Byte)
            pMinColorRGB_R = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property MinColorRGB_G As Byte
        Get
            Return pMinColorRGB_G
        End Get
        Set(value As Byte)
            pMinColorRGB_G = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property MinColorRGB_B As Byte
        Get
            Return pMinColorRGB_B
        End Get
        Set(value As Byte)
            pMinColorRGB_B = value
        End Set
    End Property

    ''' <summary>
    ''' Colour applied to the point with the highest Z after scaling; points in between are
    ''' interpolated towards the Max Depth Color.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.Xml.Serialization.XmlIgnore()> _
    <System.ComponentModel.DisplayName("Min Depth Color")> _
    <System.ComponentModel.Description("color for highest point" & vbCrLf & "Farbe für höchten Punkt.")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property MinColorRGB As System.Drawing.Color
        Get
            Return Drawing.Color.FromArgb(pMinColorRGB_R, pMinColorRGB_G, pMinColorRGB_B)
        End Get
        Set(value As System.Drawing.Color)
            pMinColorRGB_R = value.R
            pMinColorRGB_G = value.G
            pMinColorRGB_B = value.B
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property MaxColorRGB_R As Byte
        Get
            Return pMaxColorRGB_R
        End Get
        Set(value As Byte)
            pMaxColorRGB_R = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property MaxColorRGB_G As Byte
        Get
            Return pMaxColorRGB_G
        End Get
        Set(value As Byte)
            pMaxColorRGB_G = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property MaxColorRGB_B As Byte
        Get
            Return pMaxColorRGB_B
        End Get
        Set(value As Byte)
            pMaxColorRGB_B = value
        End Set
    End Property

    ''' <summary>
    ''' IDs also become the dictionary keys in readSheet, so this column must hold unique values, or
    ''' the read fails.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("ID Column Number")> _
    <System.ComponentModel.Description("Number of column containing IDs" & vbCrLf & "Spaltennummer mit IDs.")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property IDColNum As Integer
        Get
            Return pIDColNum
        End Get
        Set(ByVal value As Integer)
            If value > 0 Then
                pIDColNum = value
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert für Spaltennummer muss > 0 sein.")
                Else
                    MsgBox("Value for column number has to be > 0")
                End If
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("X Coordinate Column Number")> _
    <System.ComponentModel.Description("Number of column containing X-coordiantes" & vbCrLf & "Spaltennummer mit X-Koordinaten.")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property XCoordColNum As Integer
        Get
            Return pXCoordColNum
        End Get
        Set(ByVal value As Integer)
            If value > 0 Then
                pXCoordColNum = value
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert für Spaltennummer muss > 0 sein.")
                Else
                    MsgBox("Value for column number has to be > 0")
                End If
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Y Coordinate Column Number")> _
    <System.ComponentModel.Description("Number of column containing Y-coordiantes" & vbCrLf & "Spaltennummer mit Y-Koordinaten.")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property YCoordColNum As Integer
        Get
            Return pYCoordColNum
        End Get
        Set(ByVal value As Integer)
            If value > 0 Then
                pYCoordColNum = value
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert für Spaltennummer muss > 0 sein.")
                Else
                    MsgBox("Value for column number has to be > 0")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' With -1, every Z is 0.0 and the Z range is zero. assignColor then returns the Max Depth
    ''' Color for all points and every block sits at elevation 0.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Z Coordinate Column Number")> _
    <System.ComponentModel.Description("Number of column containing Z-coordinates (-1 if no Z-value specified)" & vbCrLf & "Spaltennummer mit Z-Koordinaten (-1 wenn kein Z-Wert definiert).")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property ZCoordColNum As Integer
        Get
            Return pZCoordColNum
        End Get
        Set(ByVal value As Integer)
            If value > 0 Then
                pZCoordColNum = value
            ElseIf value = -1 Then
                pZCoordColNum = -1
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert für Spaltennummer muss > 0 sein, oder -1 für 'kein Spalte für Z'.")
                Else
                    MsgBox("Value for column number has to be > 0, or -1 for 'no z value defined'.")
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Cell values in this column are read as degrees; importFromExcel converts them to radians
    ''' when inserting.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Rotation Column Number")> _
    <System.ComponentModel.Description("Number of column containing rotation values (-1 if no rotation value specified)" & vbCrLf & "Spaltennummer mit Rotationswerten (-1 wenn kein Rotations-Wert definiert).")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property RotationAngleColNum As Integer
        Get
            Return pRotationAngleColNum
        End Get
        Set(ByVal value As Integer)
            If value > 0 Then
                pRotationAngleColNum = value
            ElseIf value = -1 Then
                pRotationAngleColNum = -1
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert für Spaltennummer muss > 0 sein, oder -1 für 'kein Spalte für Rotation'.")
                Else
                    MsgBox("Value for column number has to be > 0, or -1 for 'no rotation value defined'")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Zero is refused because it would collapse every Z to 0. Negative factors pass and mirror the
    ''' elevations.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Z Coordinate Scale Factor")> _
    <System.ComponentModel.Description("Scale factor for Z-cooridinate" & vbCrLf & "Skalierfaktor für Z-Koordinate.")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property ZScaleFactor As Double
        Get
            Return pZScaleFactor
        End Get
        Set(ByVal value As Double)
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

    ''' <summary>
    ''' The first row number accepted is 1; readSheet reads from here to the last used row of the
    ''' sheet.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("First Row Number with Values")> _
    <System.ComponentModel.Description("Index of first row containing data (start to read values)" & vbCrLf & "Index der ersten Zeile mit Daten (ab welcher Zeile Daten gelesen werden).")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property StartRow As Integer
        Get
            Return pStartRow
        End Get
        Set(ByVal value As Integer)
            If value > 0 Then
                pStartRow = value
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert für 'First Row Number with Values' muss > 0 sein.")
                Else
                    MsgBox("Value for 'First Row Number with Values' has to be > 0.")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' When True, explodeBlocks replaces each inserted reference with its loose entities, dropping
    ''' the attributes and the ID text with them.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Explode Block after Insert")> _
    <System.ComponentModel.Description("Explodes the Block and removes Attributes" & vbCrLf & "Explodiert den Block und Attribute werden entfernt.")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property Explode As Boolean
        Get
            Return pExplode
        End Get
        Set(ByVal value As Boolean)
            pExplode = value
        End Set
    End Property

#End Region

#End Region

#Region "Common Members"

#Region "AutoCAD Script Properties (Read-Only)"

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Excel-Daten: als Blöcke einfügen"
            Else
                Return "Excel-Sheet: insert blocks"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Built from the group name and the item name, joined by a colon and a line break, so its
    ''' uniqueness depends on the item name within the group.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        'MUST BE UNIQUE (grouping is handled through AcScriptItemGroupName)
        Get
            Return AcScriptItemGroupName & ": " & vbCrLf & AcScriptItemName
        End Get
    End Property

    ''' <summary>
    ''' The group label comes from a shared constant table indexed by the numeric language code.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCK(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

#Region "Special CBox Properties (Read-Only)"

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Excel-Daten: als Blöcke einfügen"
            Else
                Return "Excel-Sheet: insert blocks"
            End If
        End Get

    End Property

    ''' <summary>
    ''' Returns a German text for a language code starting with DE and English otherwise; the German
    ''' text also mentions classification by Z.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim ReturnValue As String = ""

        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            ReturnValue = "Fügt Blöcke laut Koordinaten- und Skalierungswerten der Tabelle in die Zeichnung ein (Nach Z klassifiziert)"
            ReturnValue &= vbCrLf
        Else
            ReturnValue = "Inserts blocks according to coordinates and scale factors listed in a data sheet"
            ReturnValue &= vbCrLf
        End If

        Return ReturnValue
    End Function


    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*,DALLAVIO"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2021-10-20"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-02-28"
        End Get
    End Property

    ''' <summary>
    ''' The registration name appears in the not-activated message written by executeFunction.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"

    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

#End Region

#Region "CBox Common Functions"

    ''' <summary>
    ''' Does no setup and ignores Path; the assignment inside Try cannot fail, so the result is
    ''' always True.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim ReturnValue As Boolean = False

        Try
            ReturnValue = True
        Catch ex As Exception
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Runs the import only when IsActivated accepts the executing assembly. Any exception escaping
    ''' importFromExcel becomes False plus a generic message, so callers only ever see the Boolean
    ''' result.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim ReturnValue As Boolean = True

        Dim objModule As AcScriptObjects_CADBLOCK_ImportFromExcel = Me
        If objModule.IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then
            Try
                ReturnValue = importFromExcel(AcadDoc)
            Catch ex As Exception
                ReturnValue = False
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim importieren der Excel Daten.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error importing data from Excel.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                End If
            End Try
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & objModule.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & objModule.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            End If
            ReturnValue = False
        End If

        Return ReturnValue
    End Function

#End Region

#End Region
    'Specific functions for this action
    Public Function importFromExcel(ByRef AcadDoc As Document) As Boolean

        'Database
        Dim Db As Teigha.DatabaseServices.Database = AcadDoc.Database
        ' The import runs as stages gated by Bso_CheckFlow. Each stage runs only if all earlier
        ' ones succeeded, every failure posts a message and clears the flag, and the flag is the
        ' return value.
        Dim AcDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim Tr_Act As Teigha.DatabaseServices.Transaction = Nothing  'New Transaction
        Dim Bso_CheckFlow As Boolean = True

        'access excel data base
        Dim File As String = ""
        If Bso_CheckFlow Then
            ' A configured path that exists is used directly. Otherwise getFileNameXLSX is called
            ' with an empty argument, and its result is accepted only if it is non-blank and the
            ' file exists.
            If Not String.IsNullOrWhiteSpace(pSourceFilePath) AndAlso System.IO.File.Exists(pSourceFilePath) Then
                File = pSourceFilePath
            Else
                Try
                    Dim FileStr As String = AcScriptObjects_ExcelExport_CommonFunctions.getFileNameXLSX("")
                    If (Not String.IsNullOrWhiteSpace(FileStr) AndAlso My.Computer.FileSystem.FileExists(FileStr)) Then
                        File = FileStr
                    Else
                        Bso_CheckFlow = False
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Excel-Datei nicht angegeben", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Excel-File not defined", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                        End If
                    End If
                Catch excError As Exception
                    Bso_CheckFlow = False
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Excel-Datei nicht gültig", excError, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Excel-File not valid", excError, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                    End If
                End Try
            End If
        End If

        Dim dbExcel As OfficeOpenXml.ExcelPackage = Nothing
        If Bso_CheckFlow Then
            Try
                ' The workbook is opened from a FileInfo. If opening throws, only a message is
                ' posted and the later stages are skipped.
                dbExcel = New OfficeOpenXml.ExcelPackage(New System.IO.FileInfo(File))
            Catch excError As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Data Sheet konnte nicht geöffnet werden", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Data Sheet could not be opened", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                End If
                Bso_CheckFlow = False
            End Try
        End If

        'read Data
        Dim BlockInsertPnts As New Dictionary(Of Integer, BlockClasses.BlockInsert)
        ' The bounds start at opposite extremes so the first point sets both. With no rows they
        ' stay untouched, but then the insert loop has nothing to do.
        Dim minZ As Double = Double.MaxValue
        Dim maxZ As Double = Double.MinValue
        If Bso_CheckFlow Then
            If Not dbExcel Is Nothing Then
                ' Only the worksheet at index 1 of the workbook is read.
                Dim WkSheet As OfficeOpenXml.ExcelWorksheet = dbExcel.Workbook.Worksheets(1)
                BlockInsertPnts = readSheet(WkSheet)
                ' readSheet returns Nothing after any bad row, which stops the import here before
                ' the drawing is touched.
                If Not BlockInsertPnts Is Nothing Then
                    For Each InsPnt As BlockClasses.BlockInsert In BlockInsertPnts.Values
                        If InsPnt.Z > maxZ Then
                            maxZ = InsPnt.Z
                        End If
                        If InsPnt.Z < minZ Then
                            minZ = InsPnt.Z
                        End If
                    Next
                Else
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim auslesen der Quelldaten", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error reading source data", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                    End If
                    Bso_CheckFlow = False
                End If
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Quelldaten Datei nicht gefunden", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Source data not found", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                End If
                Bso_CheckFlow = False
            End If
        End If

        'write to database
        If Bso_CheckFlow Then
            Try
                '   transaction start
                AcDocLock = AcadDoc.LockDocument
                Tr_Act = AcadDoc.Database.TransactionManager.StartTransaction
                ' Model space is opened for write once and reused both for the inserts and for the
                ' exploded entities.
                Dim AcadModelSpace As Teigha.DatabaseServices.BlockTableRecord = getModelSpace(Tr_Act, Db, Teigha.DatabaseServices.OpenMode.ForWrite)

                ' Keeps the inserted references, still open in this transaction, so explodeBlocks
                ' can work on them before the commit.
                Dim blockRefs As List(Of Teigha.DatabaseServices.BlockReference) = New List(Of BlockReference)
                For Each BlkIns As BlockClasses.BlockInsert In BlockInsertPnts.Values
                    ' The layer ID is requested with the same arguments for every insert, so all
                    ' blocks share one layer.
                    Dim lyrID As ObjectId = createLayer(Tr_Act, Db, pBlockLayerName, 7, -1, 0.0, "", True, True, 0)

                    ' Rotation goes from the sheet's degrees to radians, for example 90 becomes
                    ' π/2 ≈ 1.5708. The per-row scale is applied uniformly on X, Y and Z.
                    Dim blkID As ObjectId = CBoxToolsCAD.insertBlockRef(pBlockName, AcadModelSpace, BlkIns.Pnt, BlkIns.Rotation * Math.PI / 180, New Teigha.Geometry.Scale3d(BlkIns.Scale), lyrID, True, True, Db, Tr_Act)
                    ' An invalid or erased ID is treated as a missing block definition. The loop
                    ' stops and, since the flag is now False, the transaction is never committed,
                    ' so the inserts made earlier in this run are discarded too.
                    If blkID.IsValid AndAlso Not blkID.IsErased Then
                        Dim blkRef As Teigha.DatabaseServices.BlockReference = Tr_Act.GetObject(blkID, Teigha.DatabaseServices.OpenMode.ForWrite)
                        ' Colours are relative to the Z range of this sheet only, so the same Z
                        ' can get a different colour in another import.
                        blkRef.Color = assignColor(MinColorRGB, MaxColorRGB, BlkIns.Z, minZ, maxZ)
                        ' Stores the ID as text in the attribute with tag pBlockIDAttrName.
                        BlockRefSetAttValue(Tr_Act, blkRef.AttributeCollection, pBlockIDAttrName, BlkIns.ID.ToString, False, False)
                        blockRefs.Add(blkRef)
                    Else
                        Bso_CheckFlow = False
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Block konnte nicht gefunden werden: " & pBlockName, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Block could not be found: " & pBlockName, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                        End If
                        Exit For
                    End If
                Next

                '   explode
                If Bso_CheckFlow Then
                    If pExplode Then
                        ' Runs inside the same transaction, so the exploded result and the erased
                        ' references are committed together with everything else.
                        Dim ExplodedEnts As DBObjectCollection = explodeBlocks(Tr_Act, AcadModelSpace, blockRefs)
                        If ExplodedEnts.Count >= 0 Then
                            '   nix tun
                        Else
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Blöcke konnten nicht explodiert werden", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                            Else
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Block could not be exploded", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                            End If
                        End If
                    End If
                End If

                '   commit
                If Bso_CheckFlow Then
                    ' Commit happens only once, after all inserts and the optional explode, so the
                    ' drawing receives either all of this run's changes or none.
                    Tr_Act.Commit()
                End If

            Catch excError As Exception
                ' Any exception in the database stage yields a generic insert message; the
                ' transaction is then disposed without commit.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Block konnte nicht eingefuegt werden", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Block could not be inserted", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                End If
                Bso_CheckFlow = False
            Finally
                ' Disposing an uncommitted transaction aborts its changes. The lock is released
                ' only after the transaction is gone.
                If Not (Tr_Act Is Nothing) Then Tr_Act.Dispose() : Tr_Act = Nothing
                If Not (AcDocLock Is Nothing) Then AcDocLock.Dispose() : AcDocLock = Nothing
            End Try
        End If
        ' The package is disposed on every path that reaches this point, including failures that
        ' happened after it opened.
        If Not (dbExcel Is Nothing) Then dbExcel.Dispose()

        Return Bso_CheckFlow
    End Function

    ''' <summary>
    ''' Builds one BlockInsert per row, keyed by ID. Rows with an empty ID cell are skipped
    ''' silently. An empty X, Y, Z, rotation or size cell, or a repeated ID, throws inside the row;
    ''' the row number is reported, and the whole result becomes Nothing, so one bad row cancels the
    ''' import.
    ''' </summary>
    Private Function readSheet(ByRef Sheet As OfficeOpenXml.ExcelWorksheet) As Dictionary(Of Integer, BlockClasses.BlockInsert)
        Dim ReturnValue As New Dictionary(Of Integer, BlockClasses.BlockInsert)
        ' Dimension.End.Row is the last row of the used range, so trailing blank rows are not
        ' visited.
        Dim LastRow As Integer = Sheet.Dimension.End.Row
        Dim checkflow As Boolean = True
        For index As Integer = pStartRow To LastRow
            Try
                If Not Sheet.GetValue(index, pIDColNum) Is Nothing Then
                    ' Val reads the leading numeric part and ignores embedded spaces, so "12 m"
                    ' gives 12 and purely alphabetic text gives 0. Convert.ToInt32 then rounds to
                    ' even, so 7.5 becomes 8 and 6.5 becomes 6.
                    Dim ID As Integer = Convert.ToInt32(Val(Sheet.GetValue(index, pIDColNum).ToString.Trim))
                    Dim X As Double = Val(Sheet.GetValue(index, pXCoordColNum).ToString.Trim)
                    Dim Y As Double = Val(Sheet.GetValue(index, pYCoordColNum).ToString.Trim)
                    Dim Z As Double = 0.0
                    If pZCoordColNum > 0 Then
                        ' Z is scaled when it is read, for example a cell value of 12.5 with
                        ' factor -1 is stored as -12.5, and every later step uses the scaled
                        ' value.
                        Z = Val(Sheet.GetValue(index, pZCoordColNum).ToString.Trim) * pZScaleFactor
                    End If
                    Dim Rotation As Double = 0.0
                    If pRotationAngleColNum > 0 Then
                        Rotation = Val(Sheet.GetValue(index, pRotationAngleColNum).ToString.Trim)
                    End If
                    Dim Scale As Double = pBlockScaleFactor
                    If pBlockSizeColNum > 0 Then
                        Dim strMod As String = Sheet.GetValue(index, pBlockSizeColNum).ToString.Trim
                        Try
                            ' Only the last four characters of the size cell are read as a number
                            ' and then multiplied by pBlockScaleFactor, for example "XY0150" gives
                            ' Val("0150") = 150, times 1.0 = 150. Text shorter than four
                            ' characters makes Substring throw, and the empty Catch keeps plain
                            ' pBlockScaleFactor.
                            Scale = Val(strMod.Substring(strMod.Length - 4, 4)) * pBlockScaleFactor
                        Catch ex As Exception
                        End Try
                    End If

                    Dim BlkInsert As New BlockClasses.BlockInsert(ID, X, Y, Z, Scale, Rotation)
                    ' Add throws on an ID that is already present; the outer Catch turns that into
                    ' a row error.
                    ReturnValue.Add(ID, BlkInsert)
                End If
            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Evaluieren der Punkte in der Excel-Datei (Zeilennummer: " & index.ToString & ")", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error evaluating points inside Excel-file (Row: " & index.ToString & ")", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                End If
                checkflow = False
            End Try
            ' Stops at the first failing row, so later rows are not evaluated or reported.
            If Not checkflow Then Exit For
        Next

        If Not checkflow Then
            ReturnValue = Nothing
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' For each reference, explodes it into model space, gives every resulting entity except
    ''' attribute definitions the reference's colour, erases the original, and returns all added
    ''' entities. It must run in the transaction that opened the references for write.
    ''' </summary>
    Private Function explodeBlocks(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, ByRef Blocks As List(Of BlockReference)) As DBObjectCollection
        Dim ReturnValue As New DBObjectCollection

        For Each Blk As BlockReference In Blocks
            Dim ents As New DBObjectCollection

            'make attributes invisible
            For Each I As ObjectId In Blk.AttributeCollection
                ' Every attribute reference is opened for write through the same transaction, its
                ' text is cleared and it is erased, so no ID text remains once the reference
                ' itself is erased below.
                Dim AttRef As AttributeReference = CType(TrAct.GetObject(I, Teigha.DatabaseServices.OpenMode.ForWrite), AttributeReference)
                AttRef.TextString = ""
                AttRef.Erase()
            Next

            ' Explode fills ents with new entities that are not yet in the database; each one kept
            ' must be appended to the space and registered with the transaction to persist.
            Blk.Explode(ents)
            For Each e As Entity In ents
                ' Attribute definitions coming from the block definition are recognised by their
                ' type name, compared in upper case, and left out of the drawing.
                If Not e.GetType.Name.ToUpper = "ATTRIBUTEDEFINITION" Then
                    ' The pieces inherit the Z colour of the reference instead of their colours in
                    ' the block definition.
                    e.Color = Blk.Color
                    Space.AppendEntity(e)
                    TrAct.AddNewlyCreatedDBObject(e, True)
                    ReturnValue.Add(e)
                End If
            Next
            ' Erasing the reference leaves only the loose entities where the block was.
            Blk.Erase()
        Next

        Return ReturnValue
    End Function


    ''' <summary>
    ''' Linear interpolation per RGB channel between maxCol at MinZ and minCol at MaxZ.
    ''' </summary>
    Private Function assignColor(minCol As Drawing.Color, maxCol As Drawing.Color, Value As Double, MinZ As Double, MaxZ As Double) As Teigha.Colors.Color
        Dim ReturnValue As New Teigha.Colors.Color

        ' The differences are taken as min minus max, so the interpolation starts at maxCol and
        ' moves towards minCol as the ratio grows.
        Dim rDiv As Double = Val(minCol.R) - Val(maxCol.R)
        Dim gDiv As Double = Val(minCol.G) - Val(maxCol.G)
        Dim bDiv As Double = Val(minCol.B) - Val(maxCol.B)

        Dim maxDiff As Double = MaxZ - MinZ

        ' ratio is 0 at MinZ and 1 at MaxZ. When all Z values are equal the range is 0, and ratio
        ' is set to 0 instead of dividing.
        Dim ratio As Double = If(maxDiff = 0, 0.0, (Value - MinZ) / (MaxZ - MinZ))

        ' With ratio between 0 and 1, each channel stays between the two endpoint bytes, so
        ' Convert.ToByte stays in range. Example with the defaults and a Z range of 10 to 20: Z=15
        ' gives ratio 0.5 and G = 0 + 0.5*255 = 127.5, which Math.Round rounds to even 128, giving
        ' (255,128,0). Z=10 gives (255,0,0) and Z=20 gives (255,255,0).
        Dim R As Byte = Convert.ToByte(Math.Round(maxCol.R + (ratio * rDiv), 0))
        Dim G As Byte = Convert.ToByte(Math.Round(maxCol.G + (ratio * gDiv), 0))
        Dim B As Byte = Convert.ToByte(Math.Round(maxCol.B + (ratio * bDiv), 0))

        ReturnValue = Teigha.Colors.Color.FromRgb(R, G, B)

        Return ReturnValue
    End Function

#Region "Helper Classes"

    ''' <summary>
    ''' Container class that only groups the row record type.
    ''' </summary>
    Friend Class BlockClasses
        ''' <summary>
        ''' Read-only holder for one sheet row: Z is already multiplied by the Z scale factor,
        ''' Rotation is in degrees, and Scale is the final uniform scale.
        ''' </summary>
        Public Class BlockInsert
            Private pID As Integer
            Private pX As Double
            Private pY As Double
            Private pZ As Double
            Private pPnt3D As Teigha.Geometry.Point3d
            Private pScale As Double
            Private pRotation As Double

            Public Sub New(ID As Integer, X As Double, Y As Double, Z As Double, Scale As Double, Optional Rotation As Double = 0.0)
                pID = ID
                pX = X
                pY = Y
                pZ = Z
                ' The point is built once from the same X, Y and Z, so Pnt always matches the
                ' separate coordinate properties.
                pPnt3D = New Teigha.Geometry.Point3d(X, Y, Z)
                pScale = Scale
                pRotation = Rotation
            End Sub

            Public ReadOnly Property ID As Integer
                Get
                    Return pID
                End Get
            End Property
            Public ReadOnly Property X As Double
                Get
                    Return pX
                End Get
            End Property
            Public ReadOnly Property Y As Double
                Get
                    Return pY
                End Get
            End Property
            Public ReadOnly Property Z As Double
                Get
                    Return pZ
                End Get
            End Property
            Public ReadOnly Property Pnt As Teigha.Geometry.Point3d
                Get
                    Return pPnt3D
                End Get
            End Property
            Public ReadOnly Property Scale As Double
                Get
                    Return pScale
                End Get
            End Property
            Public ReadOnly Property Rotation As Double
                Get
                    Return pRotation
                End Get
            End Property
        End Class
    End Class

#End Region

End Class
