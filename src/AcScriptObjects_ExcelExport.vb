' Collects block references from the active drawing, and optionally from its attached external
' references, and hands their ids to a shared writer that produces an XLSX file. executeFunction
' checks that the module is activated and then calls exportToExcel. exportToExcel gathers ids
' through getSelection and, when enabled, through getSelectionFromXRef, then passes them with the
' template, destination, sheet, row and id-column settings to writeObjectsToExcel_XML.
' getSelection and SelSetAdded share pBlockFilterUArr: it is filled before the SelectionAdded
' handler is attached and emptied when the handler is detached. The settings are property-grid
' properties whose setters trim or check the input and show message boxes.
Option Strict Off
Option Explicit On 
Option Infer Off

Imports System.ComponentModel

Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

''' <summary>
''' Holds one export configuration in private fields with defaults, shows it in a property grid, and
''' runs the export against a given document; block-name and layer-name filters, selection mode and
''' xref inclusion decide which ids reach the writer.
''' </summary>
<Serializable()> _
Public Class AcScriptObjects_ExcelExport
    Inherits CBoxBase

    ''' <summary>
    ''' Instance copies of the tree icons; the getters return these, and the setters also pass each
    ''' image to the base class.
    ''' </summary>
    Private pUserDef_FunctionTreeIconImageSmall_XLS As Drawing.Image = Nothing
    Private pUserDef_FunctionTreeIconImageLarge_XLS As Drawing.Image = Nothing

    ''' <summary>
    ''' Path of the template workbook; the setter keeps it trimmed, and exportToExcel passes it
    ''' unchanged to writeObjectsToExcel_XML.
    ''' </summary>
    Private pTemplateFullName As String = ""
    ''' <summary>
    ''' Header row number; the Row_Header setter only accepts values of 1 or more.
    ''' </summary>
    Private pRow_Header As Integer = 1
    ''' <summary>
    ''' First data row; the Row_Start setter only accepts values of 2 or more, so the default pair
    ''' 1/2 is the smallest accepted setting.
    ''' </summary>
    Private pRow_Start As Integer = 2
    ''' <summary>
    ''' Passed to the writer as it stands; the "&lt;&lt;DrawingName&gt;&gt;" token is not replaced
    ''' anywhere in this class.
    ''' </summary>
    Private pDestFileName As String = "<<DrawingName>>.XLSX"
    Private pDestSheetName As String = ""
    Private pDestFileOverwrite As Boolean = False
    ''' <summary>
    ''' Comma- or semicolon-separated block-name patterns; "*" means no block-name filtering, and
    ''' the setter turns an empty value into "*".
    ''' </summary>
    Private pSelFilterBlockNames As String = "*"
    ''' <summary>
    ''' Layer-name patterns in the same list format, used in the selection filter and in the xref
    ''' scan.
    ''' </summary>
    Private pSelFilterLayerNames As String = "*"
    ''' <summary>
    ''' Must match one of SelectionTypeConverter.pSelTypeValues exactly, because getSelection picks
    ''' its branch by comparing text; the default equals index 0.
    ''' </summary>
    Private pSelType As String = "manually"
    ''' <summary>
    ''' When True, exportToExcel also scans the model space of every xref block table record and
    ''' appends the matches.
    ''' </summary>
    Private pIncludeXRef As Boolean = False
    ''' <summary>
    ''' Forwarded to the writer as its flag for the extra id columns.
    ''' </summary>
    Private pAddIdColumns As Boolean = True

    ''' <summary>
    ''' Loads both tree icons from the resources; a failure is only logged with msgLOG, so the
    ''' object is still created and that icon stays Nothing.
    ''' </summary>
    Public Sub New()
        If pUserDef_FunctionTreeIconImageSmall_XLS Is Nothing Then
            Try
                pUserDef_FunctionTreeIconImageSmall_XLS = My.Resources.ExportToExcel_16x16
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error loading icon(s) / Fehler beim Laden von Icon(s)", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgLOG)
            End Try
        End If
        If pUserDef_FunctionTreeIconImageLarge_XLS Is Nothing Then
            Try
                pUserDef_FunctionTreeIconImageLarge_XLS = My.Resources.ExportToExcel_24x24
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error loading icon(s) / Fehler beim Laden von Icon(s)", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgLOG)
            End Try
        End If
    End Sub

    'the CBox core object calls it's activities throug an interface, 
    'this is represented here in class CBoxBase and each function-module can extend this
    '-----------------------------------------------------------------
    'code for sub-classed interface stuff 
    '-----------------------------------------------------------------

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' Any language code that starts with "DE", ignoring case (for example "de" or
            ' "DE-AT"), gets the German text; every other code gets English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Export Block-Attribute nach Excel"
            Else
                Return "Export block-attributes to Excel"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The group name goes first, followed by a line break, so the description always
                ' starts with the group it belongs to.
                Return AcScriptItemGroupName & ": " & vbCrLf & "Export Blöcke-Attribute nach Excel"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "Export blocks-attributes to Excel"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group name is looked up in a constants table by the numeric language code.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCKATT(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            ' Always True, so initAssembly allows loading unless reading this property throws.
            Return True
        End Get
    End Property

    'Last date of changes
    '''<summary>Date as String: Date of last functionality changes</summary>
    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2022-07-27"
        End Get
    End Property

    ''' <summary>
    ''' Function to check if module can be added to TORTERIO.CBox.Core with current configuration
    ''' Used in TORTERIO.CBox.Core.Add_AcScriptFunction
    ''' Used in TORTERIO.CBox.Core.Remove_AcScriptFunction_ByName
    ''' </summary>
    ''' <param name="Path"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' e.g. direktory where *.DLL is located to check if EPPlus.dll is located therein
    ''' </remarks>
    Public Overrides Function initAssembly(Path As String) As Boolean
        'perform needed checks (if needed) and return if the Assembly should be loaded (default: Yes)
        Dim bTMP As Boolean = False
        ' An exception while reading AcScriptItemEnabled is ignored and leaves bTMP False, so a
        ' failing check blocks loading instead of passing an error upward.
        Try
            bTMP = AcScriptItemEnabled
        Catch ex As Exception

        End Try
        Return bTMP
    End Function

    ''' <summary>
    ''' Builds the long help text in the chosen language as three lines joined with CRLF.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim sTMP As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            sTMP = "Diese Funktion exportiert eine Liste von Block-Informationen und Attributswerten nach XLSX"
            sTMP &= vbCrLf & "Ohne Excel-Vorlage werden eine neue Tabelle gebaut, mit vordefinierte Feldern für Blöcke (wie Blockname, Einfügepunkt, ...) und für Attribute werden zusätzliche Spalten angelegt"
            sTMP &= vbCrLf & "Mit Excel-Vorlage kann ein fertiges Formular ausgefüllt werden, die Spalten müssen dann den Exportnamen entsprechen."
        Else
            sTMP = "This function exports a list of blocks/attributes into a XLSX-file"
            sTMP &= vbCrLf & "Without using a template a Excel sheet will be generated and filled with information about block (name, layer, insertion-point, ...) as well as attribute values (each attribute name will get a new column)"
            sTMP &= vbCrLf & "In the case of using a template this function can fill out the predefined form (whereas column names have to exist so the function knows where to write which value."
        End If
        Return sTMP
    End Function

    ''' <summary>
    ''' XmlIgnore keeps the image out of XML serialization; the ImageEditor attribute gives the grid
    ''' an image picker for this property.
    ''' </summary>
    <Browsable(True), _
     System.Xml.Serialization.XmlIgnore(), _
     DisplayName(vbTab & vbTab & "Function Tree-IconImage small"), _
     Description("Icon for function/node in tree"), _
     Category("Global"), _
     System.ComponentModel.Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Overrides Property UserDef_FunctionTreeIconImageSmall() As System.Drawing.Image
        Get
            Return pUserDef_FunctionTreeIconImageSmall_XLS
        End Get
        Set(ByVal value As System.Drawing.Image)
            ' The local field serves the getter; setting the base property as well keeps the base
            ' class's copy the same as the one returned here.
            pUserDef_FunctionTreeIconImageSmall_XLS = value
            MyBase.UserDef_FunctionTreeIconImageSmall = value
        End Set
    End Property
    <Browsable(True), _
     System.Xml.Serialization.XmlIgnore(), _
     DisplayName(vbTab & vbTab & "Function Tree-IconImage small"), _
     Description("Icon for function/node in tree (preview in popup)"), _
     Category("Global"), _
     System.ComponentModel.Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Overrides Property UserDef_FunctionTreeIconImageLarge() As System.Drawing.Image
        Get
            Return pUserDef_FunctionTreeIconImageLarge_XLS
        End Get
        Set(ByVal value As System.Drawing.Image)
            ' Same pattern as the small icon: local field for the getter, base property kept in
            ' step.
            pUserDef_FunctionTreeIconImageLarge_XLS = value
            MyBase.UserDef_FunctionTreeIconImageLarge = value
        End Set
    End Property

    'need to start this one with every Command-Class (that is inherited from CBoxBase)
    'to register a flag to the drawing, that the function is activated (using Tool CBoxCL_Activate)
    'call it at the beginning of the executeFunction(...)
    Private Const pTORTERIORegAppName_XLS As String = "CBox_BlockRefExport_EXCEL"
    ''' <summary>
    ''' Fixed registration name for this module; executeFunction puts it in the "not activated"
    ''' message.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName() As String
        Get
            Return pTORTERIORegAppName_XLS
        End Get
    End Property
    ''' <summary>
    ''' Fixed registration id string returned by TORTERIORegAppID.
    ''' </summary>
    Private Const pTORTERIORegAppID_XLS As String = "5922"
    Public Overrides ReadOnly Property TORTERIORegAppID() As String
        Get
            Return pTORTERIORegAppID_XLS
        End Get
    End Property

    '------------------------------------------------------
    'the INVOKE-code has to call the CBox.Core.CBox_function with a function/sub with the exact name
    '-----------------------------------------------------------------
    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim bRET As Boolean = False

        ' IsActivated is checked with the executing assembly; only an activated module reaches
        ' exportToExcel, otherwise a message names the registration name and the assembly and the
        ' result is False.
        Dim oMe As AcScriptObjects_ExcelExport = Me  'access to ME in a FUNCTION context
        'check if class is activated in current AutoCAD-Drawing
        If oMe.IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then
            ' The result of exportToExcel becomes the command result unchanged.
            bRET = exportToExcel(AcadDoc)
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" _
                                                  & TORTERIORegAppName _
                                                  & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgALL)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" _
                                                   & TORTERIORegAppName _
                                                   & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgALL)
            End If
            bRET = False
        End If

        Return bRET
    End Function

    ''' <summary>
    ''' Selects the block references and writes them with their attributes to the XLSX file (the
    ''' work behind the activation check).
    ''' </summary>
    Public Function exportToExcel(ByRef AcadDoc As Document) As Boolean
        ' Stays False unless the writer returns a non-empty output path.
        Dim bRET As Boolean = False
            Dim AcadDocED As Editor = AcadDoc.Editor
            'trans
            Dim trans As Transaction = Nothing
            ' trans is shared by the xref scan and the write step; the Finally block disposes
            ' whichever transaction is still open on any exit path.
            Try
                'get objects with right functional class (valid for current class)
                Dim oObjectIdCOL As ObjectIdCollection = Nothing
                ' getSelection returns Nothing when the prompt is cancelled, nothing matches or an
                ' error occurs; starting with an empty collection then still lets xref ids be
                ' added, and the count check below decides.
                Dim selBlkREF As SelectionSet = getSelection(AcadDocED)
                If selBlkREF IsNot Nothing Then
                    oObjectIdCOL = New ObjectIdCollection(selBlkREF.GetObjectIds)
                Else
                    oObjectIdCOL = New ObjectIdCollection()
                End If
                ' The xref scan opens a transaction only to read the block table. Each record that
                ' comes from an external or overlay reference gives its database through
                ' GetXrefDatabase(False), and getSelectionFromXRef returns matching ids from that
                ' database. For example, 3 selected host blocks plus 2 xref matches give 5 ids.
                ' These ids belong to other databases than AcadDoc.Database.
                If pIncludeXRef = True Then
                    If trans Is Nothing Then trans = AcadDoc.Database.TransactionManager.StartTransaction()
                    Dim bt As BlockTable = DirectCast(trans.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
                    For Each btrId As ObjectId In bt
                        If btrId.IsValid = True AndAlso btrId.IsErased = False Then
                            Dim btr As BlockTableRecord = DirectCast(trans.GetObject(btrId, OpenMode.ForRead), BlockTableRecord)
                            If btr.IsFromExternalReference = True OrElse btr.IsFromOverlayReference = True Then
                                'Xref...
                                ' Open the xref database
                                Dim xdb As Database = btr.GetXrefDatabase(False)
                                Dim xRefSelObjIdCol As Teigha.DatabaseServices.ObjectIdCollection = getSelectionFromXRef(xdb)
                                If Not xRefSelObjIdCol Is Nothing Then
                                    If xRefSelObjIdCol.Count > 0 Then
                                        For Each oId As ObjectId In xRefSelObjIdCol
                                            oObjectIdCOL.Add(oId)
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' The read transaction is disposed here, before the write transaction is
                    ' started, so at most one transaction is open at a time.
                    If Not trans Is Nothing Then
                        trans.Dispose()
                        trans = Nothing
                    End If
                End If

                'check result
                If Not oObjectIdCOL Is Nothing AndAlso oObjectIdCOL.Count > 0 Then
                    ' The writer reads the objects through this transaction. It is disposed in
                    ' Finally without a Commit, which in this API aborts it, so nothing done
                    ' through it is kept in the drawing.
                    trans = AcadDoc.Database.TransactionManager.StartTransaction()
                    ' Returns the path of the written file, or an empty string when writing
                    ' failed.
                    Dim sOutFile As String = AcScriptObjects_ExcelExport_CommonFunctions.writeObjectsToExcel_XML(trans, oObjectIdCOL, _
                                                                            TemplateFullName, DestFileName, DestSheetName, _
                                                                            DestFileOverwrite, _
                                                                            Row_Header, Row_Start, _
                                                                            pAddIdColumns, _
                                                                            TORTERIOTools.TORTERIOMessaging.MsgTypes.msgALL)

                    ' On success the message shows the path the writer returned; on failure it
                    ' shows the configured DestFileName, which may still contain the
                    ' "<<DrawingName>>" token.
                    bRET = (sOutFile <> "")
                    If bRET Then
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Exportdatei erfolgreich erstellt: '" & sOutFile & "'.", True, True, True)
                        Else
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Export-file created successfully: '" & sOutFile & "'.", True, True, True)
                        End If
                    Else
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Fehler beim erstellen der Datei '" & DestFileName & "'.", True, True, True)
                        Else
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Failed to create file '" & DestFileName & "'.", True, True, True)
                        End If
                    End If
                Else
                    ' With no ids from either source the writer is never called, and the user sees
                    ' a cancel message.
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Objekte selektierbar/gefunden für Export. Funktion abgebrochen!", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgALL)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("No objects selected/found for export. Function cancelled!", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgALL)
                    End If
                    bRET = False
                End If

            Catch ex As Exception
                ' Every exception in selection, xref scanning or writing ends here; it is reported
                ' under the name 'executeFunction' and the result is False.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Durchführen von 'executeFunction'.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgALL)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error running 'executeFunction'.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgALL)
                End If
                bRET = False
            Finally
                If trans Is Nothing = False Then
                    trans.Dispose()
                    trans = Nothing
                End If
            End Try

        Return bRET
    End Function

    ''' <summary>
    ''' Builds a SelectionFilter for block references on the configured layers and, in model-space
    ''' mode, for layout "Model". Block names are filtered separately through SelSetAdded. Then it
    ''' either prompts the user or selects everything, depending on pSelType, and returns the set or
    ''' Nothing.
    ''' </summary>
    Private Function getSelection(ByRef AcadDocED As Editor) As SelectionSet
        Dim oRET As SelectionSet = Nothing
        Dim bOnSelAddedActivated As Boolean = False

        Try
            'process
            Dim sBlkNameFilter As String = pSelFilterBlockNames
            ' An empty list becomes "*". Separators are normalised as in this trace: "DOOR*;
            ' WINDOW" becomes "DOOR*, WINDOW" and then "DOOR*,WINDOW"; only one space after each
            ' separator is removed.
            If sBlkNameFilter.Trim.Length = 0 Then sBlkNameFilter = "*"
            sBlkNameFilter = sBlkNameFilter.Replace(";", ",").Replace(", ", ",")

            Dim sLayerNameFilter As String = pSelFilterLayerNames
            If sLayerNameFilter.Trim.Length = 0 Then sLayerNameFilter = "*"
            ' The layer list goes straight into the DxfCode.LayerName entry, which accepts
            ' comma-separated wildcard patterns.
            sLayerNameFilter = sLayerNameFilter.Replace(";", ",").Replace(", ", ",")

            'define selectionfilter
            Dim oTypedCOL_Array(1) As TypedValue
            ' DxfCode.Start "INSERT" limits the selection to block references.
            oTypedCOL_Array(0) = New TypedValue(DxfCode.Start, "INSERT")
            oTypedCOL_Array(1) = New TypedValue(DxfCode.LayerName, sLayerNameFilter)
            ' Model-space-only mode grows the array from 2 to 3 entries with ReDim Preserve and
            ' adds a LayoutName "Model" condition.
            If pSelType = SelectionTypeConverter.pSelTypeValues(1) Then
                ReDim Preserve oTypedCOL_Array(oTypedCOL_Array.GetUpperBound(0) + 1)
                oTypedCOL_Array(oTypedCOL_Array.GetUpperBound(0)) = New TypedValue(DxfCode.LayoutName, "Model")
            End If
            Dim oSelFilter As New SelectionFilter(oTypedCOL_Array)
            ' Block names are not put into the filter. Any value other than "*" is uppercased and
            ' split into pBlockFilterUArr, for example "DOOR*,WINDOW" gives {"DOOR*","WINDOW"},
            ' and SelSetAdded then removes non-matching entries while the selection is built.
            If sBlkNameFilter <> "*" Then
                'for blockName-check only - not supported by SelectionFilter (only for DynamicBlocks-Definition-Name)
                pBlockFilterUArr = sBlkNameFilter.ToUpper.Split(",")
                AddHandler AcadDocED.SelectionAdded, AddressOf SelSetAdded
                ' The flag tells both the normal path and Finally to detach the handler, and stops
                ' it from being detached twice.
                bOnSelAddedActivated = True
            End If

            ' Duplicates and sub-entity picks are turned off so each block reference appears once
            ' as a whole entity.
            Dim promptOptions As New PromptSelectionOptions()
            promptOptions.AllowDuplicates = False
            promptOptions.AllowSubSelections = False

            ' The branch is chosen by exact text; a pSelType that matches no entry selects nothing
            ' and the function returns Nothing.
            Select Case pSelType
                Case SelectionTypeConverter.pSelTypeValues(0)     'manually
                    ' Interactive pick through the filter; a cancelled or empty pick leaves oRET
                    ' Nothing.
                    Dim rPromptSelectionRES As PromptSelectionResult = AcadDocED.GetSelection(promptOptions, oSelFilter)
                    If rPromptSelectionRES.Status = PromptStatus.OK Then
                        If Not rPromptSelectionRES.Value Is Nothing Then
                            If rPromptSelectionRES.Value.GetObjectIds.Length > 0 Then
                                oRET = rPromptSelectionRES.Value
                            End If
                        End If
                    End If
                Case SelectionTypeConverter.pSelTypeValues(1)     'automatic modelspace
                    ' Selects without prompting; the extra LayoutName entry added above keeps this
                    ' to model space.
                    Dim rPromptSelectionRES As PromptSelectionResult = AcadDocED.SelectAll(oSelFilter)
                    If rPromptSelectionRES.Status = PromptStatus.OK Then
                        If Not rPromptSelectionRES.Value Is Nothing Then
                            If rPromptSelectionRES.Value.GetObjectIds.Length > 0 Then
                                oRET = rPromptSelectionRES.Value
                            End If
                        End If
                    End If
                Case SelectionTypeConverter.pSelTypeValues(2)     'automatic complete drawing
                    ' Same SelectAll call, but the filter has no LayoutName entry here, so block
                    ' references in every layout qualify.
                    Dim rPromptSelectionRES As PromptSelectionResult = AcadDocED.SelectAll(oSelFilter)
                    If rPromptSelectionRES.Status = PromptStatus.OK Then
                        If Not rPromptSelectionRES.Value Is Nothing Then
                            If rPromptSelectionRES.Value.GetObjectIds.Length > 0 Then
                                oRET = rPromptSelectionRES.Value
                            End If
                        End If
                    End If
            End Select
            'reset filter
            If bOnSelAddedActivated = True Then
                ' The pattern array is cleared before the handler is detached, so later selections
                ' in this editor are not filtered by stale patterns.
                pBlockFilterUArr = New String() {}
                RemoveHandler AcadDocED.SelectionAdded, AddressOf SelSetAdded
                bOnSelAddedActivated = False
            End If
        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Selektion.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgALL)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error getting selection.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgALL)
            End If
            ' On error the caller gets Nothing and goes on with an empty id collection.
            oRET = Nothing
        Finally
            ' Detaches the handler when an exception skipped the normal reset; the flag is already
            ' False after a normal run.
            If bOnSelAddedActivated = True Then
                pBlockFilterUArr = New String() {}
                RemoveHandler AcadDocED.SelectionAdded, AddressOf SelSetAdded
                bOnSelAddedActivated = False
            End If
        End Try

        Return oRET
    End Function
    ''' <summary>
    ''' Scans an xref database without the editor. It opens its model space, keeps block references
    ''' whose layer and block name both match the configured lists, and returns their ids. The
    ''' collection is empty when nothing matches and Nothing on error.
    ''' </summary>
    Private Function getSelectionFromXRef(ByRef XRefDB As Database) As ObjectIdCollection
        Dim oRET As New ObjectIdCollection()

        Dim trans As Transaction = Nothing
        Try
            'define selection filter and reset filter to activate 
            Dim sBlockFilter As String = pSelFilterBlockNames
            If sBlockFilter.Trim.Length = 0 Then sBlockFilter = "*"
            ' Same separator normalisation as getSelection, but the result is split into an array
            ' here for isStringPartOfList; the default "*" gives {"*"}.
            Dim sBlockFilter_Arr() As String = sBlockFilter.Replace(";", ",").Replace(", ", ",").Split(",")

            Dim sLayerFilter As String = pSelFilterLayerNames
            If sLayerFilter.Trim.Length = 0 Then sLayerFilter = "*"
            Dim sLayerFilter_Arr() As String = sLayerFilter.Replace(";", ",").Replace(", ", ",").Split(",")

            'first scan of data/structure - open all in READ-mode
            trans = XRefDB.TransactionManager.StartTransaction()
            ' Model space is opened for reading only; the transaction is disposed in Finally.
            Dim acModelSpace As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(trans, XRefDB, OpenMode.ForRead)
            'scan for insertions
            For Each oid As ObjectId In acModelSpace
                ' Testing ObjectClass.DxfName first means only block references are opened; erased
                ' or invalid ids are skipped.
                If oid.IsValid = True AndAlso oid.IsErased = False AndAlso oid.ObjectClass.DxfName = "INSERT" Then
                    Dim oBlkRef As BlockReference = DirectCast(trans.GetObject(oid, OpenMode.ForRead), BlockReference)
                    'check for layer
                    Dim sLayerName As String = oBlkRef.Layer
                    'remove namespace for Layer
                    If sLayerName.Contains("|") Then sLayerName = sLayerName.Split("|")(1)
                    ' Layer names inside an xref can carry a "name|" prefix; only the part after
                    ' the first "|" is compared, for example "PLAN|WALLS" becomes "WALLS", and
                    ' "A|B|C" becomes "B".
                    If CBoxToolsCAD.isStringPartOfList(sLayerName, sLayerFilter_Arr, False) Then
                        ' The block name gets the same prefix removal before it is checked against
                        ' the block-name list.
                        Dim sBlkName As String = TORTERIOAcadConn.TORTERIOAcTools.getBlockName(trans, oBlkRef, True)
                        'remove namespace for BlockName
                        If sBlkName.Contains("|") Then sBlkName = sBlkName.Split("|")(1)
                        'check for BlockName (_Pure)
                        If CBoxToolsCAD.isStringPartOfList(sBlkName, sBlockFilter_Arr, False) Then
                            ' The stored id belongs to the xref database, not to the document
                            ' being exported.
                            oRET.Add(oid)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Selektion in XRef.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgALL)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error getting selection within XRef.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.msgALL)
            End If
            ' Nothing tells exportToExcel that this xref added no ids; it checks for Nothing
            ' before adding them.
            oRET = Nothing
        Finally
            If trans Is Nothing = False Then
                trans.Dispose()
                trans = Nothing
            End If
        End Try
        Return oRET
    End Function

    ''' <summary>
    ''' Uppercase block-name patterns shared between getSelection and SelSetAdded; the array is
    ''' empty whenever no block filter is active.
    ''' </summary>
    Private pBlockFilterUArr() As String = New String() {}
    ''' <summary>
    ''' Handles each batch of objects added to the selection. It opens an open-close transaction on
    ''' the database of the first id and finds each block's name. A dynamic block uses the name of
    ''' its DynamicBlockTableRecord, so anonymous instances match their definition name. Any entry
    ''' that matches no pattern is removed.
    ''' </summary>
    Private Sub SelSetAdded(ByVal sender As Object, _
           ByVal e As SelectionAddedEventArgs)

        Dim trans As Transaction = Nothing
        Try
            Dim AddedIds() As ObjectId = e.AddedObjects.GetObjectIds()
            If AddedIds.Length > 0 Then
                ' An open-close transaction is enough for reading names inside an event and needs
                ' no commit.
                trans = AddedIds(0).Database.TransactionManager.StartOpenCloseTransaction

                ' The loop runs from the last index down so that Remove(i) cannot shift entries
                ' that are still unchecked; removing index 3 of 0..4 leaves indexes 0..2 as they
                ' were.
                For i As Integer = AddedIds.GetUpperBound(0) To AddedIds.GetLowerBound(0) Step -1
                    Dim AddedId As ObjectId = AddedIds(i)

                    Dim blkName As String = ""
                    ' The selection filter only lets INSERT entities through, so the cast is
                    ' expected to succeed; an exception ends checking for the rest of the batch
                    ' without a message, and the unchecked entries stay selected.
                    Dim blk As BlockReference = TryCast(trans.GetObject(AddedId, OpenMode.ForRead), BlockReference)
                    If blk.IsDynamicBlock = True Then
                        'retrieve the name from its associated BlockTableRecord
                        blkName = CType(trans.GetObject(blk.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord).Name.ToUpper
                    Else
                        blkName = blk.Name.ToUpper
                    End If
                    Dim bSel As Boolean = False
                    For Each sBlkNameFilter As String In pBlockFilterUArr
                        ' A pattern containing * or ? is matched with VB Like; any other pattern
                        ' needs an exact match. Both sides are uppercase, so "Door_12" becomes
                        ' "DOOR_12" and matches "DOOR*".
                        If sBlkNameFilter.Contains("*") OrElse sBlkNameFilter.Contains("?") Then
                            If blkName Like sBlkNameFilter Then bSel = True
                        Else
                            If blkName = sBlkNameFilter Then bSel = True
                        End If
                        If bSel = True Then Exit For
                    Next
                    ' Only a block that matches no pattern is removed from the selection being
                    ' built.
                    If bSel = False Then e.[Remove](i)

                Next
            End If
        Catch ex As Exception
        Finally
            If trans Is Nothing = False Then
                trans.Dispose()
                trans = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' The editor attribute gives the grid a file-open picker for XLSX files.
    ''' </summary>
    <Browsable(True), _
     DisplayName("FileName: Template"), _
     Description("Name of an Excel file that should be used as template to fill data in." & vbCrLf & "If no template is defined a new XLSX will be generated from scratch." & vbCrLf & "Name der Excel-Vorlage, die ausgefüllt werden soll, ist keine Vorlagendatei angegeben, wird eine leere XLSX-Datei erstellt und befüllt."), _
     Category("Function-Details"), _
     System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_XLSX_OPEN), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property TemplateFullName() As String
        Get
            Return pTemplateFullName
        End Get
        Set(ByVal value As String)
            ' The trimmed value is stored before any check, so an empty value means no template. A
            ' wrong extension only shows a message and the value stays stored. A missing file is
            ' only reported when the module is activated.
            pTemplateFullName = value.Trim
            If pTemplateFullName.Length = 0 Then
            ElseIf Not pTemplateFullName.ToUpper.EndsWith(".XLSX") Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Angegebene Datei in 'FileName: Template' ist kein gültiger Typ (zulässig: *.XLSX).", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("File specified in 'FileName: Template' does not have an allowed extension (allowed: .XLSX).", MsgBoxStyle.OkOnly)
                End If
            ElseIf Not My.Computer.FileSystem.FileExists(value.Trim) Then
                If pIsActivated Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MsgBox("Angegebene Datei in 'FileName: Template' existiert nicht.", MsgBoxStyle.OkOnly)
                    Else
                        MsgBox("File specified in 'FileName: Template' does not exist.", MsgBoxStyle.OkOnly)
                    End If
                End If
            Else
                pTemplateFullName = value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    ''' The DefaultValue equals the field initializer, so the grid shows the default in normal type
    ''' and can reset to it.
    ''' </summary>
    <Browsable(True), _
     DefaultValue("<<DrawingName>>.XLSX"), _
     DisplayName("FileName (to save to)"), _
     Description("Name of Excel-File to be created." & vbCrLf & "If '<<DrawingName>>' is part of this value the destination file will automatically be created into the same folder as the drawing and the name of the drawing will be used as replacement to '<<DrawingName>>'." & vbCrLf & "Name der Exportdatei (XLSX). Wenn '<<DrawingName>>' Teil des Dateinamens ist, dann wird dieser Teil durch den Namen der DWG-Datei ersetzt, aus der heraus exportiert wird und die Datei wird in den Ordner abgelegt, in welcher auch die DWG-Datei gespeichert ist."), _
     Category("Function-Details"), _
     System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_XLSX_CREATE), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property DestFileName() As String
        Get
            Return pDestFileName
        End Get
        Set(ByVal value As String)
            ' The trimmed value is stored first. A wrong extension shows a message but the value
            ' stays; the existence check ends the setter without any further effect.
            pDestFileName = value.Trim
            If value.Trim.Length = 0 Then
            ElseIf Not pDestFileName.ToUpper.EndsWith(".XLSX") Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Angegebener Dateiname 'FileName (to save to)' ist kein gültiger Typ (zulässig: *.XLSX).", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("File specified in 'FileName (to save to)' does not have an allowed extension (allowed: .XLSX).", MsgBoxStyle.OkOnly)
                End If
            ElseIf Not My.Computer.FileSystem.FileExists(value.Trim) Then
                Exit Property
            End If
        End Set
    End Property

    ''' <summary>
    ''' Forwarded to the writer, which uses it to decide whether an existing file may be replaced.
    ''' </summary>
    <Browsable(True), _
     DefaultValue(False), _
     DisplayName("File overwrite"), _
     Description("Flag to define if an existing file should be overwritten / Flag für automatisch überschreiben (ohne Rückfrage)."), _
     Category("Function-Details")> _
    Public Property DestFileOverwrite() As Boolean
        Get
            Return pDestFileOverwrite
        End Get
        Set(ByVal value As Boolean)
            pDestFileOverwrite = value
        End Set
    End Property

    <Browsable(True), _
     DefaultValue(""), _
     DisplayName("Worksheet Name"), _
     Description("Name of Worksheet within the Excel-File to export to. If no SheetName is defined the first Worksheet will be used." & vbCrLf & "Name des Arbeitsblatts innerhalb der XLSX-Datei, die zu befüllen ist, ist diese Angabe leer, wird in das erste Blatt geschrieben."), _
     Category("Function-Details")> _
    Public Property DestSheetName() As String
        Get
            Return pDestSheetName
        End Get
        Set(ByVal value As String)
            ' Stored trimmed and passed unchanged to the writer.
            pDestSheetName = value.Trim
        End Set
    End Property

    <Browsable(True), _
     DefaultValue(1), _
     DisplayName("Row: Header"), _
     Description("The row that contains the header information (the attribute-names so this tool knows which column holds which attribute value). If that value is <= 0 the headers will be filled from attribute names automatically." & vbCrLf & "Die Zeilennummer im XLSX-Blatt, in welchem die Spaltennamen (Attributsnamen) angegeben sind."), _
     Category("Function-Details")> _
    Public Property Row_Header() As Integer
        Get
            Return pRow_Header
        End Get
        Set(ByVal value As Integer)
            ' Zero and negative values are rejected with a message, and the previous header row
            ' stays.
            If Not (value > 0) Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Der Wert für 'Row: Header' muss >= 1 sein", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("The value for 'Row: Header' has to be >= 1", MsgBoxStyle.OkOnly)
                End If
            Else
                pRow_Header = value
            End If
        End Set
    End Property

    <Browsable(True), _
     DefaultValue(2), _
     DisplayName("Row: first data"), _
     Description("Row number where the tool starts to fill in the data." & vbCrLf & "As one row is needed for the column headers this value has to be >= 2." & vbCrLf & "Zeilennummer im XLSX-Blatt, ab wo die Daten zu befüllen sind. Da zumindest eine Zeile für die Spaltennamen verwendet wird ist der Mindestwert = 2."), _
     Category("Function-Details")> _
    Public Property Row_Start() As Integer
        Get
            Return pRow_Start
        End Get
        Set(ByVal value As Integer)
            ' Values below 2 are rejected with a message; for example 1 keeps the previous start
            ' row. There is no check against Row_Header.
            If Not (value > 1) Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Der Wert für 'Row: first data' muss >= 2 sein", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("The value for 'Row: first data' has to be >= 2", MsgBoxStyle.OkOnly)
                End If
            Else
                pRow_Start = value
            End If
        End Set
    End Property

    <Browsable(True), _
     DefaultValue("manually"), _
     DisplayName("Selectiontype"), _
     Description("Defines if objects are selected automatically or manually. In case of automatic selection it can be defined if all objects from all layouts are selectable or only objects from modelspace." & vbCrLf & "Bestimmt, ob manuell oder automatisch die Objekte zu wählen sind. Wenn automatisch gewählt ist, kann auch angegeben werden, ob nur Modellbereich oder auch Layouts zu durchsuchen sind."), _
     Category("Function-Details"), _
     TypeConverter(GetType(AcScriptObjects_ExcelExport.SelectionTypeConverter))> _
    Public Property Selection_Type() As String
        Get
            Return pSelType
        End Get
        Set(ByVal value As String)
            ' Any text is stored without a check; the grid only offers the converter's values, and
            ' getSelection selects nothing for other text.
            pSelType = value
        End Set
    End Property

    <Browsable(True), _
     DefaultValue("*"), _
     DisplayName("Selectionfilter: BlockNames"), _
     Description("Blocknames that can be included, wildchar allowed, multiple objects can be defined using comma as separator (e.g. 'ROOMDESC,WINDOW*,DOOR*')." & vbCrLf & "Blocknamen-Filter, Mehrfachangaben durch ';' getrennt, Wildchar erlaubt."), _
     Category("Function-Details")> _
    Public Property SelFilterBlockNames() As String
        Get
            Return pSelFilterBlockNames
        End Get
        Set(ByVal value As String)
            ' Trimmed, and an empty value becomes "*", so an empty value always means all block
            ' names.
            pSelFilterBlockNames = value.Trim
            If pSelFilterBlockNames.Length = 0 Then pSelFilterBlockNames = "*"
        End Set
    End Property

    <Browsable(True), _
     DefaultValue("*"), _
     DisplayName("Selectionfilter: LayerNames"), _
     Description("Layernames of Block-Insertions that can be included, wildchar allowed, multiple objects can be defined using comma as separator (e.g. 'ROOMDESC,WINDOW*,DOOR*')." & vbCrLf & "Layernamen-Filter, Mehrfachangaben durch ';' getrennt, Wildchar erlaubt."), _
     Category("Function-Details")> _
    Public Property SelFilterLayerNames() As String
        Get
            Return pSelFilterLayerNames
        End Get
        Set(ByVal value As String)
            ' Same rule for layers: trimmed, and empty becomes "*".
            pSelFilterLayerNames = value.Trim
            If pSelFilterLayerNames.Length = 0 Then pSelFilterLayerNames = "*"
        End Set
    End Property

    <Browsable(True), _
     DefaultValue(False), _
     DisplayName("Include XRef's"), _
     Description("In case XRef's exist in modelspace they will be scanned too." & vbCrLf & "Wenn XRef's im Modellbereich vorhanden sind, dann mit durchsuchen."), _
     Category("Function-Details")> _
    Public Property IncludeXRef() As Boolean
        Get
            Return pIncludeXRef
        End Get
        Set(ByVal value As Boolean)
            ' Read by exportToExcel to decide whether xref databases are scanned.
            pIncludeXRef = value
        End Set
    End Property

    <Browsable(True), _
     DefaultValue(True), _
     DisplayName("Add ID-Columns"), _
     Description("If selected the columns for handle, dwg-file and XRef-dwg-filename will be added." & vbCrLf & "Wenn aktiviert werden die Spalten für Handle, DWG-Dateiname und DWG-XRef-Dateiname mit ausgegeben."), _
     Category("Function-Details")> _
    Public Property AddIdColumns() As Boolean
        Get
            Return pAddIdColumns
        End Get
        Set(ByVal value As Boolean)
            ' Forwarded unchanged to writeObjectsToExcel_XML.
            pAddIdColumns = value
        End Set
    End Property

    ''' <summary>
    ''' Supplies the fixed drop-down list for Selection_Type; its array also serves as the reference
    ''' values that getSelection compares against.
    ''' </summary>
    Public Class SelectionTypeConverter : Inherits StringConverter
        ''' <summary>
        ''' These texts are the stored values of Selection_Type and getSelection compares them by
        ''' exact text. A saved setting whose text no longer matches an entry falls through every
        ''' Case and selects nothing. The default "manually" equals pSelTypeValues(0).
        ''' </summary>
        Friend Shared pSelTypeValues() As String = {"manually", "automatic, Modelspace only", "automatic, complete drawing (Modelspace and all Layouts)"}
        ''' <summary>
        ''' Returning True makes the grid show a drop-down list for the property.
        ''' </summary>
        Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            ' The list wraps the shared array, so the grid shows the options in the same index
            ' order that getSelection checks.
            Return New System.ComponentModel.TypeConverter.StandardValuesCollection(pSelTypeValues)
        End Function
        ''' <summary>
        ''' Exclusive values limit the grid to a drop-down of pSelTypeValues, so only those texts can
        ''' be entered there.
        ''' </summary>
        Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function
    End Class
End Class    'class must not be "NotInheritable" in order to create instances of the class in CBoxLB_UserPalette
