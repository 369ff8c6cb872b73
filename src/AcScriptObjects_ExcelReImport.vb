' Wraps a reimport of block attribute values from an Excel workbook as a pluggable, serializable
' script item with a bilingual name, group, description and tree icons. executeFunction first
' checks that the module is activated and then calls importFromExcel. importFromExcel locks the
' document, opens one transaction, and hands the configured file, sheet, attribute filter, header
' and start rows, and add-attributes flag to a shared helper. The helper's result decides whether
' the transaction is committed. The property grid edits the settings through properties that trim
' or reject input before storing it in the private fields at the end of the class.
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices

Imports CBoxTools
Imports CBoxToolsCAD

''' <summary>
''' Marked Serializable so that instances, with their settings fields, can be persisted by the host;
''' the icon properties carry XmlIgnore and stay out of XML output.
''' </summary>
<Serializable()> Public Class AcScriptObjects_ExcelReImport
    Inherits CBoxBase

    ''' <summary>
    ''' The language is chosen by prefix: a short code of "de" or "DE" gives the German text, and
    ''' any other code, including an empty one, gives English.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Reimport Block-Attribute aus Excel"
            Else
                Return "Reimport block-attributes from Excel"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Built from AcScriptItemGroupName, so the group label heads the description on its own line.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf &
                        "Reimport Blöcke-Attribute aus Excel"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf &
                        "Reimport blocks-attributes from Excel"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The group label is looked up by the integer language code rather than by the "DE" prefix
    ''' test used by the other texts.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxConstants.CBoxGroupName_BLOCKATT(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2019-04-01"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2022-07-27"
        End Get
    End Property
    ''' <summary>
    ''' Reports readiness by returning AcScriptItemEnabled, which is fixed to True here. Any
    ''' exception leaves the result False, so a failing check reads as "not ready" instead of
    ''' propagating.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bReturn As Boolean = False

        Try
            bReturn = AcScriptItemEnabled

        Catch ex As Exception

        End Try

        Return bReturn
    End Function
    ''' <summary>
    ''' Each extra line is appended after a vbCrLf, so the long description shows three lines in
    ''' either language.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim sReturn As String = ""

        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            sReturn = "Diese Funktion reimportiert Attributsinhalte aus einem XLSX, welches mit der Export-Funktion erstellt wurde."
            sReturn &= vbCrLf & "In der XLSX-Datei müssen Attributsname (in Überschrift) sowie Block-Handle und DWG-Name übereinstimmen."
            sReturn &= vbCrLf & "2022-07-27: wenn mehr XLS-Spalten existieren, für die es kein Block-Attribut gibt, werden bei Bedarf die Attribute (als unsichtbar) hinzugefügt."
        Else
            sReturn = "This function reimports attributes values from a XLSX-file"
            sReturn &= vbCrLf & "In the XLSX-file the attribute-name, the block-handle and the dwg-name have to match."
            sReturn &= vbCrLf & "2022-07-27: if the XLS has colums for which no block-attribute exists, these attributes can be added, if necessary (as invisible attributes)."
        End If

        Return sReturn
    End Function
    ''' <summary>
    ''' VB field initializers run before the constructor body, so on a new instance both icon fields
    ''' are Nothing here and the embedded resources are loaded. A failed load is only reported, so
    ''' the icon stays Nothing and construction still succeeds.
    ''' </summary>
    Public Sub New()
        If pUserDef_FunctionTreeIconImageSmall_XLS Is Nothing Then

            Try
                pUserDef_FunctionTreeIconImageSmall_XLS = My.Resources.ExportToExcel_16x16

            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error loading icon(s) / Fehler beim Laden von Icon(s)", ex, CType(160, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
            End Try

        End If

        If pUserDef_FunctionTreeIconImageLarge_XLS Is Nothing Then

            Try
                pUserDef_FunctionTreeIconImageLarge_XLS = My.Resources.ExportToExcel_24x24

            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error loading icon(s) / Fehler beim Laden von Icon(s)", ex, CType(160, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' These hold the icons that the overriding UserDef_FunctionTreeIcon properties return, instead
    ''' of the base class storage.
    ''' </summary>
    Private pUserDef_FunctionTreeIconImageSmall_XLS As Drawing.Image = Nothing
    Private pUserDef_FunctionTreeIconImageLarge_XLS As Drawing.Image = Nothing

    ' Userdefined (individual) and used by this class only
    <System.ComponentModel.Browsable(True),
    System.Xml.Serialization.XmlIgnoreAttribute(),
    System.ComponentModel.DisplayName(vbTab & vbTab & "Function Tree-IconImage small"),
    System.ComponentModel.Description("Icon for function/node in tree"),
    System.ComponentModel.Category("Global"),
    System.ComponentModel.Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overrides Property UserDef_FunctionTreeIconImageSmall() As Image
        Get
            ' Returns the class's own field, not the base value.
            Return pUserDef_FunctionTreeIconImageSmall_XLS
        End Get
        Set(ByVal value As Image)
            ' Writes both the local field and the base property, so the getter here and any code
            ' reading the base see the same image.
            pUserDef_FunctionTreeIconImageSmall_XLS = value
            MyBase.UserDef_FunctionTreeIconImageSmall = value
        End Set
    End Property
    ' This property can be overwritten in Child class - Userdefined (individual) and used by this class only
    <System.ComponentModel.Browsable(True),
    System.Xml.Serialization.XmlIgnoreAttribute(),
    System.ComponentModel.DisplayName(vbTab & vbTab & "Function Tree-IconImage small"),
    System.ComponentModel.Description("Icon for function/node in tree (preview in popup)"),
    System.ComponentModel.Category("Global"),
    System.ComponentModel.Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overrides Property UserDef_FunctionTreeIconImageLarge() As Image
        Get
            ' Like the small icon, this getter reads only the local field that the setter keeps in
            ' step with the base.
            Return pUserDef_FunctionTreeIconImageLarge_XLS
        End Get
        Set(ByVal value As Image)
            pUserDef_FunctionTreeIconImageLarge_XLS = value
            MyBase.UserDef_FunctionTreeIconImageLarge = value
        End Set
    End Property

    ''' <summary>
    ''' Acts as the entry point the host calls. It returns True only when the module is activated
    ''' and the import committed.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim bReturn As Boolean = False

        ' Activation is checked against the assembly this class lives in. When it fails, the
        ' message names the registered app name and the assembly name, and nothing in the drawing
        ' is touched.
        If IsActivated(System.Reflection.Assembly.GetExecutingAssembly()) Then
            bReturn = importFromExcel(AcadDoc)
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            bReturn = False
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Writes the attribute values of the XLSX file into the drawing's block references (the work
    ''' behind the activation check).
    ''' </summary>
    Public Function importFromExcel(ByRef AcadDoc As Document) As Boolean
        ' Both handles start as Nothing so the Finally block can tell which resources were
        ' actually acquired before a failure.
        Dim bReturn As Boolean = False
            Dim oDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
            Dim oTR As Teigha.DatabaseServices.Transaction = Nothing

            Try
                ' The document is locked before the transaction starts, and the Finally block
                ' releases them in reverse order: transaction first, then lock.
                oDocLock = AcadDoc.LockDocument
                oTR = AcadDoc.TransactionManager.StartTransaction()

                Dim bGood As Boolean = True

                ' All matching, writing and optional adding of attributes happens inside the
                ' helper, within this single transaction; IncludeXRef is not among the arguments
                ' passed.
                If bGood Then bGood = AcScriptObjects_ExcelExport_CommonFunctions.importAttributValuesFromXLSX(AcadDoc.Database, oTR, pSourceFileName, pSourceSheetName, pAttributeNamesToWorkOn, pRow_Header, pRow_Start, pAddAttributesAutomatically)

                ' Commit happens only on a True result. Otherwise the transaction is disposed
                ' uncommitted, so any partial changes the helper made are rolled back.
                If bGood Then
                    oTR.Commit()
                    bReturn = True
                End If

            Catch ex As Exception
                ' An exception also ends in dispose without commit, so the drawing is left
                ' unchanged and the method returns False.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Durchführen von 'executeFunction'.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error running 'executeFunction'.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
                bReturn = False

            Finally
                If Not (oTR Is Nothing) Then
                    oTR.Dispose()
                    oTR = Nothing
                End If
                If Not (oDocLock Is Nothing) Then
                    oDocLock.Dispose()
                    oDocLock = Nothing
                End If

            End Try
        Return bReturn
    End Function

    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue("<<DrawingName>>.XLSX"),
    System.ComponentModel.DisplayName("FileName (to read from)"),
    System.ComponentModel.Description("Name of Excel-File to be used for importing data." & vbCrLf &
                    "If '<<DrawingName>>' is part of this value the source file-name will automatically be created as the same folder as the drawing and the name of the drawing will be used as replacement to '<<DrawingName>>'." & vbCrLf &
                    "Name der Import-Basisdatei (XLSX). Wenn '<<DrawingName>>' Teil des Dateinamens ist, dann wird dieser Teil durch den Namen der DWG-Datei ersetzt, aus der importiert wird."),
    System.ComponentModel.Category("Function-Details"),
    System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_XLSX_CREATE), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property SourceFileName() As String
        Get
            Return pSourceFileName
        End Get
        Set(ByVal Value As String)
            ' The trimmed value is stored before any check, so a name that triggers one of the
            ' messages below is kept all the same.
            pSourceFileName = Value.Trim
            ' Rejects an empty name or one that is only the extension. For example, " .xlsx "
            ' trims to ".xlsx", uppercases to ".XLSX", and becomes empty after the replace.
            If (Value.Trim.Length = 0 OrElse Value.Trim.ToUpper.Replace(".XLSX", "") = "") Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Dateiname 'FileName (to read from)' nicht gültig/nicht angegeben.")
                Else
                    MsgBox("Filename in 'FileName (to read from)' not valid/not specified.")
                End If
            Else
                ' The extension test ignores case, so "Plan.xlsx" passes and "Plan.xls" shows the
                ' message.
                If Not pSourceFileName.ToUpper.EndsWith(".XLSX") Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MsgBox("Angegebener Dateiname 'FileName (to read from)' ist kein gültiger Typ (zulässig: *.XLSX).")
                    Else
                        MsgBox("File specified in 'FileName (to read from)' does not have an allowed extension (allowed: .XLSX).")
                    End If
                Else
                    If Not My.Computer.FileSystem.FileExists(Value.Trim) Then
                        Return
                    End If
                End If
            End If
        End Set
    End Property
    Public Overrides ReadOnly Property TORTERIORegAppName As String
        Get
            Return _TORTERIORegAppName
        End Get
    End Property
    Public Overrides ReadOnly Property TORTERIORegAppID As String
        Get
            Return _TORTERIORegAppID
        End Get
    End Property

#Region "CBox properties"
    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue(""),
    System.ComponentModel.DisplayName("Worksheet Name"),
    System.ComponentModel.Description("Name of Worksheet within the Excel-File to export to. If no SheetName is defined the first Worksheet will be used." & vbCrLf &
                                      "Name des Arbeitsblatts innerhalb der XLSX-Datei, die zu befüllen ist, ist diese Angabe leer, wird in das erste Blatt geschrieben."),
    System.ComponentModel.Category("Function-Details")>
    Public Property SourceSheetName() As String
        Get
            Return pSourceSheetName
        End Get
        Set(ByVal value As String)
            ' Only surrounding spaces are removed. An empty name means the first worksheet is
            ' used.
            pSourceSheetName = value.Trim
        End Set
    End Property
    <System.ComponentModel.Browsable(True),
   System.ComponentModel.DefaultValue(1),
   System.ComponentModel.DisplayName("Row: Header"),
   System.ComponentModel.Description("The row that contains the header information (the attribute-names so this tool knows which column holds which attribute value). If that value is <= 0 the headers will be filled from attribute names automatically." & vbCrLf &
                                     "Die Zeilennummer im XLSX-Blatt, in welchem die Spaltennamen (Attributsnamen) angegeben sind."),
   System.ComponentModel.Category("Function-Details")>
    Public Property Row_Header() As Integer
        Get
            Return pRow_Header
        End Get
        Set(ByVal value As Integer)
            ' Values of 0 or below show a message and leave the previous header row in place
            ' (default 1).
            If value <= 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Der Wert für 'Row: Header' muss >= 1 sein")
                Else
                    MsgBox("The value for 'Row: Header' has to be >= 1")
                End If
            Else
                pRow_Header = value
            End If
        End Set
    End Property
    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue(2),
    System.ComponentModel.DisplayName("Row: first data"),
    System.ComponentModel.Description("Row number where the tool starts to fill in the data." & vbCrLf &
                                      "As one row is needed for the column headers this value has to be >= 2." & vbCrLf &
                                      "Zeilennummer im XLSX-Blatt, ab wo die Daten zu befüllen sind. Da zumindest eine Zeile für die Spaltennamen verwendet wird ist der Mindestwert = 2."),
    System.ComponentModel.Category("Function-Details")>
    Public Property Row_Start() As Integer
        Get
            Return pRow_Start
        End Get
        Set(ByVal value As Integer)
            ' Values of 1 or below show a message and keep the previous start row. For example,
            ' setting 1 leaves pRow_Start at its default of 2, one row below the default header
            ' row.
            If value <= 1 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Der Wert für 'Row: first data' muss >= 2 sein")
                Else
                    MsgBox("The value for 'Row: first data' has to be >= 2")
                End If
            Else
                pRow_Start = value
            End If
        End Set
    End Property
    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue("*"),
    System.ComponentModel.DisplayName("Attributes to import"),
    System.ComponentModel.Description("Attribute names to import from XLSX (multiple values separated by ';', wildchar allowed)." & vbCrLf &
                                      "Attributsnamen, die aus XLSX zu importieren sind, Mehrfachangaben durch ';' getrennt, Wildchar erlaubt."),
    System.ComponentModel.Category("Function-Details")>
    Public Property AttributeNamesToWorkOn() As String
        Get
            Return pAttributeNamesToWorkOn
        End Get
        Set(ByVal value As String)
            pAttributeNamesToWorkOn = value.Trim
            ' An empty or blank filter falls back to "*", so every attribute column is imported
            ' rather than none.
            If pAttributeNamesToWorkOn.Length = 0 Then pAttributeNamesToWorkOn = "*"
        End Set
    End Property
    <System.ComponentModel.Browsable(True),
   System.ComponentModel.DefaultValue(False),
   System.ComponentModel.DisplayName("Include XRef's"),
   System.ComponentModel.Description("In case XRef's exist in modelspace they will be scanned and updated too." & vbCrLf &
                                     "Wenn XRef's im Modellbereich vorhanden sind, dann mit durchsuchen und aktualisieren."),
   System.ComponentModel.Category("Function-Details")>
    Public Property IncludeXRef() As Boolean
        Get
            Return pIncludeXRef
        End Get
        Set(ByVal value As Boolean)
            pIncludeXRef = value
        End Set
    End Property
    <System.ComponentModel.Browsable(True),
   System.ComponentModel.DefaultValue(False),
   System.ComponentModel.DisplayName("Add Attributes"),
   System.ComponentModel.Description("In case the XLS contains columns for which no attribute inside the block reference exists, the attribute will be added (invisible)." & vbCrLf &
                                     "Wenn im XLS Spalten existieren, für die es im Block kein Attribut gibt, dass wird dieses Attribut (unsichtbar) hinzugefügt."),
   System.ComponentModel.Category("Function-Details")>
    Public Property AddAttributesAutomatically() As Boolean
        Get
            Return pAddAttributesAutomatically
        End Get
        Set(ByVal value As Boolean)
            pAddAttributesAutomatically = value
        End Set
    End Property

    ''' <summary>
    ''' These initial values match the DefaultValue attributes on the properties above, so the
    ''' property grid shows unchanged settings as defaults.
    ''' </summary>
    Private pRow_Header As Integer = 1
    Private pRow_Start As Integer = 2
    Private pSourceFileName As String = "<<DrawingName>>.XLSX"
    Private pSourceSheetName As String = ""
    Private pAttributeNamesToWorkOn As String = "*"
    Private pIncludeXRef As Boolean = False
    Private pAddAttributesAutomatically As Boolean = False

    ''' <summary>
    ''' These back the read-only registration name and ID overrides; the name also appears in the
    ''' "module not activated" message.
    ''' </summary>
    Private _TORTERIORegAppName As String = "CBox_BlockRefExport_EXCEL"
    Private _TORTERIORegAppID As String = "5922"
#End Region

End Class
