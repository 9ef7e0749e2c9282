Option Strict Off
Option Explicit On
''' <summary>
''' One plant area: its &lt;Area&gt; element and the equipment types under it.
''' </summary>
Friend Class clsArea

    Public sName As String
    'the Area XML section
    Public objItemSection As System.Xml.XmlNode
    Private mEquipmentTypes As New clsEquipmentTypes

    ''' <summary>
    ''' A repeated type name returns the existing type. A new type gets its own
    ''' &lt;EquipmentType Name="…"/&gt; element under the Area element.
    ''' </summary>
    Public Function Add(ByVal sEquipmentType As String) As clsEquipmentType
        Add = mEquipmentTypes.Add(sEquipmentType)
        If Add.objItemSection Is Nothing Then
            Add.objItemSection = objItemSection.AppendChild(gobjXMLDoc.CreateElement("EquipmentType"))
            AddAttribute(Add.objItemSection, "Name", sEquipmentType)
        End If
    End Function

End Class
