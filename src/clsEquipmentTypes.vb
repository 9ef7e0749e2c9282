' Keeps equipment types in a Collection keyed by name, so Add returns one shared clsEquipmentType
' per name.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Collection
Friend Class clsEquipmentTypes
    Private mCol As Collection


    Private Sub Class_Initialize_Renamed()
        mCol = New Collection
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Public Function Add(ByVal sEquipmentType As String) As clsEquipmentType
        Dim newCol As New clsEquipmentType
        newCol.sName = sEquipmentType
        ' A duplicate key makes Collection.Add raise an error; the handler returns the stored
        ' entry instead.
        On Error GoTo L0
        mCol.Add(newCol, sEquipmentType)
        Add = newCol
        Exit Function

L0:
        Add = mCol.Item(sEquipmentType)
    End Function

End Class
