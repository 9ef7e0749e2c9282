Imports BririNo.SP3DIBack
Imports Xunit

Public Class ConvertTests

    <Fact>
    Public Sub ConvertWritesTheDumpAndLoadsTheProject()
        Dim sDir As String = sNewFolder()
        Dim objMain As New clsMain200
        objMain.SetIniFileDir(sDir)
        objMain.Command_Initialize(Nothing)

        Dim dump = LoadXml(IO.Path.Combine(sDir, "ExcelDump.xml"))
        Assert.Equal("2.5", dump.SelectSingleNode("//Area[@Name='Area1']/EquipmentType[@Name='DVT CYL']/Equipment[@CpItemDescription='V-101']/CpDiameter").InnerText)
        Dim project = LoadXml(IO.Path.Combine(sDir, "Example.xml"))
        Dim equipment = project.SelectSingleNode("/Project/Object[@Name='Area1']/Object[@Class='icClassProjectComponent'][@Name='V-101'][@SubType='DVT CYL']")
        Assert.Equal("2.5", equipment.SelectSingleNode("Slot[@Name='CpDiameter'][@Units='M']/@Value").Value)
    End Sub

End Class
