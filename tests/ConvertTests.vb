Imports System.Xml
Imports Xunit

Public Class ConvertTests

    Private Shared Function sConvert(ByVal sDir As String) As String
        ' Runs a whole conversion and load through Command_Initialize, as modExample does without
        ' /xml; the result is read back from Example.xml in sDir.
        RunWithoutQuestions(Sub() objMainFor(sDir).Command_Initialize(Nothing))
        Return IO.Path.Combine(sDir, "Example.xml")
    End Function

    <Fact>
    Public Sub ConvertWritesTheDumpAndLoadsTheProject()
        Dim sDir As String = sNewFolder()
        Dim project As XmlDocument = LoadXml(sConvert(sDir))

        Dim dump As XmlDocument = LoadXml(IO.Path.Combine(sDir, "ExcelDump.xml"))
        Assert.Equal("2.5", dump.SelectSingleNode("//Area[@Name='Area1']/EquipmentType[@Name='DVT CYL']/Equipment[@CpItemDescription='V-101']/CpDiameter").InnerText)
        ' The stub ICAPICOM writes each object's class as the enum member name and its equipment
        ' type as SubType, which is what this path matches on.
        Dim equipment As XmlNode = project.SelectSingleNode("/Project/Object[@Name='Area1']/Object[@Class='icClassProjectComponent'][@Name='V-101'][@SubType='DVT CYL']")
        ' Units come from ValueWithConversion in the stub, so M here shows the loader passed the
        ' units of the dump's CpDiameter through.
        Assert.Equal("2.5", equipment.SelectSingleNode("Slot[@Name='CpDiameter'][@Units='M']/@Value").Value)
    End Sub

    <Fact>
    Public Sub ARerunOpensWhatTheFirstRunMade()
        Dim sDir As String = sNewFolder()
        sConvert(sDir)
        Dim sIni As String = IO.Path.Combine(sDir, "SP3DIConfig.ini")
        ' Remaps the cell value CS in the INI, so the second run must write a different Material
        ' to the same object.
        IO.File.WriteAllText(sIni, IO.File.ReadAllText(sIni).Replace("CS=A 515", "CS=A 516"))
        Dim project As XmlDocument = LoadXml(sConvert(sDir))

        ' Two top-level objects after both runs shows the rerun added none and reopened what the
        ' first run created.
        Assert.Equal(2, project.SelectNodes("/Project/Object").Count)
        Dim equipment As XmlNodeList = project.SelectNodes("//Object[@Name='V-101']")
        Assert.Equal(1, equipment.Count)
        ' One V-101 holding the new value shows the existing equipment object was reopened and its
        ' slot overwritten.
        Assert.Equal("A 516", equipment(0).SelectSingleNode("Slot[@Name='Material']/@Value").Value)
    End Sub

    <Fact>
    Public Sub ASecondConversionThroughTheSameObjectWritesTheSameDump()
        Dim sDir As String = sNewFolder()
        Dim objMain As SP3DIBack.clsMain200 = objMainFor(sDir)
        Dim sDump As String = IO.Path.Combine(sDir, "ExcelDump.xml")
        RunWithoutQuestions(Sub() objMain.PerformConversion())
        Dim sFirst As String = IO.File.ReadAllText(sDump)
        IO.File.Delete(sDump)
        RunWithoutQuestions(Sub() objMain.PerformConversion())
        ' Equal text shows that whatever objMain keeps from the first conversion does not change
        ' the second one's output.
        Assert.Equal(sFirst, IO.File.ReadAllText(sDump))
    End Sub

    ''' <summary>
    ''' A set bulk class gets an entry for each item number; an unknown bulk type is only logged.
    ''' </summary>
    <Fact>
    Public Sub LoadXmlFileLoadsTheProject()
        Dim sDir As String = sNewFolder()
        Dim sFile As String = IO.Path.Combine(sDir, "In.xml")
        IO.File.WriteAllText(sFile, "<IcarusInputData><Area Name=""A9""><EquipmentType Name=""DVT CYL""><Equipment CpItemDescription=""V-9"">" &
                             "<CpDiameter Units=""M"" AttributeType=""Value"">4</CpDiameter>" &
                             "<InstallationBulkType Name=""icClassInstallBulkSetAddition""><InstallationBulkItemNumber Name=""1""/><InstallationBulkItemNumber Name=""2""/></InstallationBulkType>" &
                             "<InstallationBulkType Name=""icClassNoSuchBulk""><InstallationBulkItemNumber Name=""1""/></InstallationBulkType>" &
                             "</Equipment></EquipmentType></Area></IcarusInputData>")
        ' A shared module field, so it is put back to Nothing below for the tests that follow.
        gsFolderContainingSheets = sDir
        Using answerer As New clsDialogAnswerer(Windows.Forms.DialogResult.No)
            objMainFor(sDir).LoadXMLFileToIcarus(sFile)
            ' Exactly one dialog is shown during the load, and it is answered No.
            Assert.Single(answerer.Captions)
        End Using
        gsFolderContainingSheets = Nothing

        Dim equipment As XmlNode = LoadXml(IO.Path.Combine(sDir, "Example.xml")).SelectSingleNode("/Project/Object[@Name='A9']/Object[@Name='V-9']")
        Assert.Equal("4", equipment.SelectSingleNode("Slot[@Name='CpDiameter'][@Units='M']/@Value").Value)
        ' Only the known bulk class becomes an object under the equipment; icClassNoSuchBulk gets
        ' none and goes to the log checked below.
        Assert.Equal({"icClassInstallBulkSetAddition"}, equipment.SelectNodes("Object/@Class").Cast(Of XmlNode).Select(Function(n) n.Value))
        ' Each InstallationBulkItemNumber becomes one Entry of the set object, in input order.
        Assert.Equal({"1", "2"}, equipment.SelectNodes("Object/Entry/@Name").Cast(Of XmlNode).Select(Function(n) n.Value))
        Assert.Contains("""icClassNoSuchBulk"" However this is not a valid bulk enum", IO.File.ReadAllText(IO.Path.Combine(sDir, "SP3Derr.log")))
    End Sub

End Class

''' <summary>
''' The rules that the conversion rests on, read from one conversion of the test workbooks.
''' </summary>
Public Class DumpTests
    Implements IClassFixture(Of DumpTests.Dump)

    ''' <summary>
    ''' xUnit builds one Dump for the whole class and hands it to each test, so the conversion runs
    ''' once and no test may change Doc.
    ''' </summary>
    Public Class Dump
        Public ReadOnly Doc As XmlDocument

        Public Sub New()
            Dim sDir As String = sNewFolder()
            RunWithoutQuestions(Sub() objMainFor(sDir).PerformConversion())
            Doc = LoadXml(IO.Path.Combine(sDir, "ExcelDump.xml"))
        End Sub
    End Class

    Private ReadOnly mDoc As XmlDocument

    Public Sub New(ByVal fixture As Dump)
        mDoc = fixture.Doc
    End Sub

    Private Function Equipment(ByVal sArea As String, ByVal sType As String, ByVal sDescription As String) As XmlNode
        Return mDoc.SelectSingleNode("/IcarusInputData/Area[@Name='" & sArea & "']/EquipmentType[@Name='" & sType & "']/Equipment[@CpItemDescription='" & sDescription & "']")
    End Function

    <Fact>
    Public Sub HeadingsDropIgnoredColumnsAndRenameOthers()
        Dim node As XmlNode = Equipment("Area1", "DVT CYL", "V-101")
        ' The Notes column leaves no element anywhere, and the Diameter heading appears only under
        ' its converted name CpDiameter.
        Assert.Null(mDoc.SelectSingleNode("//Notes"))
        Assert.Null(node.SelectSingleNode("Diameter"))
        Dim diameter As XmlNode = node.SelectSingleNode("CpDiameter")
        ' The renamed element carries its AttributeName, Units and AttributeType as attributes;
        ' Material below is typed Text.
        Assert.Equal({"Vessel diameter", "M", "Value"}, {sGetAttributeValue(diameter, "AttributeName"), sGetAttributeValue(diameter, "Units"), sGetAttributeValue(diameter, "AttributeType")})
        Assert.Equal("Text", sGetAttributeValue(node.SelectSingleNode("Material"), "AttributeType"))
        ' The description is held in the CpItemDescription attribute, so no Description child is
        ' written.
        Assert.Null(node.SelectSingleNode("Description"))
    End Sub

    <Fact>
    Public Sub BlankCellsInheritTheAreaTypeAndDescription()
        ' Three Equipment elements in all: V-101, E-201 and V-301, which the other tests look up.
        Assert.Equal(3, mDoc.SelectNodes("//Equipment").Count)
        Assert.Equal("1.2", Equipment("Area1", "DHE TEMA", "E-201").SelectSingleNode("CpDiameter").InnerText)
        Assert.NotNull(Equipment("Area1", "DVT CYL", "V-101").SelectSingleNode("InstallationBulkType"))
    End Sub

    <Fact>
    Public Sub EnumMappingConvertsMappedValuesOnly()
        Assert.Equal("A 515", Equipment("Area1", "DVT CYL", "V-101").SelectSingleNode("Material").InnerText)
        ' XX has no entry in the heading's enum mapping, so it passes through unchanged.
        Assert.Equal("XX", Equipment("Area2", "DVT CYL", "V-301").SelectSingleNode("Material").InnerText)
    End Sub

    <Fact>
    Public Sub EachAreaGetsTheConfiguredAttributesOnce()
        Assert.Equal(2, mDoc.SelectNodes("/IcarusInputData/Area").Count)
        Dim attributes As XmlNode = mDoc.SelectSingleNode("/IcarusInputData/Area[@Name='Area2']/AreaAttributes")
        ' InnerXml is compared whole, so element order, attribute order and the absent Units on
        ' ArAreaType all count.
        Assert.Equal("<ArAreaLength Units=""M"" AttributeType=""Value"">100</ArAreaLength><ArAreaType AttributeType=""Text"">OPEN</ArAreaType>", attributes.InnerXml)
    End Sub

    ''' <summary>
    ''' A blank item number keeps the one above, and a later attribute row leaves the items alone.
    ''' </summary>
    <Fact>
    Public Sub ABulkRowBecomesAnItemWithItsAttributes()
        Dim item As XmlNode = Equipment("Area1", "DVT CYL", "V-101").SelectSingleNode("InstallationBulkType[@Name='icClassInstallBulkPaint']/InstallationBulkItemNumber[@Name='1']")
        ' The bulk row's 0.5 lands in the item while the equipment's own CpDiameter stays 2.5, so
        ' bulk values do not overwrite the parent's.
        Assert.Equal("0.5", item.SelectSingleNode("CpDiameter").InnerText)
        Assert.Equal("2.5", Equipment("Area1", "DVT CYL", "V-101").SelectSingleNode("CpDiameter").InnerText)
        Assert.Equal("0.7", Equipment("Area1", "DVT CYL", "V-101").SelectSingleNode("InstallationBulkType[@Name='icClassInstallBulkInsulation']/InstallationBulkItemNumber[@Name='1']/CpDiameter").InnerText)
        Dim node As XmlNode = Equipment("Area2", "DVT CYL", "V-301")
        Assert.Equal({"4", "3"}, {"CpDiameter", "InstallationBulkType/InstallationBulkItemNumber/CpDiameter"}.Select(Function(s) node.SelectSingleNode(s).InnerText))
    End Sub

    <Fact>
    Public Sub ARepeatedValveStartsANewNumberedPipeItem()
        Dim node As XmlNode = Equipment("Area1", "DVT CYL", "V-101")
        ' Gate and Globe take numbers 1 and 2 in order of first appearance, as clsValveTypes hands
        ' them out.
        Assert.Equal({"Gate", "2", "Globe", "1"}, {"CpValveFittings1Type", "CpValveFittings1Quantity", "CpValveFittings2Type", "CpValveFittings2Quantity"}.Select(Function(s) node.SelectSingleNode(s).InnerText))
        Dim item As XmlNode = node.SelectSingleNode("InstallationBulkType[@Name='icClassInstallBulkSetPipeItem']/InstallationBulkItemNumber[@Name='1']")
        ' A repeated Gate starts a pipe-item entry whose numbering begins again at 1, since
        ' clsValveTypes clears its group for a new bulk item.
        Assert.Equal({"Gate", "3"}, {"CpValveFittings1Type", "CpValveFittings1Quantity"}.Select(Function(s) item.SelectSingleNode(s).InnerText))
        Assert.Null(item.SelectSingleNode("CpValveFittings2Type"))
    End Sub

End Class
