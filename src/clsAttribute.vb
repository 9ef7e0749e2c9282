' Holds one attribute's name and limits, and checks values for it against the owning component's
' attribute definition. The first call to either bIsValueInEnumRange or bIsValueInRange looks the
' attribute up through bPreRangeCheck and caches the outcome in mFoundMinMax. Later calls on the
' same instance reuse the stored scroll options or limits without another lookup. Valid options
' are kept in a growable array that sAddEnum fills and bIsEnumValid searches.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Collection
Imports VB = Microsoft.VisualBasic


Friend Class clsAttribute

    Public sAttName As String 'Attribute name
    Public sUnits As String
    Public dMax As Double
    Public dMin As Double
    Public AttributeType As eAttributeType

    Private mValidEnums() As String
    Private miUbound As Integer
    Private miNoEnums As Integer

    ''' <summary>
    ''' Shared by both check methods: eNo means no lookup has happened yet, and any other value
    ''' makes both methods skip the lookup on this instance.
    ''' </summary>
    Private mFoundMinMax As eFoundMinMax

    Private Sub Class_Initialize_Renamed()
        ' -1 marks an empty array, so the first sAddEnum grows it to 50 slots (indices 0 to 49).
        miUbound = -1
        miNoEnums = -1
        mFoundMinMax = eFoundMinMax.eNo
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Case-insensitive linear search over indices 0 to miNoEnums; returns False when nothing is
    ''' stored or nothing matches, e.g. with "Yes" stored, "yes" passes.
    ''' </summary>
    Private Function bIsEnumValid(ByRef sEnum As String) As Boolean
        Dim i As Integer
        If miNoEnums = -1 Then
            bIsEnumValid = False
        Else
            For i = 0 To miNoEnums
                If StrComp(mValidEnums(i), sEnum, CompareMethod.Text) = 0 Then
                    bIsEnumValid = True
                    Exit For
                End If
            Next i
        End If
    End Function
    ''' <summary>
    ''' Duplicates are skipped, compared without case. The array grows by 50 only when the next
    ''' index passes miUbound, so the 51st distinct option resizes it to 100 slots.
    ''' </summary>
    Private Sub sAddEnum(ByRef sEnum As String)
        If Not bIsEnumValid(sEnum) Then
            miNoEnums = miNoEnums + 1
            If miNoEnums > miUbound Then
                miUbound = miUbound + 50
                ReDim Preserve mValidEnums(miUbound)
            End If
            mValidEnums(miNoEnums) = sEnum
        End If
    End Sub

    'Component - the aspen part for which we are checking if 
    'Attribute - the name attribute which we are interested in
    Private Function bPreRangeCheck(ByRef Component As AspenTech.Interop.AspenIcarus.ICAPICOM.ICObject, ByRef icAttributes As AspenTech.Interop.AspenIcarus.ICAPICOM.[As], ByRef icAttrib As AspenTech.Interop.AspenIcarus.ICAPICOM.A) As Boolean

        Dim bFound As Boolean

        bFound = False
        ' icAttributes and icAttrib are ByRef outputs; icAttrib is assigned only on a match, so
        ' callers must check the return value first. The first case-insensitive name match wins.
        icAttributes = Component.[As]

        If Not icAttributes Is Nothing Then
            For Each icCandidate As AspenTech.Interop.AspenIcarus.ICAPICOM.A In icAttributes
                If StrComp(icCandidate.Name, sAttName, CompareMethod.Text) = 0 Then
                    icAttrib = icCandidate
                    bFound = True
                    Exit For
                End If
            Next icCandidate
        End If

        bPreRangeCheck = bFound

    End Function


    Public Function bIsValueInEnumRange(ByRef Component As AspenTech.Interop.AspenIcarus.ICAPICOM.ICObject, ByVal sValue As String, ByRef sMessage As String)

        Dim icAttributes As AspenTech.Interop.AspenIcarus.ICAPICOM.[As] = Nothing
        Dim icAttrib As AspenTech.Interop.AspenIcarus.ICAPICOM.A = Nothing
        Dim icSOs As AspenTech.Interop.AspenIcarus.ICAPICOM.SOs
        Dim icSO As AspenTech.Interop.AspenIcarus.ICAPICOM.SO
        Dim icSubSO As AspenTech.Interop.AspenIcarus.ICAPICOM.SO
        Dim bEnumOK As Boolean
        Dim sEnum As String
        Dim sComponentName As String

        ' Set to eUnableTo up front, so an attribute that is missing or has no scroll options is
        ' never checked on later calls and always passes.
        If (mFoundMinMax = eFoundMinMax.eNo) Then
            mFoundMinMax = eFoundMinMax.eUnableTo
            'assume that it is a text attribute with enumeration
            AttributeType = eAttributeType.eText

            bEnumOK = bPreRangeCheck(Component, icAttributes, icAttrib)
            If bEnumOK Then
                If icAttrib.HasScrollOptions = 0 Then
                    bEnumOK = False
                End If
            End If

            If Not bEnumOK Then
                bIsValueInEnumRange = True
                Exit Function
            Else
                icSOs = icAttrib.SOs
                For Each icSO In icSOs
                    ' For an option with a sub-scroll only its sub-entries are collected, not its
                    ' own entry; entries that are blank after trimming are ignored.
                    If icSO.HasSubScroll Then
                        For Each icSubSO In icSO.SubScroll
                            sEnum = VB.Trim(icSubSO.Entry)
                            If sEnum <> "" Then
                                sAddEnum(sEnum)
                            End If
                        Next icSubSO
                    Else
                        sEnum = VB.Trim(icSO.Entry)
                        If sEnum <> "" Then
                            sAddEnum(sEnum)
                        End If
                    End If
                Next icSO
            End If
            ' Reached whenever options were read, even if all were blank; the list is then empty
            ' and every value fails the check below.
            mFoundMinMax = eFoundMinMax.eHasEnumeration
        End If

        If mFoundMinMax = eFoundMinMax.eHasEnumeration Then
            If Not bIsEnumValid(sValue) Then
                bIsValueInEnumRange = False
                sComponentName = Component.Name
                ' Example: component P1, attribute TYPE and value ABC give "Component P1 Attribute
                ' TYPE=ABC This is NOT a valid scroll option."
                sMessage = sGetNiceComponentAttNdValue(sComponentName, sAttName, sValue)
                sMessage = sMessage & " This is NOT a valid scroll option."
                Exit Function
            End If
        End If


        bIsValueInEnumRange = True


    End Function


    Private Function sGetNiceComponentAttNdValue(ByRef sComponent As String, ByRef sAtt As String, ByRef sValue As String) As String
        sGetNiceComponentAttNdValue = "Component " & sComponent & " Attribute " & sAtt & "=" & sValue
    End Function


    ''' <summary>
    ''' Only the first call looks up the limits. Returns False, with sMessage set, when dValue is
    ''' below a found minimum or above a found maximum.
    ''' </summary>
    Public Function bIsValueInRange(ByRef Equip As AspenTech.Interop.AspenIcarus.ICAPICOM.ICObject, ByRef sMessage As String, ByRef dValue As Double) As Boolean

        Dim icAttributes As AspenTech.Interop.AspenIcarus.ICAPICOM.[As] = Nothing
        Dim icAttrib As AspenTech.Interop.AspenIcarus.ICAPICOM.A = Nothing
        Dim bMinMaxOK As Boolean

        'only worry about it if it has max/min
        'This is ok to examine per unit name, as the units are maintained across expanded and non-expanded units which have the same type - attribute names are not


        If mFoundMinMax = eFoundMinMax.eNo Then
            ' Set before the lookup, so a missing attribute is never looked up again and later
            ' calls return True.
            mFoundMinMax = eFoundMinMax.eUnableTo
            AttributeType = eAttributeType.eNotText
            bMinMaxOK = bPreRangeCheck(Equip, icAttributes, icAttrib)
            If Not bMinMaxOK Then
                bIsValueInRange = True
                Exit Function
            End If

            If icAttrib.Mi <> "" Then
                ' Adds flag 2 when a minimum text exists and 4 when a maximum does; the checks
                ' below test only these bits.
                mFoundMinMax = mFoundMinMax + 2
                ' Val reads the leading number, so "12.5 m" gives 12.5 and text with no leading
                ' number gives 0.
                dMin = VB.Val(icAttrib.Mi)

            End If

            If icAttrib.Ma <> "" Then
                mFoundMinMax = mFoundMinMax + 4
                dMax = VB.Val(icAttrib.Ma)
            End If
        End If

        On Error GoTo 0
        ' The minimum is tested first and the comparisons are strict, so a value equal to a limit
        ' passes. Example: limits 0 and 100 with dValue 150 fails the second test.
        If (mFoundMinMax And 2) <> 0 And dValue < dMin Then
            sMessage = sGetNiceComponentAttNdValue(Equip.Name, sAttName, CStr(dValue)) & " This is below the minimum of " & dMin & "."
            Return False
        End If
        If (mFoundMinMax And 4) <> 0 And dValue > dMax Then
            sMessage = sGetNiceComponentAttNdValue(Equip.Name, sAttName, CStr(dValue)) & " This is above the maximum of " & dMax & "."
            Return False
        End If
        bIsValueInRange = True
    End Function

End Class
