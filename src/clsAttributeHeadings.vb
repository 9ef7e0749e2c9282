' Plain data record for one attribute column: display and internal names, units, type, offset and
' mapping flags.
Option Strict Off
Option Explicit On
Friend Class clsAttributeHeadings
    Public sName As String
    Public sInternalName As String
    Public sUnits As String
    Public AttributeType As eAttributeType
    Public iOffsetToAttribute As Integer
    Public bAttributeHasEnumMapping As Boolean
    Public sSPAttributeName As String
    Public SpecialAttributeType As eSpecialAttributeType
End Class
