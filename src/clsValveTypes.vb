Option Strict Off
Option Explicit On
''' <summary>
''' Numbers the valves of one group (one pipe-item bulk entry), so that the template names
''' CpValveFittingsXType and CpValveFittingsXQuantity become CpValveFittings1Type, 2, ... Names
''' compare without case.
''' </summary>
Friend Class clsValveTypes

    Private mValves As New Collection

    ''' <summary>
    ''' A valve new to the group takes the next number. bWasFoundAlready is set when the valve
    ''' already holds a number in the group.
    ''' </summary>
    Public Function sGetValveTypeName(ByVal sValve As String, ByVal sEquipment As String, ByRef bWasFoundAlready As Boolean) As String
        bWasFoundAlready = mValves.Contains(sValve)
        If Not bWasFoundAlready Then mValves.Add(mValves.Count + 1, sValve)
        Return "CpValveFittings" & mValves(sValve) & "Type"
    End Function

    Public Function sGetValveQuantityName(ByVal sValve As String, ByVal sEquipment As String) As String
        If Not mValves.Contains(sValve) Then Return ""
        Return "CpValveFittings" & mValves(sValve) & "Quantity"
    End Function

    ''' <summary>
    ''' Starts a new group, for a new bulk item.
    ''' </summary>
    Public Sub ClearValues()
        mValves.Clear()
    End Sub

    ''' <summary>
    ''' Ends the group when the equipment name changes.
    ''' </summary>
    Public Sub ConvertUsedValves()
        ClearValues()
    End Sub

End Class
