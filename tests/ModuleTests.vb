Imports System.Globalization
Imports System.Threading

''' <summary>What the CBox core sees of every module: its names and its licence check.</summary>
Public Class ModuleTests

    ''' <summary>
    ''' MemberData needs one argument array per case, so each of the six module types is wrapped in
    ''' a one-element array.
    ''' </summary>
    Public Shared ReadOnly Property AllModules As IEnumerable(Of Object())
        Get
            Return {GetType(AcScriptObjects_CADBLOCK_ImportFromExcel), GetType(AcScriptObjects_CADBLOCK_ImportFromExcel2),
                    GetType(AcScriptObjects_CADBLOCKATT_EVLEVIO_XLSX_EntHandleColumnCreate), GetType(AcScriptObjects_CADDIV_EVLEVIO_XLSX_WeightCalc),
                    GetType(AcScriptObjects_ExcelExport), GetType(AcScriptObjects_ExcelReImport)}.Select(Function(t) New Object() {t})
        End Get
    End Property

    <Theory, MemberData(NameOf(AllModules))>
    Public Sub ExecuteIsRefusedByTheLicenceCheckAndChangesNothing(moduleType As Type)
        Dim doc As Document = NewDocument()
        AddBlockDef(doc.Database, "CBoxBlock_CIRCLE_ID", "ID")
        ' One attribute-carrying reference gives modules that work on block attributes something
        ' they could change.
        InsertBlock(doc.Database, "CBoxBlock_CIRCLE_ID", New Point3d(1, 2, 0), values:=New Dictionary(Of String, String) From {{"ID", "7"}})
        Dim before As String = Dump(doc.Database)
        ' Created through the parameterless constructor and used only through CBoxBase.
        Dim m As CBoxBase = CType(Activator.CreateInstance(moduleType), CBoxBase)

        Assert.True(m.initAssembly(""))
        ' Initialisation succeeds, but execution is refused before any work is done.
        Assert.False(m.executeFunction(doc))

        ' The refusal message includes the module's own registration name.
        Assert.Equal("Module not activated (" & m.TORTERIORegAppName & "/TORTERIOCBox).", TORTERIOMessaging.Messages.Last())
        Assert.Equal(before, Dump(doc.Database))
    End Sub

    <Fact>
    Public Sub MetadataFollowsTheUiLanguage()
        ' The UI culture is saved and restored in Finally so that later tests see the original
        ' language.
        Dim saved As CultureInfo = Thread.CurrentThread.CurrentUICulture
        Try
            Thread.CurrentThread.CurrentUICulture = New CultureInfo("de-DE")
            Dim export As New AcScriptObjects_ExcelExport()
            Assert.Equal("Export Block-Attribute nach Excel", export.AcScriptItemName_DISPLAY)
            Assert.Equal("Block-Attribute: " & vbCrLf & "Export Blöcke-Attribute nach Excel", export.AcScriptItemDescription)
            Assert.Equal("Excel-Daten: als Blöcke einfügen", New AcScriptObjects_CADBLOCK_ImportFromExcel().AcScriptItemName_DISPLAY)

            Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
            ' The same export instance now answers in English, so the texts are looked up on each
            ' access rather than fixed at construction.
            Assert.Equal("Export block-attributes to Excel", export.AcScriptItemName_DISPLAY)
            Assert.Equal("Block attributes: " & vbCrLf & "Export blocks-attributes to Excel", export.AcScriptItemDescription)
            Assert.Equal("Blocks", New AcScriptObjects_CADBLOCK_ImportFromExcel2().AcScriptItemGroupName)
        Finally
            Thread.CurrentThread.CurrentUICulture = saved
        End Try
    End Sub

End Class
