Imports OfficeOpenXml
Imports System.IO
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Shared routines that export block attributes to XLSX and import edited values back. The
''' three ident column names below link each sheet row to its block.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_ExcelExport_CommonFunctions

    'Internal Colnames for export/import
    Private Const pIDColName_CBox_Handle As String = "_EntHandle"
    ''' <summary>
    ''' _EntFileName holds the drawing's full Database.Filename, and _EntHandle holds the handle
    ''' as "&amp;h" plus hex digits. The import requires these two columns and _RefFileName in
    ''' the header row.
    ''' </summary>
    Private Const pIDColName_CBox_MainDwgName As String = "_EntFileName"
    Private Const pIDColName_CBox_RefDwgName As String = "_RefFileName"

    ''' <summary>
    ''' Imports Attrubutevalues for given Blocks from XSLX into current Drawing
    ''' </summary>
    ''' <param name="AcadDocDB">Current DrawingDocument Database</param>
    ''' <param name="TrAct">TransAction</param>
    ''' <param name="SourceFileName">Source Filename (XLSX file with attribute-values)</param>
    ''' <param name="SourceSheetName">Sheetname inside Source File</param>
    ''' <param name="AttributeNames">comma or semicolon seperated list of AttributeNames (if '*' is used, all Attributes will be read from Excel file)</param>
    ''' <param name="Row_Header">Row-Number in Excel-Table that has Fieldnames in the headerrow</param>
    ''' <param name="Row_StartFill">Start-Row for new Values</param>
    ''' <param name="AddAttributesAutomatically">When true, any AttributeName in Excel, that does not exist in Drawing (and it's given in AttributeNames) will be added automatically to the blocks. When =False, existing values in drawing will be overwritten only, but no new attributes will be added</param>
    ''' <returns>Flag, if success</returns>
    Friend Shared Function importAttributValuesFromXLSX( _
                        ByRef AcadDocDB As Database, _
                        ByRef TrAct As Transaction, _
                        ByVal SourceFileName As String, _
                        ByVal SourceSheetName As String, _
                        ByVal AttributeNames As String, _
                        ByVal Row_Header As Integer, _
                        ByVal Row_StartFill As Integer, _
                        ByVal AddAttributesAutomatically As Boolean _
                        ) _
                As Boolean
        'Flag for success
        Dim returnValue As Boolean = False
        'define processflag 'allgood'
        Dim allgood As Boolean = True

        'Define Current Drawing Filename
        Dim strCurrentDwgFilename As String = ""

        'Check that Current Databasetable is valid 
        If allgood = True Then
            ' Each step runs only while allgood is still True. The first failed check posts a
            ' message, and the function returns False before any drawing is read.
            If AcadDocDB Is Nothing Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine DWG-Datenbank vorhanden. Funktion abgebrochen!")
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No DWG-Database defined. Function cancelled!")
                End If
                allgood = False
            Else
                strCurrentDwgFilename = AcadDocDB.Filename
            End If
        End If

        'Check if there is a valid transaction
        If allgood = True Then
            If TrAct Is Nothing Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine TransAction vorhanden. Funktion abgebrochen!")
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No transaction defined. Function cancelled!")
                End If
                allgood = False
            End If
        End If

        'Trim filename and convert special VARS
        Dim strSourceFilename As String = SourceFileName.Trim
        If allgood = True Then
            If strSourceFilename.Trim.Length > 0 Then
                If strSourceFilename.ToUpper.EndsWith(".XLSX") Then
                    strSourceFilename = convertFileName(strSourceFilename, AcadDocDB)
                    If strSourceFilename = "" Then
                        allgood = False
                    End If
                Else
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Dateiname für Import ist nicht vom Typ XLSX. Funktion abgebrochen!")
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Filename to import is not of type XLSX. Function cancelled!")
                    End If
                    allgood = False
                End If
            Else
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Datei angegeben, aus der importiert werden sollte. Funktion abgebrochen!")
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No filename defined to import from. Function cancelled!")
                End If
                allgood = False
            End If
        End If


        'Check AttributeNames
        Dim AttNames As Array = Nothing
        If allgood = True Then
            'Make sure, that List of Attnames is not empty
            If String.IsNullOrEmpty(AttributeNames.Trim) = True Then
                ' An empty list means every attribute, the same as an explicit "*".
                AttNames = {"*"}
            Else
                ' Commas become semicolons and runs of separators collapse to one, so "A,,B;C"
                ' splits into A, B and C. A trailing separator still leaves one empty entry,
                ' so "A;" gives "A" and "".
                Dim strVal As String = AttributeNames.Trim.Replace(",", ";")
                Do While strVal.Contains(";;") = True
                    strVal = strVal.Replace(";;", ";")
                Loop
                AttNames = strVal.Split(";"c)
            End If
        End If

        'Init ExcelPackage & Excel-File
        Dim ExcelPack As ExcelPackage = Nothing
        Dim ExcelFileSheet As ExcelWorksheet = Nothing
        Dim ExcelSheetName As String = ""
        If allgood = True Then
            Try
                'Open ExcelTable
                ExcelPack = New ExcelPackage(New FileInfo(strSourceFilename))
                If Not (ExcelPack Is Nothing) Then
                    Dim strReqSheet As String = SourceSheetName.Trim.ToUpper
                    'Find Sheet
                    For Each sheet As ExcelWorksheet In ExcelPack.Workbook.Worksheets
                        ' An empty sheet name takes the first worksheet. Otherwise the name is
                        ' matched trimmed and case-insensitively.
                        If String.IsNullOrEmpty(strReqSheet) = True OrElse sheet.Name.Trim.ToUpper = strReqSheet Then
                            ExcelFileSheet = sheet
                            ExcelSheetName = sheet.Name
                            Exit For
                        End If
                    Next
                End If
                'Check if Sourcefile and sheet are availabale
                If ExcelPack Is Nothing OrElse ExcelFileSheet Is Nothing Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zugriff auf XLSX-Datei (1). Funktion abgebrochen!")
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error accessing XLSX-File (1). Function cancelled!")
                    End If
                    allgood = False
                End If
            Catch ex As Exception
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zugriff auf XLSX-Datei (2). Funktion abgebrochen!", ex)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error accessing XLSX-File (2). Function cancelled!", ex)
                End If
                allgood = False
            End Try
        End If

        'Read Array for fieldnames & -possition from header
        Dim ColNames As New SortedList(Of String, Integer)
        If allgood = True Then
            'Find Startposition and end-position (where there is no more text for at least 20 times in a row)
            Dim currCollIndex As Integer = 1
            Dim lastCollIndexWithValue As Integer = -1
            Dim valX As String
            Do
                valX = ExcelFileSheet.Cells(Row_Header, currCollIndex).Text
                If valX.Trim.Length > 0 Then
                    If ColNames.ContainsKey(valX.ToUpper) = True Then
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-Sheet enthält mehrere Spalten mit gleichem Namen ('" & valX & "'). Funktion abgebrochen!")
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-sheet contains multiple fieldnames with the same (none-unique) name ('" & valX & "'). Function cancelled!")
                        End If
                        allgood = False
                    Else
                        'Add to List
                        ColNames.Add(valX.ToUpper, currCollIndex)
                    End If
                    lastCollIndexWithValue = currCollIndex
                Else
                    ' The header scan stops once more than 20 columns have passed the last
                    ' non-empty header. Headers in A to E end the scan at column 26. With no
                    ' header at all it ends at column 20, because the distance starts from -1.
                    If (currCollIndex - lastCollIndexWithValue) > 20 Then
                        Exit Do
                    End If
                End If

                currCollIndex += 1
            Loop

            'Ensure that lastCollIndexWithValue was updated and is NOT -1 anymore
            If lastCollIndexWithValue = -1 Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-Sheet enthält keine gültigen Attributsnamen in Header-Zeile '" & Row_Header.ToString & "'. Funktion abgebrochen!")
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-sheet does not contain valid attribute names in header" & _
                                                          "-row '" & Row_Header.ToString & "'). Function cancelled!")
                End If
                allgood = False
            End If

            'Ensure, that Headerrow contains the _EntHandle_ as well as the _EntFileName_
            If allgood = True Then
                If Not ColNames.ContainsKey(pIDColName_CBox_Handle.ToUpper) Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-Sheet enthält kein Attribut '_EntHandle' in Header-Zeile. Funktion abgebrochen!")
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-sheet does not contain attribute '_EntHandle' in header-row. Function cancelled!")
                    End If
                    allgood = False
                ElseIf Not ColNames.ContainsKey(pIDColName_CBox_MainDwgName.ToUpper) Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-Sheet enthält kein Attribut '_EntFileName' in Header-Zeile. Funktion abgebrochen!")
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-sheet does not contain attribute '_EntFileName' in header" & _
                                                              "-row. Function cancelled!")
                    End If
                    allgood = False
                ElseIf Not ColNames.ContainsKey(pIDColName_CBox_RefDwgName.ToUpper) Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-Sheet enthält kein Attribut '_RefFileName' in Header-Zeile. Funktion abgebrochen!")
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-sheet does not contain attribute '_RefFileName' in header" & _
                                                              "-row. Function cancelled!")
                    End If
                    allgood = False
                End If
            End If

        End If

        'Read all Dwgfilenames
        Dim DWGFileNames As New List(Of String)
        ' After the scan this holds the row after the last blank row read. The update loop
        ' below reads up to and including it, so trailing blank rows are read again but match
        ' no drawing.
        Dim lastRowWithData As Integer = -1
        If allgood = True Then
            Dim CurrRow As Integer = Row_StartFill
            Dim currNullCount As Integer = 0
            ' This lookup cannot miss, because the ident columns were checked in the header
            ' step.
            Dim ColPos_DWG As Integer = ColNames(pIDColName_CBox_MainDwgName.ToUpper)
            Dim NoDataFound As Boolean

            Do
                ' A row counts as empty when columns 1 to 3 are blank, whatever columns the
                ' ident fields sit in. A data row whose first three cells are blank is treated
                ' as a gap.
                NoDataFound = String.IsNullOrWhiteSpace(ExcelFileSheet.Cells(CurrRow, 1).Text) _
                                And String.IsNullOrWhiteSpace(ExcelFileSheet.Cells(CurrRow, 2).Text) _
                                And String.IsNullOrWhiteSpace(ExcelFileSheet.Cells(CurrRow, 3).Text)
                If NoDataFound = False Then
                    currNullCount = 0
                    Dim val_DWG As String = ExcelFileSheet.Cells(CurrRow, ColPos_DWG).Text
                    'Check if FileName available 
                    If String.IsNullOrEmpty(val_DWG) Then
                        'Skip
                    Else
                        'Ensure that FileName is added
                        If DWGFileNames.Contains(val_DWG) = False Then
                            ' Distinct names are collected case-sensitively. Names differing
                            ' only in case are processed as separate drawings.
                            DWGFileNames.Add(val_DWG)
                        End If
                    End If
                Else
                    ' currNullCount is reset by each data row, so the scan stops at the 21st
                    ' blank row in a row.
                    currNullCount += 1
                    If currNullCount > 20 Then
                        Exit Do
                    End If
                End If

                'Increase CurrRow
                CurrRow += 1
            Loop

            'Ensure that None-Data ended result in a real LastrowWithData
            lastRowWithData = CurrRow
        End If


        'Now Loop thru all DWG-Names & Objects to check
        If allgood = True Then
            'Make DB-Handling as fast as possible, by reading the Drawings only once into an array, and cycle through all entries in array and their related objects
            For Each strCurrentDWG As String In DWGFileNames
                'Define Current variables
                Dim CurrTargetDB As Database = Nothing
                ' Database, transaction and lock live for one drawing name only. Each name
                ' rescans all rows, so every xref database is opened once rather than once per
                ' row.
                Dim WorkingTrAct As Transaction = Nothing
                Dim XRefLock As Bricscad.ApplicationServices.XrefFileLock = Nothing

                'init Count-Variables
                Dim CurrRow As Integer = Row_StartFill
                Dim currNullCount As Integer = 0
                Dim ColPos_ID As Integer = ColNames(pIDColName_CBox_Handle.ToUpper)
                Dim ColPos_DWG As Integer = ColNames(pIDColName_CBox_MainDwgName.ToUpper)
                Dim strCurrDwgName As String
                Dim strCurrEntID As String

                'Loop thru all lines of ColDWG and find all lines with current DWGName
                Do While CurrRow <= lastRowWithData
                    'Try to convert _EntHandle into Long (Handle allways Hex-Handle)
                    strCurrEntID = ExcelFileSheet.Cells(CurrRow, ColPos_ID).Text
                    strCurrDwgName = ExcelFileSheet.Cells(CurrRow, ColPos_DWG).Text

                    'Only try obtaining Entity handle if currDWG is no EMPTY and the same as strCurrentDWG
                    If String.IsNullOrEmpty(strCurrDwgName) = False Then
                        ' Both comparisons are exact and case-sensitive on the full path. The
                        ' export writes Database.Filename, so a round trip only hits the
                        ' current-drawing branch while the drawing is still at the same path.
                        ' Any other name is looked up among the loaded xrefs below.
                        If strCurrDwgName = strCurrentDWG Then

                            'If strCurrRefDwgName available, then 
                            'Open DB for related RefDwg only.
                            'Otherwise open Main-DWG selection
                            'Compare strCurrentDWG.name with main drawing - name
                            If strCurrDwgName = strCurrentDwgFilename Then
                                'Current Dwg is selcted

                                'Try to obtain EntHandle from _EntHandle 
                                'instead of obtaining handle from DWGName + EntID  
                                'because there might* be cases, that the Selected DWG is no active MainDWG
                                Dim hnd As New Handle(If(IsNumeric(strCurrEntID), CType(strCurrEntID, Long), 0))
                                ' The handle cell holds text such as "&h2A7", and VB's
                                ' string-to-Long conversion reads the "&h" prefix as
                                ' hexadecimal, so "&h2A7" becomes 679. Digits without the
                                ' prefix would be read as decimal and give a different handle.
                                ' A cell that is not a number (empty, or "2A7") gives handle 0,
                                ' which is reported below as no valid handle.
                                Dim entid As ObjectId = ObjectId.Null
                                If AcadDocDB.TryGetObjectId(hnd, entid) = True Then
                                    'Get related Object
                                    Dim bRef As BlockReference = TryCast(TrAct.GetObject(entid, OpenMode.ForRead), BlockReference)
                                    If Not bRef Is Nothing Then
                                        'Loop thru all Attributes of BlockRef
                                        ' and update each Attribute, using the Value from Sheet on col CurrCol
                                        For Each AttName As KeyValuePair(Of String, Integer) In ColNames
                                            Dim AttributeName As String = AttName.Key
                                            Dim AttPos As Integer = AttName.Value
                                            ' Every column starting with _ENT or _REF is treated
                                            ' as an ident or info column. Layer, position, scale
                                            ' and rotation exported by getEntInfos are never
                                            ' written back, and an attribute whose tag starts
                                            ' with _ENT cannot be imported. Columns that
                                            ' isStringPartOfList rejects against AttNames are
                                            ' skipped as well.
                                            If AttributeName.ToUpper.StartsWith("_ENT") OrElse AttributeName.ToUpper.StartsWith("_REF") OrElse Not CBoxToolsCAD.isStringPartOfList(AttributeName, AttNames, False) Then
                                                'DO NOT UPDATE IDENT-Fields
                                            Else
                                                ' EPPlus .Text is the cell's displayed text, not its
                                                ' raw value. A cell holding 3.14159 with a
                                                ' two-decimal format comes back as "3.14", and that
                                                ' string is what the attribute receives.
                                                Dim NewAttributeValue As String = ExcelFileSheet.Cells(CurrRow, AttPos).Text
                                                'Define and save current attribute to vars
                                                Dim CurrAttRef As AttributeReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, bRef.AttributeCollection, AttributeName)

                                                'Create new or overwrite existing attribute with new value
                                                If CurrAttRef Is Nothing AndAlso AddAttributesAutomatically = True Then
                                                    'If no occurence of current attribute is found, and If 'AddAttributesAutomatically' is enabled
                                                    'Add attribute with new value
                                                    CurrAttRef = New AttributeReference(Point3d.Origin, NewAttributeValue, AttributeName, bRef.Database.Textstyle)

                                                    'Set Text with Layer = '0' & invisible = TRUE
                                                    'With given value at the position of BlockRef
                                                    CurrAttRef.Layer = "0"
                                                    ' Added attributes get a tiny height, layer 0 and
                                                    ' are invisible, at the block's insertion point.
                                                    ' They carry data without changing the drawing's
                                                    ' look.
                                                    CurrAttRef.Height = 0.01
                                                    CurrAttRef.Invisible = True
                                                    TORTERIOAcadConn.TORTERIOAcTools.setPositionPoint(CurrAttRef, bRef.Position)

                                                    'Add to dwg in Background
                                                    If bRef.IsWriteEnabled = False Then
                                                        ' UpgradeOpen is called only while the block is
                                                        ' still read-only. Several added attributes on the
                                                        ' same block would otherwise upgrade it more than
                                                        ' once.
                                                        bRef.UpgradeOpen()
                                                    End If
                                                    ' The attribute is appended to the block first and
                                                    ' then registered with the transaction. Both steps
                                                    ' are needed for it to be stored when the
                                                    ' transaction commits.
                                                    bRef.AttributeCollection.AppendAttribute(CurrAttRef)
                                                    TrAct.AddNewlyCreatedDBObject(CurrAttRef, True)
                                                Else
                                                    TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, bRef.AttributeCollection, AttributeName, NewAttributeValue)
                                                End If
                                            End If
                                        Next
                                        ' returnValue turns True as soon as any row reaches a
                                        ' block. Failing rows later on do not reset it, so
                                        ' True means at least one block was processed.
                                        returnValue = True
                                    Else
                                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-Sheet Zeile '" & CurrRow.ToString & "' zeigt nicht auf einen Block. Funktion abgebrochen!")
                                        Else
                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-sheet row '" & CurrRow.ToString & "' does not point to a blockreference. Function cancelled!")
                                        End If
                                    End If
                                Else
                                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-Sheet Zeile '" & CurrRow.ToString & "' ist kein gültiger Handle. Funktion abgebrochen!")
                                    Else
                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-sheet row '" & CurrRow.ToString & "' does not contain a valid handle. Function cancelled!")
                                    End If
                                End If
                            End If

                            'Current Drawing is NOT selected
                            'Open RefDWG or MainDWG otherwise
                            If strCurrDwgName <> strCurrentDwgFilename Then
                                'Check if XREF is found & Loaded
                                'Try obtaining the Reference DWG
                                'IMPORTANT - It could be, that a reference dwg is found - but NOT referencing the current MainDWG - Bu tin theory also possible and not an error. In this case - the ID from ref-dwg would NOT be in the const-list
                                If CurrTargetDB Is Nothing Then
                                    For Each curBtrId As ObjectId In CType(TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead), BlockTable)
                                        If curBtrId.IsValid AndAlso curBtrId.IsErased = False Then
                                            'Check if current Record points to CurrRefDWGName 
                                            Dim CurrBTR As BlockTableRecord = CType(TrAct.GetObject(curBtrId, OpenMode.ForRead), BlockTableRecord)
                                            'check if stored Reference-Drawing-Name is part of referencefiles list
                                            If CurrBTR.IsFromExternalReference = True OrElse CurrBTR.IsFromOverlayReference = True Then
                                                ' The xref match compares only the file name without
                                                ' its folder. Two xrefs with the same name in
                                                ' different folders cannot be told apart, and the
                                                ' lock and database of the first match are kept for
                                                ' all rows of this drawing name.
                                                If My.Computer.FileSystem.GetName(CurrBTR.PathName) = My.Computer.FileSystem.GetName(strCurrDwgName) Then
                                                    'Obtain XRef-File-LOCK
                                                    If XRefLock Is Nothing Then
                                                        ' The xref file is locked before its database is
                                                        ' edited. The lock is released only after the commit
                                                        ' at the end of this drawing name.
                                                        XRefLock = Bricscad.ApplicationServices.XrefFileLock.LockFile(curBtrId)
                                                    End If
                                                    'Obtain Ref-Dwg-DataBase (if not yet done already)
                                                    If CurrTargetDB Is Nothing Then
                                                        CurrTargetDB = CurrBTR.GetXrefDatabase(False)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If

                                'Try to open the required TransAction, if possible
                                If Not CurrTargetDB Is Nothing Then
                                    Try
                                        'Obtain Transaction of XREFDWG
                                        If WorkingTrAct Is Nothing Then
                                            ' One transaction per referenced drawing is started
                                            ' on the first row that needs it. It is reused for
                                            ' all later rows of that drawing.
                                            WorkingTrAct = CurrTargetDB.TransactionManager.StartTransaction()
                                        End If

                                        'Try to obtain Entity from handle
                                        Dim RefEnt As DBObject = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(WorkingTrAct, CurrTargetDB, CType(strCurrEntID, Long))
                                        If Not RefEnt Is Nothing AndAlso TypeOf (RefEnt) Is BlockReference Then
                                            Dim currObjEnt As BlockReference = CType(RefEnt, BlockReference)
                                            'Try to obtain AttributeReference for this Blockreference
                                            If Not currObjEnt.AttributeCollection Is Nothing AndAlso currObjEnt.AttributeCollection.Count > 0 Then
                                                'If block has Attributes
                                                'Load a list in memory with attritbutes and values from excel

                                                For Each AttName As KeyValuePair(Of String, Integer) In ColNames
                                                    ' Like the current-drawing branch, xref rows only
                                                    ' write columns that isStringPartOfList accepts
                                                    ' against AttNames. There is no explicit skip of the
                                                    ' _ENT and _REF columns here.
                                                    Dim AttributeName As String = AttName.Key
                                                    Dim AttPos As Integer = AttName.Value
                                                    'Check, if Attributename is contained
                                                    If CBoxToolsCAD.isStringPartOfList(AttributeName, AttNames, False) Then
                                                        'Now get Value of current attribute
                                                        Dim NewAttributeValue As String = ExcelFileSheet.Cells(CurrRow, AttPos).Text
                                                        'Loop thru all Attributes of BlockRef
                                                        For Each ObjID As ObjectId In currObjEnt.AttributeCollection
                                                            If ObjID.IsValid AndAlso ObjID.IsErased = False Then
                                                                Dim currATR As AttributeReference = TryCast(WorkingTrAct.GetObject(ObjID, OpenMode.ForRead), AttributeReference)
                                                                'Check, if current Attribute-Tag = current att-tag to change
                                                                If Not currATR Is Nothing AndAlso currATR.Tag.ToUpper = AttributeName.ToUpper Then
                                                                    'Check, if salue is different from the value to be set. If it is different then upgrade to be writeable and set the text-value
                                                                    If currATR.TextString <> NewAttributeValue Then
                                                                        ' The attribute is only opened for write when its
                                                                        ' text really changes, so unchanged values do not
                                                                        ' modify the xref.
                                                                        currATR.UpgradeOpen()
                                                                        currATR.TextString = NewAttributeValue
                                                                    End If
                                                                    ' Only the first attribute with a matching tag is
                                                                    ' updated. Duplicate tags on one block keep their
                                                                    ' old values.
                                                                    Exit For
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                Next
                                                returnValue = True
                                            End If
                                        Else
                                            'RefID not Found
                                        End If
                                    Catch ex As Exception
                                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-Sheet Zeile '" & CurrRow.ToString & "' ist kein gültiger Handle. Funktion abgebrochen!")
                                        Else
                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("XLSX-sheet row '" & CurrRow.ToString & "' does not contain a valid handle. Function cancelled!")
                                        End If
                                    Finally

                                    End Try
                                End If
                            End If
                        End If
                    End If

                    'Increase CurrRow
                    CurrRow += 1
                Loop

                If Not CurrTargetDB Is Nothing Then
                    ' Each xref drawing is committed once, after all its rows. Rows that
                    ' failed inside the Try do not stop the commit of the rows that worked.
                    WorkingTrAct.Commit()
                    If Not WorkingTrAct Is Nothing Then : WorkingTrAct.Dispose() : WorkingTrAct = Nothing : End If
                    If Not XRefLock Is Nothing Then : XRefLock.Dispose() : XRefLock = Nothing : End If
                End If
            Next
        End If

        'Dispose Excel-file
        If Not ExcelPack Is Nothing Then
            Try
                ExcelPack.Dispose()
            Catch ex As Exception
            Finally
                ExcelPack = Nothing
            End Try
        End If

        'Return result
        Return returnValue

    End Function

    ''' <summary>
    ''' Converts special variables in XLSX-Filenames into current values.
    ''' </summary>
    ''' <param name="FileName">FileName to be converted. Special chars or vars are:
    ''' '<<DRAWINGNAME>>' = For current drawing name (instead of '<<DRAWINGNAME>>.xlsx' - '_2015_12_31.xlsx' is set, and file '.../Drawing.dwg' is saved, '.../Drawing_2015_12_31.xlsx' is used instead.
    ''' All other chars are seen as file-chars.</param>
    ''' <param name="AcadDocDB">Current Drawing-Database instance</param>
    ''' <param name="ErrMsgType">Type of the TORTERIO-Message in case of error.</param>
    ''' <returns>
    ''' String.Empty ("") in error-case - OTHERWISE the converted filename.
    ''' </returns>
    Private Shared Function convertFileName( _
                            ByVal FileName As String, _
                            ByRef AcadDocDB As Database, _
                            Optional ByVal ErrMsgType As TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes = TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.ERR
                        ) _
                As String
        ' Without a <<DRAWINGNAME>> tag the name is returned unchanged. With the tag, a
        ' database filename not ending in .DWG counts as unsaved, and "" is returned after
        ' posting a message.
        Dim returnValue As String = FileName

        'Check if there are <<>> in string
        If returnValue.ToUpper.Contains("<<DRAWINGNAME>>") = True Then
            'Check if current Drawing is an ACTIVE RefDrawing and NOT the MainDrawing of calling script!
            If AcadDocDB.Filename.ToUpper.EndsWith(".DWG") Then
                'Obtain current drawings fileinfo....
                Dim strPath As String = My.Computer.FileSystem.GetFileInfo(AcadDocDB.Filename).DirectoryName

                'Get REFERNCED DRAWING filename 
                Dim strCurDwgName As String = My.Computer.FileSystem.GetFileInfo(AcadDocDB.Filename).Name
                If strCurDwgName.ToUpper.EndsWith(".DWG") = True Then
                    strCurDwgName = Left(strCurDwgName, strCurDwgName.Length - 4)
                End If

                'If looking for Filename
                Dim strSplit() As String = Split(returnValue.ToUpper, "<<DRAWINGNAME>>")
                ' Only the first tag is replaced. The text around it is upper-cased, and the
                ' result is placed in the drawing's folder, even if FileName held its own
                ' folder. For Plan.dwg, "<<DRAWINGNAME>>_export.xlsx" becomes
                ' "Plan_EXPORT.XLSX" next to the drawing.
                returnValue = My.Computer.FileSystem.CombinePath(strPath, strSplit(0) + strCurDwgName + strSplit(1))
            Else
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Aktuelle DWG nicht gesichert, daher hat diese keinen gültige Dateinamen. Funktion abgebrochen!", , ErrMsgType)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Current drawing is not saved, and so has no valid filename, yet. Function cancelled!", , ErrMsgType)
                End If
                returnValue = ""
            End If
        End If

        'Return
        Return returnValue
    End Function

    ''' <summary>
    ''' Writes the Attributekey-values (Handle, DWGName) the block and it's attributes for a given list of ObjectIDs to an XLSX-document.
    ''' </summary>
    ''' <param name="TrAct">TransAction for current DB</param>
    ''' <param name="ObjIDs">All Object-IDs that should be exported (filters for block-references will be performed internally)</param>
    ''' <param name="Filename_TemplateXLS">Filename of the Template with XLSX-filetype.</param>
    ''' <param name="Filename_DestXLSX">Filename of the Destination-File (could be empty,). (could contain DWG-filename-tags - '<<DRAWINGNAME>>' ). If the Given filename cointains a directory, this path is created (If required). Tags - if containing - will always be replaced (case independend)</param>
    ''' <param name="OverwriteDestFileIfExisting">Flag, if existing destination file should be overwritten silently (TRUE) or if the existing file should be used as is (=False), when Filename_TemplateXLS = "".</param>
    ''' <param name="SheetName_DestXLS">Tabellenname in Ziel-XLS-Datei (if left empty, then first avaiable sheet is used)</param>
    ''' <param name="Row_Header">Tabellenzeile mit Spaltennamen</param>
    ''' <param name="Row_StartFill">Tabellzeile für Start des Datenexports</param>
    ''' <param name="ErrMsgType">Type of the TORTERIO-Message in case of error</param>
    ''' <returns>Returns Filename, if sheet could be successfully written. Returns StringEmpty ("") in error-case.</returns>
    Friend Shared Function writeObjectsToExcel_XML( _
                            ByRef TrAct As Transaction, _
                            ByRef ObjIDs As ObjectIdCollection, _
                            ByVal Filename_TemplateXLS As String, _
                            ByVal Filename_DestXLSX As String, _
                            ByVal SheetName_DestXLS As String, _
                            ByVal OverwriteDestFileIfExisting As Boolean, _
                            ByVal Row_Header As Integer, _
                            ByVal Row_StartFill As Integer, _
                            ByVal addIdColumns As Boolean, _
                            Optional ByVal ErrMsgType As TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes = TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.ERR _
                        ) _
                As String
        'Initvars
        Dim returnValue As Boolean = False
        Dim allgood As Boolean = True

        Dim expFilename As String = Filename_DestXLSX.Trim
        ' Any non-empty template name counts as a template, even whitespace, and must then
        ' pass the existence and .XLSX checks below.
        Dim UseTemplateFile As Boolean = Not String.IsNullOrEmpty(Filename_TemplateXLS)

        'Init Excel-Vars
        Dim ExcelPack As ExcelPackage = Nothing
        Dim ExcelFileSheet As ExcelWorksheet = Nothing
        Dim ExcelSheetName As String = ""
        Dim FieldNames As System.Collections.Generic.Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
        Dim ObjectTableData As System.Data.DataTable = Nothing

        'Read Headerline equals to Row_Header (Even if row_header is not used due to template file)
        Dim currHeaderRow As Integer = Row_Header

        'Check if ObjIDs contains any values
        If allgood = True Then
            If ObjIDs Is Nothing OrElse ObjIDs.Count <= 0 Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Objekte definiert für Excel-Export. Funktion abgebrochen!", , ErrMsgType)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No objects defined to be exported to Excel. Function cancelled!", , ErrMsgType)
                End If
                allgood = False
            End If
        End If

        'Check input filename
        If allgood = True Then
            If UseTemplateFile = True Then
                'With Templatefile - strDestFilename MUST NOT be empty
                If Not My.Computer.FileSystem.FileExists(Filename_TemplateXLS) Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Vorlagendatei '" & Filename_TemplateXLS & "' ungültig, Datei existiert nicht. Funktion abgebrochen!", , ErrMsgType)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Template filename '" & Filename_TemplateXLS & "' invalid, file does not exist. Function cancelled!", , ErrMsgType)
                    End If
                    allgood = False
                ElseIf Filename_TemplateXLS.ToUpper.EndsWith(".XLSX") Then
                    'Ok
                Else
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Vorlagendatei '" & Filename_TemplateXLS & "' ungültig, Datei hat keine gültige Extension (XLSX). Funktion abgebrochen!", , ErrMsgType)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Template filename '" & Filename_TemplateXLS & "' invalid, file does not have an allowed extension (allowed: XLSX). Function cancelled!", , ErrMsgType)
                    End If
                    allgood = False
                End If
            Else
                'Without Template - File checkings are done later on, inside OverwriteDestFileIfExisting.
            End If
        End If

        'Set KeyFields according to source dwg and then fill them with current DB entries
        If allgood = True Then
            If expFilename.Trim.Length > 0 Then
                If expFilename.ToUpper.EndsWith(".XLSX") Then
                    ' Tag replacement uses the active document's database, not the one TrAct
                    ' belongs to. Names not ending in .XLSX are used as given, without tag
                    ' replacement.
                    expFilename = convertFileName(expFilename, Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database, ErrMsgType)
                    If expFilename = "" Then
                        allgood = False
                    End If
                End If
            Else
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Datei angegeben, in die exportiert werden sollte. Funktion abgebrochen!", , ErrMsgType)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No filename defined to export to. Function cancelled!", , ErrMsgType)
                End If
                allgood = False
            End If
        End If

        'check outputfile
        If allgood = True Then
            'If = True, then exception is handled inside (TRY, CATCH END TRY Part)
            If My.Computer.FileSystem.FileExists(expFilename) = True Then
                If OverwriteDestFileIfExisting = True Then
                    'Try to erase file
                    Try
                        ' A failed delete is not reported from Catch. The existence check in
                        ' Finally decides, so a locked file still stops the export.
                        My.Computer.FileSystem.DeleteFile(expFilename)
                    Catch ex As Exception
                    Finally
                        If My.Computer.FileSystem.FileExists(expFilename) = True Then
                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Zieldatei existiert bereits und kann nicht überschrieben werden ('" & expFilename & "'). Funktion abgebrochen!", , ErrMsgType)
                            Else
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Destination File already exists and could not be erased ('" & expFilename & "'). Function cancelled!", , ErrMsgType)
                            End If
                            allgood = False
                        End If
                    End Try
                Else
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Zieldatei existiert bereits ('" & expFilename & "'). Funktion abgebrochen!", , ErrMsgType)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Destination File already exists ('" & expFilename & "'). Function cancelled!", , ErrMsgType)
                    End If
                    allgood = False
                End If
            Else
                ' A missing target folder is reported, not created.
                If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.GetFileInfo(expFilename).DirectoryName) = False Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Verzeichnis für Zieldatei existiert nicht ('" & expFilename & "'). Funktion abgebrochen!", , ErrMsgType)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Directory for ExportFile does not exist ('" & expFilename & "'). Function cancelled!", , ErrMsgType)
                    End If
                    allgood = False
                End If
            End If
        End If

        'Init Export-File ExcelSheet
        Dim lastColumn As Integer = -1

        If allgood = True Then
            ' With a template, the template is copied over the destination and then opened.
            ' Any sheet name given must then exist in the template, since no sheet is added on
            ' this path.
            Try
                'Check if File should be created from Template
                If UseTemplateFile = True Then
                    'Use Template
                    My.Computer.FileSystem.CopyFile(Filename_TemplateXLS, expFilename, True)
                    ExcelPack = New ExcelPackage(New FileInfo(expFilename))

                Else
                    'Use only filename
                    If My.Computer.FileSystem.FileExists(expFilename) Then
                        ExcelPack = New ExcelPackage(New FileInfo(expFilename))
                    Else
                        ExcelPack = New ExcelPackage(New FileInfo(expFilename))

                        'Check that Excel has existing sheets with given name - if a sheetname is given.
                        If SheetName_DestXLS.Trim.Length > 0 Then
                            If ExcelPack.Workbook.Worksheets(SheetName_DestXLS.Trim) Is Nothing Then
                                ExcelPack.Workbook.Worksheets.Add(SheetName_DestXLS.Trim)
                            End If
                        Else
                            'Otherwise just check, is at least 1 sheet is inside
                            If ExcelPack.Workbook.Worksheets.Count <= 0 Then
                                ' A new workbook has no sheets, so one is added. Otherwise the
                                ' sheet lookup below would find nothing.
                                ExcelPack.Workbook.Worksheets.Add("Table1")
                            End If
                        End If
                    End If
                End If

                'Read Data from First Sheet if available
                If Not (ExcelPack Is Nothing) Then
                    For Each sheet As ExcelWorksheet In ExcelPack.Workbook.Worksheets
                        If SheetName_DestXLS.Trim.Length = 0 OrElse sheet.Name.Trim.ToUpper = SheetName_DestXLS.Trim.ToUpper Then
                            ExcelFileSheet = sheet
                            ExcelSheetName = sheet.Name
                            Exit For
                        End If
                    Next

                    'Handle Related Values if NOT, using a template file
                    If ExcelSheetName.Trim.Length > 0 Then
                        ' With Row_Header 0 or less no header is read here. Without a template
                        ' the headers are then written to row 1 further down.
                        If Row_Header > 0 Then
                            'Read All Fieldname
                            Dim PosX As Integer = 1
                            Dim currNullCount As Integer = 0
                            Dim IDcolFound As Boolean = False
                            Dim DwgFilenameFound As Boolean = False
                            Dim RefDwgFilenameFound As Boolean = False

                            ' This scan resets its blank counter on each header and stops
                            ' after 20 consecutive empty cells. Headers in A to E stop the
                            ' scan after column 25, with lastColumn = 5.
                            Do
                                Dim HeadFieldValue As String = ExcelFileSheet.Cells(currHeaderRow, PosX).Text
                                If HeadFieldValue.Trim.Length > 0 Then
                                    If FieldNames.ContainsKey(HeadFieldValue.Trim.ToUpper) = True Then
                                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Datensatz " & currHeaderRow.ToString & " enthält mehrere Spalten mit gleichem Namen ('" & HeadFieldValue.Trim & "'). Funktion abgebrochen!", , ErrMsgType)
                                        Else
                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Row " & currHeaderRow.ToString & " contains multiple Fieldnames with the same (none-unique) name ('" & HeadFieldValue.Trim & "'). Function cancelled!", , ErrMsgType)
                                        End If
                                        allgood = False
                                    Else
                                        'Add fieldname
                                        FieldNames.Add(HeadFieldValue.Trim.ToUpper, PosX)
                                    End If

                                    ' Mark if that column of same IDColumn / DWGFile  was already set
                                    If HeadFieldValue.Trim.ToUpper = pIDColName_CBox_Handle.ToUpper Then IDcolFound = True
                                    If HeadFieldValue.Trim.ToUpper = pIDColName_CBox_MainDwgName.ToUpper Then DwgFilenameFound = True
                                    If HeadFieldValue.Trim.ToUpper = pIDColName_CBox_RefDwgName.ToUpper Then RefDwgFilenameFound = True

                                    'Save last column
                                    lastColumn = PosX
                                    currNullCount = 0
                                Else
                                    currNullCount += 1
                                End If

                                'Increase Counter
                                PosX += 1

                                'Check if need to break do..loop
                                If currNullCount >= 20 Then
                                    Exit Do
                                End If
                            Loop

                            'extend headerfields and parameter if not contained
                            If addIdColumns = True Then
                                'Init lastColumn if never updated in Loop before
                                If lastColumn < 0 Then lastColumn = 0
                                'Check and add the handle column
                                If IDcolFound = False Then
                                    lastColumn += 1
                                    ExcelFileSheet.Cells(currHeaderRow, lastColumn).Value = pIDColName_CBox_Handle
                                    FieldNames.Add(pIDColName_CBox_Handle.Trim.ToUpper, lastColumn)
                                End If
                                'Check and add the DWG-FileName column
                                If DwgFilenameFound = False Then
                                    lastColumn += 1
                                    ExcelFileSheet.Cells(currHeaderRow, lastColumn).Value = pIDColName_CBox_MainDwgName
                                    FieldNames.Add(pIDColName_CBox_MainDwgName.Trim.ToUpper, lastColumn)
                                End If
                                'Check and add the DWG-ref-FileName column
                                If RefDwgFilenameFound = False Then
                                    ' The import refuses a sheet unless all three ident
                                    ' columns exist. This column is therefore added even
                                    ' though getEntInfos never fills it, and it stays empty on
                                    ' export.
                                    lastColumn += 1
                                    ExcelFileSheet.Cells(currHeaderRow, lastColumn).Value = pIDColName_CBox_RefDwgName
                                    FieldNames.Add(pIDColName_CBox_RefDwgName.Trim.ToUpper, lastColumn)
                                End If
                            End If
                        Else
                            'Nothing to do...
                        End If
                    Else
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Tabelle ('" & SheetName_DestXLS & "') nicht gefunden. Funktion abgebrochen!", , ErrMsgType)
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Sheet ('" & SheetName_DestXLS & "') can not be found/accessed. Function cancelled!", , ErrMsgType)
                        End If
                        allgood = False
                    End If
                Else
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Kopieren der Vorlagendatei in die Zieldatei ('" & Filename_TemplateXLS & "' ==> '" & expFilename & "'). Funktion abgebrochen!", , ErrMsgType)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error copying the TemplateFile to create the Export-File ('" & Filename_TemplateXLS & "' ==> '" & expFilename & "'). Function cancelled!", , ErrMsgType)
                    End If
                    allgood = False
                End If
            Catch ex As Exception
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Kopieren der Vorlagendatei in die Zieldatei ('" & Filename_TemplateXLS & "' ==> '" & expFilename & "'). Function cancelled!", ex, ErrMsgType)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error copying the TemplateFile to create the Export-File ('" & Filename_TemplateXLS & "' ==> '" & expFilename & "'). Function cancelled!", ex, ErrMsgType)
                End If
                allgood = False
            End Try
        End If


        'Collecting Data for each record (all attributes and parent-eni-handles)
        If allgood = True Then
            'ObjectTableData 
            ObjectTableData = getEntInfos(TrAct, ObjIDs, ErrMsgType)
            allgood = Not ObjectTableData Is Nothing
        End If

        'Adding missing HeaderNames
        If allgood = True AndAlso UseTemplateFile = False Then
            'If no headers available so far, then insert attribute columns into template anyway
            If currHeaderRow <= 0 Then currHeaderRow = 1

            'Get all Value-field-names
            Dim FieldNamesLst As List(Of String) = getAttributeNamesSorted(ObjectTableData)

            'Add Column Attribute names to export file
            If Not FieldNamesLst Is Nothing AndAlso FieldNamesLst.Count > 0 Then
                'Define current pos
                Dim currPostCol As Integer = lastColumn + 1
                If currPostCol < 1 Then currPostCol = 1

                ' Only without a template are missing attribute headers appended after the
                ' last header. With a template, only attributes that already have a template
                ' column are exported.
                For Each strNam As String In FieldNamesLst
                    If FieldNames.ContainsKey(strNam.ToUpper) = False Then
                        ExcelFileSheet.Cells(currHeaderRow, currPostCol).Value = strNam
                        FieldNames.Add(strNam.ToUpper, currPostCol)
                        currPostCol += 1
                    End If
                Next
            Else
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Blöcke mit Attributen gewählt/verfügbar. Funktion abgebrochen!", , ErrMsgType)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No Blocks with Attributes selected/available. Function cancelled!", , ErrMsgType)
                End If
                allgood = False
            End If
        End If

        'Now write down all values 
        If allgood = True Then
            Dim dataRowNr As Integer = Row_StartFill
            ' Data never starts on or above the header. With header row 3 and start row 2,
            ' values are written from row 4.
            If dataRowNr <= currHeaderRow Then
                dataRowNr = currHeaderRow + 1
            End If

            For Each row As System.Data.DataRow In ObjectTableData.Rows
                For Each col As System.Data.DataColumn In ObjectTableData.Columns
                    'Only add ColName if it was NOT already added to the filednames before
                    If FieldNames.ContainsKey(col.ColumnName.ToUpper) Then
                        ' A value becomes a number only if IsNumeric accepts it, it holds no
                        ' uppercase A to F, and it does not start with "&h". That keeps
                        ' handles and text such as "1E3" as text. Val only understands a dot
                        ' as decimal separator, so where the culture's decimal separator is a
                        ' comma, commas are swapped first: a value "2,5" that passes IsNumeric
                        ' is written as 2.5. Elsewhere a comma is the thousands separator and
                        ' is dropped, so "1,000" is written as 1000.
                        Dim colValue As Object = row(col.ColumnName)
                        'Check if colValue is numeric and if colvalue is not a number in number format
                        If IsNumeric(colValue) = True AndAlso stringContainsNoneNumericChars(colValue.ToString) = False AndAlso colValue.ToString.StartsWith("&h") = False Then
                            colValue = Val(colValue.ToString.Replace(",", If(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = ",", ".", "")))
                        Else
                        End If
                        ExcelFileSheet.Cells(dataRowNr, FieldNames(col.ColumnName.ToUpper)).Value = colValue
                    End If
                Next
                dataRowNr += 1
            Next
        End If

        'Dispose Excel-file
        If Not ExcelPack Is Nothing Then
            If allgood = True Then
                Try
                    ' The file is saved only if every step succeeded. The package is disposed
                    ' either way, so a failed export leaves no changes from this run in the
                    ' file.
                    ExcelPack.Save()
                    returnValue = True
                Catch ex As Exception
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Sichern der Exportdatei '" & expFilename & "'. Funktion abgebrochen!", , ErrMsgType)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error saving Export-File '" & expFilename & "'. Function cancelled!", , ErrMsgType)
                    End If
                    allgood = False
                End Try
            End If
            Try
                ExcelPack.Dispose()
            Catch ex As Exception
            Finally
                ExcelPack = Nothing
            End Try
        End If

        'Return Name
        If allgood = True AndAlso returnValue = True Then
            Return expFilename
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Returns True if the text holds any uppercase letter from A to F. The caller uses this to
    ''' keep such values as text instead of converting them to numbers.
    ''' </summary>
    Private Shared Function stringContainsNoneNumericChars(ByVal Str As String) As Boolean
        Dim returnValue As Boolean = False
        Dim WordChars() As Char = "ABCDEF".ToCharArray
        If Str.IndexOfAny(WordChars) >= 0 Then
            returnValue = True
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Writes the Attributekey-values (Handle, DWGName) the block and it's attributes for a given list of ObjectIDs to an XLSX-document.
    ''' </summary>
    ''' <param name="TrAct">TransAction for current DB</param>
    ''' <param name="ObjIDs">All Object-IDs that should be exported (filters for block-references will be performed internally)</param>
    ''' <param name="Filename_TemplateXLS">Filename of the Template with XLSX-filetype.</param>
    ''' <param name="Filename_DestXLS">Filename of the Destination-File (could be empty,). (could contain DWG-filename-tags - '<<DRAWINGNAME>>' ). If the Given filename cointains a directory, this path is created (If required). Tags - if containing - will always be replaced (case independend)</param>
    ''' <param name="OverwriteDestFileIfExisting">Flag, if existing destination file should be overwritten silently (TRUE) or if the existing file should be used as is (=False), when Filename_TemplateXLS = "".</param>
    ''' <param name="SheetName_DestXLS">Tabellenname in Ziel-XLS-Datei (if left empty, then first avaiable sheet is used)</param>
    ''' <param name="Row_Header">Tabellenzeile mit Spaltennamen</param>
    ''' <param name="Row_StartFill">Tabellzeile für Start des Datenexports</param>
    ''' <param name="ErrMsgType">Type of the TORTERIO-Message in case of error</param>
    ''' <returns>Returns Filename, if sheet could be successfully written. Returns StringEmpty ("") in error-case.</returns>
    ''' <remarks>This function corrently does not support Excel 95-Files. So .xls aren't supported - but must be transformed before usage to .xlsx
    ''' 
    ''' For this reason this function will soon be depreciated and not marked to be depreciated.</remarks>
    Friend Shared Function writeObjectsToExcel_OLEDB( _
                                ByRef TrAct As Transaction, _
                                ByRef ObjIDs As ObjectIdCollection, _
                                ByVal Filename_TemplateXLS As String, _
                                ByVal Filename_DestXLS As String, _
                                ByVal SheetName_DestXLS As String, _
                                ByVal OverwriteDestFileIfExisting As Boolean, _
                                ByVal Row_Header As Integer, _
                                ByVal Row_StartFill As Integer, _
                                Optional ByVal ErrMsgType As TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes = TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.ERR _
                                    ) _
                    As Boolean
        'Initvars
        Dim returnValue As Boolean = False
        Dim allgood As Boolean = True

        'Init Excel-Vars
        Dim ExcelConn As OleDb.OleDbConnection = Nothing
        Dim ExcelFileSheet As String = ""
        Dim TemplateData As DataTable = Nothing
        Dim ObjectTableData As DataTable = Nothing

        'Check if ObjIDs contains any values
        If allgood = True Then
            If ObjIDs Is Nothing OrElse ObjIDs.Count <= 0 Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No objects defined to be exported to Excel / Keine Objekte definiert zum Export nach Excel. Function cancelled!", , ErrMsgType)
                allgood = False
            End If
        End If

        'Check ExcelTemplateSheetname
        If allgood = True Then
            If Filename_TemplateXLS.Trim.Length > 0 Then
                If Not My.Computer.FileSystem.FileExists(Filename_TemplateXLS) Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Template filename '" & Filename_TemplateXLS & "' invalid, file does not exist / Vorlagendatei-Dateiname ungültig. Function cancelled!", , ErrMsgType)
                    allgood = False
                ElseIf Not (Filename_TemplateXLS.ToUpper.EndsWith(".XLS") OrElse Filename_TemplateXLS.ToUpper.EndsWith(".XLSX")) Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Template filename '" & Filename_TemplateXLS & "' invalid, file does not have an allowed extension (allowed: XLS or XLSX)." & vbCrLf & "Vorlagendatei ungültig, Dateityp muss XLS oder XLSX sein." & vbCrLf & "Function cancelled!", , ErrMsgType)
                    allgood = False
                End If

            End If
        End If

        'Check if FileExtensions are equal
        If allgood = True Then
            If Filename_DestXLS.Trim.Length > 0 Then
                ' The destination must have the same extension as the template, because the
                ' file is created by copying the template. An empty template name fails here
                ' or at the copy.
                If My.Computer.FileSystem.GetFileInfo(Filename_DestXLS).Extension.ToUpper = My.Computer.FileSystem.GetFileInfo(Filename_TemplateXLS).Extension.ToUpper Then
                    'Ok ?
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Template-Filename and Filename to export do not have the same File-Extension / Vorlagendatei und Zieldatei haben unterschiedliche Datei-Extensions. Function cancelled!", , ErrMsgType)
                    allgood = False
                End If
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No filename given to export to / Kein Exportdateiname angegeben. Function cancelled!", , ErrMsgType)
                allgood = False
            End If
        End If

        'Check if DestinationFile exists, and if this should be overwritten. And Check if Directory for DestinationFile exists

        If allgood = True Then
            If My.Computer.FileSystem.FileExists(Filename_DestXLS) = True Then
                If OverwriteDestFileIfExisting = False Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Destination File already exists ('" & Filename_DestXLS & "') / Zieldatei existiert bereits. Function cancelled!", , ErrMsgType)
                    allgood = False
                End If
            Else
                If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.GetFileInfo(Filename_DestXLS).DirectoryName) = False Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Directory for ExportFile does not exist ('" & Filename_DestXLS & "') / Verzeichnis für Exportdatei existiert nicht. Function cancelled!", , ErrMsgType)
                    allgood = False
                End If
            End If
        End If


        'Copy TemplateFile to new Export-File
        If allgood = True Then
            Try
                My.Computer.FileSystem.CopyFile(Filename_TemplateXLS, Filename_DestXLS, True)

                If My.Computer.FileSystem.FileExists(Filename_DestXLS) Then
                    Dim currXlsConnStr As String = getXlsConnStr(Filename_DestXLS)

                    'Open DB-Connection
                    ExcelConn = New OleDb.OleDbConnection(currXlsConnStr)
                    Dim shTab As String() = getXlsSheetnames(ExcelConn)
                    If Not shTab Is Nothing AndAlso shTab.Length > 0 Then
                        Dim dataFound As Boolean = False
                        For Each nam As String In shTab
                            If nam.Trim.ToUpper = SheetName_DestXLS.Trim.ToUpper OrElse SheetName_DestXLS.Trim.Length = 0 Then
                                ' An empty sheet name takes the first sheet the schema lists.
                                ' Otherwise the name is matched trimmed and
                                ' case-insensitively.
                                ExcelFileSheet = nam
                                dataFound = True
                                Exit For
                            End If
                        Next

                        If dataFound = True Then
                            TemplateData = getXlsSheetContent(ExcelConn, ExcelFileSheet, 160)
                            If TemplateData Is Nothing Then
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Sheet ('" & ExcelFileSheet & "') can not be accessed / Tabelle kann nicht angesprochen werden. Function cancelled!", , ErrMsgType)
                                allgood = False
                            Else
                                dataFound = True
                            End If
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Exportfile does not contain Sheet ('" & SheetName_DestXLS & "') / Zieldatei enthält kein Tabellenblatt. Function cancelled!", , ErrMsgType)
                            allgood = False
                        End If
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Exportfile does not contain Sheets ('" & Filename_DestXLS & "') / Zieldatei enthält keine Tabellenblätter. Function cancelled!", , ErrMsgType)
                        allgood = False
                    End If
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error copying the TemplateFile to create the Export-File ('" & Filename_TemplateXLS & "' ==> '" & Filename_DestXLS & "') / Fehler beim Kopieren der Vorlagendatei in die Ziel-Exportdatei. Function cancelled!", , ErrMsgType)
                    allgood = False
                End If
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error copying the TemplateFile to create the Export-File ('" & Filename_TemplateXLS & "' ==> '" & Filename_DestXLS & "') / Fehler beim Kopieren der Vorlagendatei in die Ziel-Exportdatei. Function cancelled!", ex, ErrMsgType)
                allgood = False
            End Try
        End If


        'Collecting Data for each record (all attributes and parent-eni-handles)
        If allgood = True Then
            'ObjectTableData 
            ObjectTableData = getEntInfos(TrAct, ObjIDs, ErrMsgType)
            allgood = Not ObjectTableData Is Nothing
        End If



        'Copy Item Names from template to data table
        If allgood = True Then
            If Row_Header > 0 Then
                'Copy Headers from Template-Sheet row into ObjectTableData-Datatable
                If TemplateData.Rows.Count >= Row_Header Then
                    ' The connection uses HDR=NO, so sheet row 1 is DataTable row 0, and a
                    ' Row_Header of 2 reads Rows(1).
                    Dim HeaderRow As DataRow = TemplateData.Rows(Row_Header - 1)
                    Dim ItemCnt As Integer = 0

                    'Define cols array
                    For ItemCol As Integer = 0 To TemplateData.Columns.Count - 1
                        Dim currTemplateItemName As String = HeaderRow.Item(ItemCol).ToString
                        If currTemplateItemName.Trim.Length = 0 Then
                            'Warning - Any empty cols in 
                            ItemCnt += 1
                            ' Template columns with an empty or unknown header get a
                            ' placeholder column of this name. Data columns then keep the same
                            ' index as the template columns, and the placeholders are inserted
                            ' as blank text. ItemCnt keeps the placeholder names unique.
                            Dim myTempAttName As String = "TORTERIOTempEmpty" & ItemCnt.ToString
                            ObjectTableData.Columns.Add(myTempAttName, GetType(System.String))

                            'Reposition Column in table
                            reorderColumn(ObjectTableData, myTempAttName, ItemCol)
                        Else
                            'If Column is NOT availbale in ExportTABLE
                            If ObjectTableData.Columns.Contains(currTemplateItemName) = False Then
                                'Add new col and reorder it
                                ItemCnt += 1

                                'Create temp name for new column
                                Dim myTempAttName As String = "TORTERIOTempEmpty" & ItemCnt.ToString
                                ObjectTableData.Columns.Add(myTempAttName, GetType(System.String))

                                'Reposition Column in table
                                reorderColumn(ObjectTableData, myTempAttName, ItemCol)
                            Else
                                'Reposition Column in table
                                reorderColumn(ObjectTableData, currTemplateItemName, ItemCol)
                            End If
                        End If
                    Next
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("The value of 'Row: Header' points to a row that does not exist in the template." & vbCrLf & "Der Wert von 'Row: Header' zeigt auf eine Zeile, die in der Vorlagendatei nicht existiert." & vbCrLf & "Function cancelled!", , ErrMsgType)
                    allgood = False
                End If

            Else
                'Reorder DataTableColumns by _EntFields and others
                ' => Specific Columnsare the begind of the table, the other followes as OEC - fieldnames
                Dim AttList As New SortedList(Of String, String)
                Dim EntList As New List(Of String)
                For Each Col As DataColumn In ObjectTableData.Columns
                    ' Without a header row, attribute columns come first, sorted by name,
                    ' followed by the _Ent columns in their original order.
                    If Col.ColumnName.StartsWith("_Ent") = True Then
                        'Variable Att-Value
                        EntList.Add(Col.ColumnName)
                    Else
                        'Variable Att-Value
                        AttList.Add(Col.ColumnName, Col.ColumnName)
                    End If
                Next

                'Readd valueColumns to table & perform reorder!
                Dim pos As Integer = 0
                For Each NameAttVal As String In AttList.Values
                    'Reposition the last added column to given pos
                    reorderColumn(ObjectTableData, NameAttVal, pos)
                    pos += 1
                Next

                'Readd ref-columns & perform reorder
                For Each NameEntVal As String In EntList
                    'Reposition the last added column to given pos
                    reorderColumn(ObjectTableData, NameEntVal, pos)
                    pos += 1
                Next
            End If

            'If allgood still = True Then write down records
            If allgood = True Then
                Dim myTrAct As OleDb.OleDbTransaction = Nothing

                Dim insertIntoCmdStr As String = "INSERT INTO [" & ExcelFileSheet & "] VALUES ("
                Dim insertIntoCmdEndStr As String = ");"

                Try
                    ' getXlsSheetnames and getXlsSheetContent close the connection when they
                    ' finish, so it has to be reopened before inserting.
                    If ExcelConn.State <> ConnectionState.Open Then
                        ExcelConn.Open()
                    End If

                    'Begin a new Insert command
                    myTrAct = ExcelConn.BeginTransaction

                    'Inser new row
                    'With standard insert command, all values are converted to strings - hence, date and number cells in XLSX all would be of type string. While this is not a real issue because it's possible to convert it back to num, datetime, lateron by the user - it does not look nice
                    'So we perform individual value handling based on columntype

                    For Each row As DataRow In ObjectTableData.Rows
                        ' Each marker is written with a leading comma, and Mid(rowStr, 2)
                        ' drops the first one, so ",?,?,?" becomes "?,?,?".
                        Dim rowStr As String = ""
                        Dim myInsCmd As New OleDb.OleDbCommand()
                        ' Only as many data columns as the template sheet has are inserted.
                        ' After reordering, any data column beyond that width is not written.
                        For ClCntr As Integer = 0 To TemplateData.Columns.Count - 1
                            Dim ColType As String = ObjectTableData.Columns.Item(ClCntr).DataType.Name

                            'Check that Column Type is string
                            If ColType = GetType(String).Name Then
                                'Column is of type string
                                'The value is passed as a text parameter
                                If row.Item(ClCntr).ToString.Length > 0 Then
                                    rowStr &= ",?"
                                    ' OLE DB commands bind parameters by position, not by
                                    ' name. The "p" & index names have no effect, and the
                                    ' order of AddWithValue calls must match the order of the
                                    ' "?" markers.
                                    myInsCmd.Parameters.AddWithValue("p" & ClCntr.ToString, row.Item(ClCntr).ToString)
                                Else
                                    rowStr &= ",?"
                                    ' An empty string value is sent as a single space.
                                    myInsCmd.Parameters.AddWithValue("p" & ClCntr.ToString, " ")
                                End If
                            ElseIf ColType = GetType(Double).Name Then
                                'Column is of type numeric
                                'The value is passed as a numeric parameter
                                rowStr &= ",?"
                                myInsCmd.Parameters.AddWithValue("p" & ClCntr.ToString, Val(row.Item(ClCntr)))
                            End If
                        Next

                        'Execute the line
                        myInsCmd.CommandText = insertIntoCmdStr & Mid(rowStr, 2) & insertIntoCmdEndStr
                        myInsCmd.Connection = ExcelConn
                        myInsCmd.Transaction = myTrAct
                        myInsCmd.ExecuteNonQuery()
                        myInsCmd.Dispose()
                        myInsCmd = Nothing
                    Next

                    ' All rows go in as one OLE DB transaction. If an insert throws, the
                    ' transaction is disposed in Finally without a commit, and the rows
                    ' inserted so far are rolled back.
                    myTrAct.Commit()

                    'Indidacte - that methode was a success
                    returnValue = True

                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown error writing to output file / Unbekannter Fehler beim Schreiben der Exportdatei.", ex, ErrMsgType)
                    allgood = False
                Finally
                    If Not myTrAct Is Nothing Then
                        myTrAct.Dispose()
                        myTrAct = Nothing
                    End If
                End Try
            End If
        End If


        'Releaes last datatable
        If Not ObjectTableData Is Nothing Then
            ObjectTableData.Dispose()
            ObjectTableData = Nothing
        End If


        'Close Database-connection
        If Not ExcelConn Is Nothing Then
            If ExcelConn.State <> ConnectionState.Closed Then
                Try
                    ExcelConn.Close()
                Catch ex As Exception
                End Try
            End If
            Try
                ExcelConn.Dispose()
            Catch ex As Exception
            End Try
            ExcelConn = Nothing
        End If


        'return Value
        Return returnValue

    End Function

    'Objectinformations(Attdata, handle, dwgname, ...
    Private Shared Function getEntInfos( _
                                    ByRef TrAct As Transaction, _
                                    ByRef ObjIDs As ObjectIdCollection, _
                        Optional ByVal ErrMsgType As TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes = TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.ERR _
                                ) _
                As System.Data.DataTable
        Dim returnValue As New DataTable

        'Populating returnvalue table
        Try
            'Adding objects to return value
            For Each ObjID As ObjectId In ObjIDs
                If ObjID.IsValid AndAlso ObjID.IsErased = False Then
                    Dim tmpObj As DBObject = TrAct.GetObject(ObjID, OpenMode.ForRead)
                    Dim ent As BlockReference = TryCast(tmpObj, BlockReference)
                    'Filter for nonproxy attribute-blockrefs
                    If Not ent Is Nothing AndAlso ent.IsAProxy = False Then
                        If Not ent.AttributeCollection Is Nothing AndAlso ent.AttributeCollection.Count > 0 Then
                            ' One row per block. Columns are added lazily by saveValtoRow, so
                            ' the table ends up with the union of all tags found, and blocks
                            ' lacking a tag leave DBNull there. The handle column is written
                            ' twice below, and the later "&h" & Hex(...) value wins. Handle
                            ' 2A7 is stored as "&h2A7", which is the form the import converts
                            ' back.
                            Dim currRow As DataRow = returnValue.NewRow
                            For Each attObjID As ObjectId In ent.AttributeCollection
                                If attObjID.IsValid AndAlso attObjID.IsErased = False Then
                                    Dim attRef As AttributeReference = CType(TrAct.GetObject(attObjID, OpenMode.ForRead), AttributeReference)
                                    Dim attName As String = attRef.Tag.ToUpper
                                    Dim attVal As String = attRef.TextString
                                    'Save to Return-Value
                                    saveValtoRow(currRow, attName, GetType(System.String), attVal)
                                End If
                            Next

                            'handle
                            saveValtoRow(currRow, pIDColName_CBox_Handle, GetType(System.String), "&h" & ObjID.Handle.ToString)

                            'dwg-name
                            saveValtoRow(currRow, pIDColName_CBox_MainDwgName, GetType(System.String), ObjID.Database.Filename)

                            'currLayer
                            saveValtoRow(currRow, "_EntLayer", GetType(System.String), ent.Layer)

                            'BlockName
                            If ent.IsDynamicBlock = True Then
                                ' A dynamic block reference may point to an anonymous block
                                ' definition. The name is therefore taken from the dynamic
                                ' block definition, so modified instances still export under
                                ' their real block name.
                                saveValtoRow(currRow, "_EntBlockname", GetType(System.String), CType(TrAct.GetObject(ent.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord).Name)
                            Else
                                saveValtoRow(currRow, "_EntBlockname", GetType(System.String), ent.Name)
                            End If

                            'X/Y/Z/ROT/SCLX/SCLY/SCLZ
                            saveValtoRow(currRow, "_EntPosX", GetType(System.Double), ent.Position.X)
                            ' Position and scale are written unconverted. The rotation further
                            ' down is converted from radians to degrees, so π/2 is stored as
                            ' 90. The import never reads these columns back.
                            saveValtoRow(currRow, "_EntPosY", GetType(System.Double), ent.Position.Y)
                            saveValtoRow(currRow, "_EntPosZ", GetType(System.Double), ent.Position.Z)
                            saveValtoRow(currRow, "_EntScaleX", GetType(System.Double), ent.ScaleFactors.X)
                            saveValtoRow(currRow, "_EntScaleY", GetType(System.Double), ent.ScaleFactors.Y)
                            saveValtoRow(currRow, "_EntScaleZ", GetType(System.Double), ent.ScaleFactors.Z)
                            'Saves rotation as degrees instead of rad, to be consistent with other tools.... 
                            saveValtoRow(currRow, "_EntRot90", GetType(System.Double), ent.Rotation * 180 / Math.PI)

                            'Handle Hex-conversion
                            saveValtoRow(currRow, pIDColName_CBox_Handle, GetType(System.String), "&h" & Hex(ent.Handle.Value))
                            'Add Row to return value
                            returnValue.Rows.Add(currRow)
                        Else
                            'Empty - do not add, without Attributes
                        End If
                    Else
                        'Not a blockrefrence...
                    End If
                End If
            Next

            'if Not a row added 
            If returnValue.Rows.Count = 0 Then
                ' Nothing is returned when no block with attributes was found, or on any
                ' error. Callers treat Nothing as failure.
                returnValue.Dispose()
                returnValue = Nothing
            End If

        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error evaluating the Block-Attributes / Fehler beim Auswerten der Block-Attribute. Function cancelled!", ex, ErrMsgType)
            returnValue.Dispose()
            returnValue = Nothing
        End Try

        'Return value
        Return returnValue

    End Function

    ''' <summary>
    ''' Gets a List of all AttributeNames - with Custom Names first sorted by Name - followed by the system-Attributes which are also sorted by Name.
    ''' </summary>
    ''' <param name="AttRefTable">ReadOnly default columns autmatically added by the ExportTable-generator are filtered out to the end of the list. Every Column does have a column - starting with _Ent and containing no Value-Attributes </param>
    ''' <returns>Returns a Generic-List of Attribute-Names sorted and Sytem-Attributes at the end, unsorted at that point.</returns>
    Private Shared Function getAttributeNamesSorted(ByRef AttRefTable As System.Data.DataTable) As System.Collections.Generic.List(Of String)
        ' Attribute tags are upper-cased and system columns start with a mixed-case "_Ent".
        ' That difference splits them: attributes are sorted by name, and system columns
        ' follow in the order they were first added.
        Dim myDict As New SortedList(Of String, String)
        Dim mySysValues As New List(Of String)
        For Each att As System.Data.DataColumn In AttRefTable.Columns
            'SortedList to be filled with non columns
            If att.ColumnName.StartsWith("_Ent") = True Then
                'If _Ent - Coloumn then - attach attname to end list
                mySysValues.Add(att.ColumnName)
            Else
                'Variable Att-Value
                myDict.Add(att.ColumnName, att.ColumnName)
            End If
        Next

        Dim returnList As New List(Of String)

        For Each NameVal As String In myDict.Values
            returnList.Add(NameVal)
        Next

        For Each NameVal As String In mySysValues
            returnList.Add(NameVal)
        Next

        Return returnList
    End Function

    ''' <summary>
    ''' The first value saved under a name fixes that column's type. Later rows must supply a
    ''' value convertible to it.
    ''' </summary>
    Private Shared Sub saveValtoRow(ByRef myRow As DataRow, ByVal FieldName As String, ByVal ValType As System.Type, ByVal Value As Object)
        If myRow.Table.Columns.Contains(FieldName) = False Then
            'Add Attribute-Column if needed
            'Adding should only be useful, if no limitation with *-Filter is used. With *-preferences - anyway all columns are preset in table and/or irrelevant columns are reordered by function reorderColumn() below
            myRow.Table.Columns.Add(FieldName, ValType)
        End If

        'Add/Save Values
        myRow.Item(FieldName) = Value
    End Sub

    ''' <summary>
    ''' Moves a column to a new index inside the DataTable. A name that is not in the table is
    ''' ignored.
    ''' </summary>
    Private Shared Sub reorderColumn(ByRef Table As DataTable, _
                                ByVal ColName As String, _
                                ByVal NewColPosition As Integer _
                                )
        If Table.Columns.Contains(ColName) Then
            If NewColPosition < Table.Columns.Count Then
                Table.Columns.Item(ColName).SetOrdinal(NewColPosition)
            Else
                Table.Columns.Item(ColName).SetOrdinal(Table.Columns.Count - 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads sheet names from the OLE DB schema table and closes the connection again. On an
    ''' error it returns the names read so far, possibly an empty array.
    ''' </summary>
    Private Shared Function getXlsSheetnames(ByRef DbConn As OleDb.OleDbConnection) As String()
        Dim returnValue(-1) As String

        'Init execution flag
        Dim allgood As Boolean = True

        'Read Schema data
        Try
            'open DBCon
            If DbConn.State <> ConnectionState.Open Then
                DbConn.Open()
            End If

            'Init DBList
            Dim SchemaTab As DataTable = DbConn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, Nothing})
            For Each DBRow As DataRow In SchemaTab.Rows
                ReDim Preserve returnValue(returnValue.Length)
                returnValue(returnValue.GetUpperBound(0)) = DBRow("table_name").ToString
            Next

        Catch ex As Exception

        Finally
            'Close DB-Con again
            If DbConn.State = ConnectionState.Open Then
                DbConn.Close()
            End If

        End Try

        'Return value
        Return returnValue
    End Function

    'Gets SheetContent for a given SheetName from a given Excel-Sourcefile
    Private Shared Function getXlsSheetContent( _
                                        ByRef DbConn As OleDb.OleDbConnection, _
                                        ByVal SheetName As String, _
                           Optional ByVal ErrMsgType As TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes = TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.ERR _
                                    ) _
                    As DataTable
        ' Returns Nothing when the sheet yields no rows or cannot be read. Either way the
        ' connection is closed afterwards.
        Dim returnValue As New DataTable

        'Init execution flag
        Dim DBaccess As OleDb.OleDbDataAdapter = Nothing

        'Read Schema data
        Try
            'open DBCon
            If DbConn.State <> ConnectionState.Open Then
                DbConn.Open()
            End If

            'Init SelectComndStr
            Dim selectCmd As String = "SELECT * FROM [" & SheetName & "]"
            'Init SelectCommand
            DBaccess = New System.Data.OleDb.OleDbDataAdapter(selectCmd, DbConn)
            'Copy all output of TabEntries  
            If DBaccess.Fill(returnValue) <= 0 Then
                returnValue.Dispose()
                returnValue = Nothing
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Function 'getXlsSheetContent' does not get data from Sheet '" & SheetName & "' Funktion kann keine Daten von Tabelle lesen/erkennen.", , ErrMsgType)
            End If
            'Close and release DBAcess
            DBaccess.Dispose()
        Catch ex As Exception
            returnValue = Nothing
        Finally
            If Not DBaccess Is Nothing Then
                DBaccess.Dispose()
                DBaccess = Nothing
            End If

            'Close DB-Con again
            If DbConn.State = ConnectionState.Open Then
                DbConn.Close()
            End If
        End Try

        'Return value
        Return returnValue
    End Function


    'Gets ConnectionString for Excel-File
    Private Shared Function getXlsConnStr(ByVal FileName As String) As String
        ' HDR=NO makes the provider treat row 1 as data, not as column names, which the header
        ' lookup by row index depends on. The .xlsx and .xls forms differ only in the Extended
        ' Properties value.
        Dim returnValue As String = ""
        'Adding Initialization Catalog - as expFileDatabase to connStr
        If FileName.ToUpper.EndsWith(".XLSX") Then
            'For .XLSX files
            'Adding Initialization Catalog - as expFileDatabase to connStr
            returnValue = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & FileName.Trim & ";Extended Properties=""Excel 12.0 Xml;HDR=NO"";"
        Else
            'for .XLS files
            returnValue = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & FileName.Trim & ";Extended Properties=""Excel 8.0;HDR=NO"";"
        End If
        Return returnValue
    End Function


    'Gets ConnectionString for Excel-File
    Private Shared Function getXlsConnStr_ODBC(ByVal FileName As String) As String
        Dim returnValue As String = ""
        'Adding Initialization Catalog - as expFileDatabase to connStr
        returnValue = "Driver={Microsoft Excel Driver (*.xls, *.xlsx, *.xlsm, *.xlsb)};DBQ=" & FileName.Trim & ";"
        Return returnValue
    End Function


    'Show FileOpenDialog
    ''' <summary>
    ''' Gets a Filename using standard WinUI component for choosing files and returns results
    ''' </summary>
    ''' <param name="PreselectedFileName">Filename that can be preselected for changing purposes</param>
    ''' <returns>The selected file name or Emtpy if no Filename was selected or user pressed cancel</returns>
    Public Shared Function getFileNameXLSX(ByVal PreselectedFileName As String) As String
        ' Returns "" when the dialog is cancelled. CheckFileExists means only an existing
        ' .xlsx can be returned.
        Dim returnValue As String = ""

        'Define DialogInstance
        Dim FileOpenDia As New System.Windows.Forms.OpenFileDialog

        'Get Fileinfo
        Dim currFile As System.IO.FileInfo = Nothing
        Dim Filepathstr As String = PreselectedFileName
        'Initialize InitialDirectory and FileName
        Try
            ' GetFileInfo throws on a malformed path. The exception is swallowed, and the
            ' dialog falls back to no preselected file.
            If String.IsNullOrEmpty(Filepathstr) = False Then currFile = My.Computer.FileSystem.GetFileInfo(Filepathstr.Trim)
        Catch ex As Exception
        End Try
        'Determine what to set fot InitialDirectory and Filename
        If currFile Is Nothing Then
            If String.IsNullOrEmpty(Filepathstr) = False Then
                Try
                    FileOpenDia.InitialDirectory = My.Computer.FileSystem.GetFileInfo(PreselectedFileName).DirectoryName
                Catch ex As Exception
                End Try
            Else
                FileOpenDia.InitialDirectory = "C:\"
            End If
            FileOpenDia.FileName = ""
        Else
            FileOpenDia.InitialDirectory = currFile.Directory.FullName
            FileOpenDia.FileName = currFile.Name
        End If
        'Sonstige Eigenschaften
        FileOpenDia.Filter = "Excel File|*.xlsx"
        FileOpenDia.CheckFileExists = True
        FileOpenDia.CheckPathExists = True
        FileOpenDia.DefaultExt = ".xlsx"
        FileOpenDia.Multiselect = False

        'Öffnen des Dialoges dauert
        If FileOpenDia.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            returnValue = FileOpenDia.FileName
        End If

        Return returnValue
    End Function

End Class
