Imports AspenTech.Interop.AspenIcarus.ICAPICOM
Imports Xunit

Public Class RangeTests

    <Fact>
    Public Sub AValueOutsideTheDefinedLimitsIsReported()
        Dim sDir As String = sNewFolder()
        IO.File.WriteAllText(IO.Path.Combine(sDir, "Attributes.xml"), "<Attributes><A Name=""CpDiameter"" Mi=""0.5"" Ma=""4""/><A Name=""CpLength""/></Attributes>")
        Dim project As New Project
        project.Open(New AspenTech.Interop.AspenIcarus.ICAPICOM.System, "Range", "")
        Dim equipment As New ICObject
        equipment.Create("V-1", icObjectClassType.icClassProjectArea, project)
        Dim diameter As New clsAttribute With {.sAttName = "CpDiameter"}
        Dim sMessage As String = ""

        Assert.False(diameter.bIsValueInRange(equipment, sMessage, 0.1))
        Assert.Equal("Component V-1 Attribute CpDiameter=0.1 This is below the minimum of 0.5.", sMessage)
        Assert.True(diameter.bIsValueInRange(equipment, sMessage, 2))
        Assert.False(diameter.bIsValueInRange(equipment, sMessage, 5))
        Assert.Equal("Component V-1 Attribute CpDiameter=5 This is above the maximum of 4.", sMessage)
        Assert.True(New clsAttribute With {.sAttName = "CpLength"}.bIsValueInRange(equipment, sMessage, 1000000))
    End Sub

End Class
