Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Collection
''' <summary>
''' Attributes are keyed by name, so each name is held once per type.
''' </summary>
Friend Class clsEquipmentType

    'Maintain a list of clsAttribute objects representing all of the possible
    'Attributes associated with a given equipment type
    Public sName As String
    Private mCol As Collection

    'the equipment type XML section
    Public objItemSection As System.Xml.XmlNode

    Private Sub Class_Initialize_Renamed()
        mCol = New Collection
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        mCol = Nothing
    End Sub

    ''' <summary>
    ''' Keys in a Visual Basic Collection ignore case. On a duplicate key the new object is
    ''' discarded and the existing one returned.
    ''' </summary>
    Public Function Add(ByVal sAttributeName As String) As clsAttribute
        Dim newCol As New clsAttribute
        
        newCol.sAttName = sAttributeName
        On Error GoTo L0
        mCol.Add(newCol, sAttributeName)
        Add = newCol
        Exit Function

L0:
        Add = mCol.Item(sAttributeName)
    End Function


End Class
