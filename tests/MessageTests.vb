Imports System.Windows.Forms
Imports Xunit

Public Class MessageTests

    <Fact>
    Public Sub AMissingWorkbookAsksToRetryAndCancelLoadsNothing()
        ' The test relies on the copied folder having no workbook of this name, so the conversion
        ' cannot open the one the setting names.
        Dim sDir As String = sNewFolder("eProcessGeneralSprValues=Missing.xlsx")
        ' The first box is answered Retry and the second Cancel, so the two equal captions show
        ' that Retry raised the same error again and Cancel then ended the run.
        Using answerer As New clsDialogAnswerer(DialogResult.Retry, DialogResult.Cancel)
            objMainFor(sDir).PerformConversion()
            Assert.Equal({"Configuration Error", "Configuration Error"}, answerer.Captions)
        End Using
        ' Once the run is cancelled, no Example.xml may be written into the folder.
        Assert.False(IO.File.Exists(IO.Path.Combine(sDir, "Example.xml")))
    End Sub

    <Fact>
    Public Sub ASystemThatIsNotUpAsksToRetryAndCancelLoadsNothing()
        Dim sDir As String = sNewFolder("eIcarusSystem=Estimator")
        ' sNewFolder pointed this variable at sDir; this overrides it with a subfolder that is
        ' never created.
        Environment.SetEnvironmentVariable("ICARUS_PROJECT_DIR", IO.Path.Combine(sDir, "NotThere"))
        Using answerer As New clsDialogAnswerer(DialogResult.Retry, DialogResult.Cancel)
            objMainFor(sDir).PerformConversion()
            Assert.Equal({"Initialize Error", "Initialize Error"}, answerer.Captions)
        End Using
    End Sub

    ''' <summary>
    ''' A heading row without AreaName, a blank heading row, a worksheet name that is not there,
    ''' a blank static component cell and a first data row without a component type.
    ''' </summary>
    <Theory>
    <InlineData("eFirstRow=2")>
    <InlineData("eFirstRow=20")>
    <InlineData("eSprSheetName=Nope")>
    <InlineData("eUseStaticCompName=True", "eStaticCompName=$J$1")>
    <InlineData("eEquipmentTypeName=5")>
    Public Sub ASheetThatCannotBeReadIsReportedAndNothingIsLoaded(ParamArray sSettings() As String)
        ' The InlineData values pass straight through as the "key=value" lines that replace
        ' entries in the copied configuration.
        Dim sDir As String = sNewFolder(sSettings)
        ' There is only one OK answer, so each bad setting must raise exactly one box.
        Using answerer As New clsDialogAnswerer(DialogResult.OK)
            objMainFor(sDir).PerformConversion()
            Assert.Equal({"Spreadsheet Error"}, answerer.Captions)
        End Using
        ' Neither the dump nor the example output may be written, which shows the failure stops
        ' the run before any output file.
        Assert.False(IO.File.Exists(IO.Path.Combine(sDir, "ExcelDump.xml")))
        Assert.False(IO.File.Exists(IO.Path.Combine(sDir, "Example.xml")))
    End Sub

    <Fact>
    Public Sub AMissingXmlFileIsReported()
        Dim sDir As String = sNewFolder()
        Using answerer As New clsDialogAnswerer(DialogResult.OK)
            ' The path is built but never created, so the load starts from a file that is not
            ' there.
            objMainFor(sDir).LoadXMLFileToIcarus(IO.Path.Combine(sDir, "Missing.xml"))
            Assert.Equal({"File Not Found"}, answerer.Captions)
        End Using
    End Sub

    <Fact>
    Public Sub AnXmlDocumentWithoutTheRootIsLoggedAndNotLoaded()
        Dim sDir As String = sNewFolder()
        Dim doc As New Xml.XmlDocument
        doc.LoadXml("<Other/>")
        ' Setting this puts SP3Derr.log in sDir, where the assertion below reads it.
        gsFolderContainingSheets = sDir
        objMainFor(sDir).LoadXMLDocToIcarus(doc)
        ' The load stops before the log is offered and released, so the next test starts a new one.
        gsFolderContainingSheets = Nothing
        gLogFile = Nothing
        ' A document whose root is not <IcarusInputData> is reported only in the log, with no
        ' message box.
        Assert.Contains("<IcarusInputData> is not present", IO.File.ReadAllText(IO.Path.Combine(sDir, "SP3Derr.log")))
        Assert.False(IO.File.Exists(IO.Path.Combine(sDir, "Example.xml")))
    End Sub

    <Fact>
    Public Sub AfterACommandTheLogIsWrittenBesideTheAssembly()
        Dim sDir As String = sNewFolder()
        Dim objMain As SP3DIBack.clsMain200 = objMainFor(sDir)
        ' The initialize command must finish without opening a message box.
        RunWithoutQuestions(Sub() objMain.Command_Initialize(Nothing))
        Dim doc As New Xml.XmlDocument
        doc.LoadXml("<Other/>")
        ' gsFolderContainingSheets is left unset, since the earlier test resets it to Nothing, so
        ' the log is expected in the assembly's folder rather than sDir.
        objMain.LoadXMLDocToIcarus(doc)
        ' The log is released so the next test starts a new one, as in the test above.
        gLogFile = Nothing
        Dim sLog As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SP3Derr.log")
        Try
            Assert.Contains("<IcarusInputData> is not present", IO.File.ReadAllText(sLog))
        Finally
            ' The log shared beside the assembly is deleted even when the assertion fails, so
            ' later runs cannot pass on an old message.
            IO.File.Delete(sLog)
        End Try
    End Sub

End Class
