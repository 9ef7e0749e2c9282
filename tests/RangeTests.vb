Imports AspenTech.Interop.AspenIcarus.ICAPICOM
Imports Xunit

Public Class RangeTests

    ''' <summary>
    ''' A component in a new project whose Attributes.xml defines limits and scroll options.
    ''' </summary>
    Private Shared Function objComponent() As ICObject
        ' sNewFolder also points ICARUS_PROJECT_DIR at this folder, so the project opened below
        ' finds the Attributes.xml written here.
        Dim sDir As String = sNewFolder()
        ' CpDiameter has limits from 0.5 to 4, CpLength has neither limits nor options, and
        ' Material offers CS and SS, with 304 nested under SS.
        IO.File.WriteAllText(IO.Path.Combine(sDir, "Attributes.xml"), "<Attributes><A Name=""CpDiameter"" Mi=""0.5"" Ma=""4""/><A Name=""CpLength""/>" &
                             "<A Name=""Material""><SO Entry=""CS""/><SO Entry=""SS""><SO Entry=""304""/></SO></A></Attributes>")
        Dim project As New Project
        project.Open(New AspenTech.Interop.AspenIcarus.ICAPICOM.System, "Range", "")
        objComponent = New ICObject
        ' The name V-1 is the one that appears in the messages checked below.
        objComponent.Create("V-1", icObjectClassType.icClassProjectArea, project)
    End Function

    <Fact>
    Public Sub AValueOutsideTheDefinedLimitsIsReported()
        Dim equipment As ICObject = objComponent()
        Dim diameter As New clsAttribute With {.sAttName = "CpDiameter"}
        Dim sMessage As String = ""

        ' 0.1 is under the minimum of 0.5, so the call returns False and fills sMessage.
        Assert.False(diameter.bIsValueInRange(equipment, sMessage, 0.1))
        Assert.Equal("Component V-1 Attribute CpDiameter=0.1 This is below the minimum of 0.5.", sMessage)
        ' 2 lies between 0.5 and 4, and sMessage is not checked after a value that passes.
        Assert.True(diameter.bIsValueInRange(equipment, sMessage, 2))
        Assert.False(diameter.bIsValueInRange(equipment, sMessage, 5))
        Assert.Equal("Component V-1 Attribute CpDiameter=5 This is above the maximum of 4.", sMessage)
        ' CpLength has no Mi or Ma, so even 1000000 is accepted.
        Assert.True(New clsAttribute With {.sAttName = "CpLength"}.bIsValueInRange(equipment, sMessage, 1000000))
    End Sub

    <Fact>
    Public Sub AValueThatIsNotAScrollOptionIsReported()
        Dim equipment As ICObject = objComponent()
        Dim material As New clsAttribute With {.sAttName = "Material"}
        Dim sMessage As String = ""

        ' XX is not the Entry of any SO under Material.
        Assert.False(material.bIsValueInEnumRange(equipment, "XX", sMessage))
        Assert.Equal("Component V-1 Attribute Material=XX This is NOT a valid scroll option.", sMessage)
        ' 304 is accepted although it is nested under SS, so nested options count as valid.
        Assert.True(material.bIsValueInEnumRange(equipment, "304", sMessage))
        ' An attribute with no scroll options accepts any text.
        Assert.True(New clsAttribute With {.sAttName = "CpLength"}.bIsValueInEnumRange(equipment, "Any", sMessage))
    End Sub

End Class
