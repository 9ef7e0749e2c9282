' Turns the rows of an Excel sheet into XML under gElementNode, nested as Area, then component
' type, then Equipment elements keyed by item description, with optional InstallationBulkType and
' InstallationBulkItemNumber children. ProcessSheet drives the work. GetHeadingInfoFromSheet first
' scans the heading row, finding the four fixed columns in mAreaIndexes and describing each
' remaining non-blank, non-ignored column in mAttributeHeadings. The row loop then reads each data
' row against those two tables. Add keeps one clsArea per area name in mCol, so a repeated area
' name reuses the same object and XML element. AddAttributesToNode writes a row's cells as child
' elements and keeps static valve-fitting state between calls, so rows must be fed in sheet order.
Option Strict Off
Option Explicit On
Imports Microsoft.Office.Interop
Imports System.Xml
Friend Class clsAreas
	'This class contains Areas of a Plant

    Const iIncrementSize As Integer = 50

    ''' <summary>
    ''' Holds the four fixed columns in eIndexes order; each entry pairs a header text with the
    ''' column offset where it was found, or miUnknownIndex until a heading cell matches it.
    ''' </summary>
    Private mAreaIndexes() As tAreaType
    ''' <summary>
    ''' One entry per attribute column, in left-to-right sheet order, filled by
    ''' GetHeadingInfoFromSheet; valid indexes run from 0 to miMaxHeadings.
    ''' </summary>
    Private mAttributeHeadings() As clsAttributeHeadings
    ''' <summary>
    ''' Index of the last used entry in mAttributeHeadings; -1 means the heading row held no
    ''' attribute columns, which ProcessSheet reports as an error.
    ''' </summary>
    Private miMaxHeadings As Integer
    Const miUnknownIndex As Integer = -1
    ''' <summary>
    ''' Heading index (not sheet column) of the column titled CpItemDescription; it picks the cell
    ''' that names each Equipment element, and AddAttributesToNode skips that column. It is set only
    ''' when a title matches, so otherwise it keeps its earlier value, which is 0 for a new
    ''' instance.
    ''' </summary>
    Public iIndexToItemDescription As Integer
    ''' <summary>
    ''' Component type carried from row to row and, when ProcessSheet gets bProcessingPipeFittings
    ''' True, from one call to the next.
    ''' </summary>
    Private msCurrentEquipmentTypeName As String
    ''' <summary>
    ''' Areas keyed by area name; because the key must be unique, a repeated name makes Add raise,
    ''' and that is how Add detects duplicates.
    ''' </summary>
    Private mCol As Collection

    Private Structure tAreaType
        Public iAreaIndex As Integer
        Public sHeaderName As String
    End Structure
    ''' <summary>
    ''' Values are positions in mAreaIndexes and must follow the order of the fixed header names in
    ''' GetHeadingInfoFromSheet: AreaName, ComponentType, InstallationBulkType,
    ''' InstallationBulkItemNumber.
    ''' </summary>
    Private Enum eIndexes
        eIndexToArea = 0
        eIndexToEquipmentType = 1
        eIndexToInstallationBulkType = 2
        eIndexToInstallationBulkItemNumber = 3
    End Enum
    ''' <summary>
    ''' Appends one default area attribute element, named sAttributeName, under AttributeNode, but
    ''' only when the config supplies a default for that name; otherwise nothing is added. The
    ''' config's type and units become XML attributes only when non-empty, and its third value
    ''' becomes the element's text.
    ''' </summary>
    Private Sub AddAreaAttributesToNode(ByRef sAttributeName As String, ByRef AttributeNode As XmlNode)

        Dim sAttributeType As String = ""
        Dim sUnits As String = ""
        Dim sAttributeTypeNotText As String = ""
        If Not gSP3DiConfig.sGetDefaultAreaAttribute(sAttributeName, sAttributeType, sUnits, sAttributeTypeNotText) Then Exit Sub

        Dim objNewTextOnlyNode As XmlNode = gobjXMLDoc.CreateElement(sAttributeName)
        Dim objTempNode As XmlNode = AttributeNode.AppendChild(objNewTextOnlyNode)
        If sUnits <> "" Then AddAttribute(objTempNode, "Units", sUnits)

        'only add the attribute type we are given.
        If sAttributeType <> "" Then AddAttribute(objTempNode, "AttributeType", sAttributeType)
        objTempNode.InnerText = sAttributeTypeNotText
    End Sub
    ''' <summary>
    ''' Returns the clsArea for sAreaName and, on first use, builds its Area XML element as well.
    ''' For a repeated name mCol.Add raises because the key exists, and the handler returns the
    ''' stored object; since this happens before any XML is built, no second Area element is made.
    ''' </summary>
    Public Function Add(ByVal sAreaName As String) As clsArea

        Dim NewMember As New clsArea
        NewMember.sName = sAreaName

        On Error GoTo errhandler

        mCol.Add(NewMember, sAreaName)
        Add = NewMember

        ' The Area element goes under the shared gElementNode, so areas appear in the XML in the
        ' order they are first met in the sheet.
        Add.objItemSection = gobjXMLDoc.CreateElement("Area")

        AddAttribute(Add.objItemSection, "Name", sAreaName)
        gElementNode.AppendChild(Add.objItemSection)

        Dim objAreaAttributeNode As XmlNode = gobjXMLDoc.CreateElement("AreaAttributes")
        Add.objItemSection.AppendChild(objAreaAttributeNode)
        'now do we permit areas to have length, width or type?

        'add these attributes - ArAreaLength, ArAreaWidth, ArAreaType
        AddAreaAttributesToNode("ArAreaLength", objAreaAttributeNode)
        AddAreaAttributesToNode("ArAreaWidth", objAreaAttributeNode)
        AddAreaAttributesToNode("ArAreaType", objAreaAttributeNode)

exit_function:

        Exit Function
errhandler:

        ' Reached when any step above raises; for a duplicate name this returns the member already
        ' stored under that key, leaving its XML untouched.
        Add = mCol(sAreaName)

        GoTo exit_function

    End Function

    Private Sub Class_Initialize_Renamed()
        mCol = New Collection
    End Sub
    ''' <summary>
    ''' Creates the collection that Add stores into, so Add can only work after construction.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        mCol = Nothing
    End Sub
    ''' <summary>
    ''' True for headings the config marks as ignored; GetHeadingInfoFromSheet skips those columns
    ''' entirely.
    ''' </summary>
    Private Function bIsEntryAnInvalidOne(ByRef sEntry As String) As Boolean

        Return gSP3DiConfig.bIgnoreColumn(sEntry)

    End Function
    ''' <summary>
    ''' Claims sEntry as one of the fixed columns when it matches, ignoring case, a header whose
    ''' column is still unknown, and records iCurrentColumn there. Once a header is claimed, a later
    ''' column with the same text no longer matches and becomes an ordinary attribute column.
    ''' </summary>
    Private Function bIsEntryAnAreaColumn(ByRef sEntry As String, ByRef iCurrentColumn As Integer) As Boolean
        Dim iMaxIndex As Integer = -1

        ' UBound raises on an array that was never sized; the error is swallowed, so iMaxIndex
        ' stays -1 and the loop does not run.
        On Error Resume Next
        iMaxIndex = UBound(mAreaIndexes)
        On Error GoTo 0

        For i As Integer = 0 To iMaxIndex
            With mAreaIndexes(i)
                If .iAreaIndex = miUnknownIndex Then
                    If StrComp(sEntry, .sHeaderName, vbTextCompare) = 0 Then
                        .iAreaIndex = iCurrentColumn
                        Return True
                    End If
                End If
            End With
        Next i
        Return False

    End Function
    ''' <summary>
    ''' Reads a numeric config setting with Val, so a non-numeric value or a failed lookup gives 0.
    ''' The base column is clamped at 0; the three row-offset settings are reset to 0 when base
    ''' column plus value is negative. Example: base 2 and value -3 sum to -1, so the value becomes
    ''' 0; base 2 and value -1 sum to 1, so -1 is kept.
    ''' </summary>
    Private Function iGetValEnumFromConfig(ByRef SaveName As SP3DIConfig.Main200.eSaveNames) As Integer
        Dim i As Integer = 0
        On Error Resume Next
        i = Val(gSP3DiConfig.sGetAttributeAtEnum(SaveName))
        On Error GoTo 0

        Select Case SaveName
            Case SP3DIConfig.Main200.eSaveNames.eBaseColumn
                If i < 0 Then
                    i = 0
                End If
            Case SP3DIConfig.Main200.eSaveNames.eTitleRowOffset, _
              SP3DIConfig.Main200.eSaveNames.eUnitsRowOffset, SP3DIConfig.Main200.eSaveNames.eEquipmentTypeName
                ' The recursive call asks for the base column, which takes the first Case branch,
                ' so it recurses only once.
                If (iGetValEnumFromConfig(SP3DIConfig.Main200.eSaveNames.eBaseColumn) + i) < 0 Then
                    i = 0   'this column cannot be less than 0.
                End If
        End Select
        Return i

    End Function
    ''' <summary>
    ''' Scans the heading row that starts at rRange and rebuilds both column tables. Each non-blank
    ''' cell becomes an ignored column, one of the fixed columns, or a new attribute heading. The
    ''' title and units rows, at config-given row offsets from rRange, supply each heading's display
    ''' name and units; an offset of 0 leaves them blank.
    ''' </summary>
    Private Sub GetHeadingInfoFromSheet(ByRef rRange As Excel.Range)
        Dim iColumnOffset As Integer
        Dim iTitleRowOffset As Integer
        Dim iUnitsRowOffset As Integer
        Dim sTmp As String
        Dim sInternalName As String
        Dim sPossibleAttributeType As String
        ' Order must match eIndexes, because the enum values index mAreaIndexes.
        Dim vFixedHeaderNames As Object = New Object() {"AreaName", "ComponentType", "InstallationBulkType", "InstallationBulkItemNumber"}

        Dim iMaxIndex As Integer = -1
        On Error Resume Next
        iMaxIndex = UBound(vFixedHeaderNames)
        On Error GoTo 0

        If iMaxIndex < 0 Then Exit Sub

        ' Every entry is overwritten below, so matches found on an earlier sheet do not carry
        ' over.
        ReDim Preserve mAreaIndexes(iMaxIndex)
        For i As Integer = 0 To iMaxIndex
            With mAreaIndexes(i)
                .iAreaIndex = miUnknownIndex
                .sHeaderName = vFixedHeaderNames(i)
            End With
        Next i

        iUnitsRowOffset = iGetValEnumFromConfig(SP3DIConfig.Main200.eSaveNames.eUnitsRowOffset)
        iTitleRowOffset = iGetValEnumFromConfig(SP3DIConfig.Main200.eSaveNames.eTitleRowOffset)


        ' Both counters restart at -1, so the first heading sizes the array to indexes 0 to 49,
        ' and a 51st heading grows it to 0 to 99.
        miMaxHeadings = -1
        iMaxIndex = -1
        sTmp = ""
        sInternalName = ""
        sPossibleAttributeType = ""
        ' This walks up to 101 cells along the heading row.
        For iColumnOffset = 0 To 100 '100 Attributes = enough, too many and we'll never find the first object
            sTmp = rRange.Offset(0, iColumnOffset).Value
            ' Blank cells are skipped, so attribute columns need not be next to each other within
            ' the 101 cells read.
            If Trim(sTmp) = "" Then
                'this should represent the part number space.
            ElseIf bIsEntryAnInvalidOne(sTmp) Then
                'ignore this column
            ElseIf bIsEntryAnAreaColumn(sTmp, iColumnOffset) Then
                'ignore this column
            Else
                miMaxHeadings += 1

                'resize the array
                If miMaxHeadings > iMaxIndex Then
                    iMaxIndex += iIncrementSize
                    ReDim Preserve mAttributeHeadings(iMaxIndex)
                End If

                mAttributeHeadings(miMaxHeadings) = New clsAttributeHeadings
                With mAttributeHeadings(miMaxHeadings)
                    .sSPAttributeName = sTmp
                    ' The internal name, later used as the XML element name, is the config's
                    ' converted name when one exists and otherwise the heading text itself.
                    If gSP3DiConfig.bConvertAttributeName(sTmp, sInternalName) Then
                        .sInternalName = sInternalName
                    Else
                        .sInternalName = sTmp
                    End If
                    .sName = IIf(iTitleRowOffset = 0, "", rRange.Offset(iTitleRowOffset, iColumnOffset).Value)
                    .sUnits = IIf(iUnitsRowOffset = 0, "", Trim(rRange.Offset(iUnitsRowOffset, iColumnOffset).Value))
                    ' The match is made on the title row text, not the heading cell, so with no
                    ' title row (offset 0) no column is found here.
                    If StrComp(.sName, "CpItemDescription", vbTextCompare) = 0 Then
                        iIndexToItemDescription = miMaxHeadings
                    End If
                    ' A config type of Value or Text wins. Any other or missing default falls back
                    ' to units: a column with a units entry is a value, and one without is text.
                    If gSP3DiConfig.bGetDefaultAttributeType(sTmp, sPossibleAttributeType) Then
                        If StrComp(sPossibleAttributeType, "Value", vbTextCompare) = 0 Then
                            .AttributeType = eAttributeType.eNotText
                        ElseIf StrComp(sPossibleAttributeType, "Text", vbTextCompare) = 0 Then
                            .AttributeType = eAttributeType.eText
                        Else
                            .AttributeType = IIf(.sUnits = "", eAttributeType.eText, eAttributeType.eNotText)
                        End If
                    Else
                        .AttributeType = IIf(.sUnits = "", eAttributeType.eText, eAttributeType.eNotText)
                    End If
                    .iOffsetToAttribute = iColumnOffset
                    .bAttributeHasEnumMapping = gSP3DiConfig.bDoesAttributeHaveEnumMapping(sTmp)

                    ' The two valve-fitting columns are recognised by internal name and get the
                    ' special handling in AddAttributesToNode.
                    .SpecialAttributeType = eSpecialAttributeType.eNotSpecial
                    If StrComp("CpValveFittingsXType", .sInternalName, vbTextCompare) = 0 Then
                        .SpecialAttributeType = eSpecialAttributeType.eValveFittingsXType
                    ElseIf StrComp("CpValveFittingsXQuantity", .sInternalName, vbTextCompare) = 0 Then
                        .SpecialAttributeType = eSpecialAttributeType.eValveFittingsXCount
                    End If

                End With

            End If

        Next

        If miMaxHeadings < 0 Then
            'there are no attributes, why are we processing this sheet
            Exit Sub
        End If

        ' Trims the spare growth slots so UBound matches miMaxHeadings.
        ReDim Preserve mAttributeHeadings(miMaxHeadings)


    End Sub
    ''' <summary>
    ''' Lets blank cells inherit: a non-empty sPossibleNewName replaces sCurrentName, a blank one
    ''' leaves it unchanged, and the result says whether any name is now held. Example: cells A,
    ''' blank, B give A, A, B; a blank first cell with nothing held returns False.
    ''' </summary>
    Private Function bGetValidName(ByVal sPossibleNewName As String, ByRef sCurrentName As String) As Boolean
        'returns true if 
        'sCurrentName does not = ""
        If sPossibleNewName <> "" Then sCurrentName = sPossibleNewName

        Return sCurrentName <> ""

    End Function

    ''' <summary>
    ''' Searches only the direct children of ParentNode for one whose sAttribute attribute equals
    ''' sValue, ignoring case, and returns the first match through PossibleChildNode. With no match
    ''' PossibleChildNode keeps whatever it held, so callers use it only when the result is True.
    ''' </summary>
    Private Function bDoesNodeAlreadyExist(ByRef ParentNode As XmlNode, ByRef sAttribute As String, ByRef sValue As String, ByRef PossibleChildNode As XmlNode) As Boolean
        Dim AttributeNode As XmlAttribute = Nothing

        For Each ChildNode As XmlNode In ParentNode.ChildNodes

            ' Text and other non-element children have no Attributes collection; the error is
            ' swallowed, and AttributeNode stays Nothing because it is cleared at the end of each
            ' pass.
            On Error Resume Next
            AttributeNode = ChildNode.Attributes.GetNamedItem(sAttribute)
            On Error GoTo 0

            If Not AttributeNode Is Nothing Then
                If StrComp(AttributeNode.Value, sValue, vbTextCompare) = 0 Then
                    'we have a match
                    bDoesNodeAlreadyExist = True
                    PossibleChildNode = ChildNode
                    Exit Function
                End If
            End If

            AttributeNode = Nothing

        Next ChildNode
        bDoesNodeAlreadyExist = False

    End Function

    ''' <summary>
    ''' Creates an element with the given text and returns it as appended under ParentNode.
    ''' </summary>
    Private Function AddNode(ByRef sNodeHeader As String, ByRef sNodeText As String, ByRef ParentNode As XmlNode) As XmlNode

        Dim TmpNode As XmlNode = gobjXMLDoc.CreateElement(sNodeHeader)

        TmpNode.InnerText = sNodeText
        AddNode = ParentNode.AppendChild(TmpNode)

    End Function
    ''' <summary>
    ''' Deep-copies each of the four pipe attributes that bGetNode reports under Node onto the new
    ''' bulk item, so a valve-fitting item carries material, diameter, pressure and temperature from
    ''' its Equipment element. Names that bGetNode does not report are skipped.
    ''' </summary>
    Private Sub CopySomePipeAttributesFrom(ByRef Node As XmlNode, ByRef BulkItemNode As XmlNode)

        Dim vTmpNodeNames As Object = New Object() {"CpPipeMaterial", "CpPipeDiameter", _
        "CpDesignGaugePressure", "CpDesignTemperature"}

        Dim iLast As Integer = -1
        On Error Resume Next
        iLast = UBound(vTmpNodeNames)
        On Error GoTo 0

        Dim iarrLoop As Integer
        Dim sNodeName As String
        Dim objNode As XmlNode = Nothing
        Dim objSubPipeNode As XmlNode
        For iarrLoop = 0 To iLast
            sNodeName = vTmpNodeNames(iarrLoop)
            If bGetNode(Node, sNodeName, objNode, "", "") Then
                objSubPipeNode = objNode.CloneNode(True)
                BulkItemNode.AppendChild(objSubPipeNode)
                objSubPipeNode = Nothing
                objNode = Nothing
            End If
        Next iarrLoop

    End Sub
    ''' <summary>
    ''' Writes sPipeNumber as the text of two elements; each inner pair gives the element name and
    ''' the AttributeType value to tag it with.
    ''' </summary>
    Private Sub SetDynamicPipeNumberAttributes(ByRef sPipeNumber As String, ByRef SubPipeNode As XmlNode)
        Dim vNodeNames As Object = New Object() {New Object() {"CpPipingItemDescription", "Text"}, _
            New Object() {"CpPipingLineNumber", "Value"}}

        Dim iLast As Integer = -1
        On Error Resume Next
        iLast = UBound(vNodeNames)
        On Error GoTo 0

        Dim iarrLoop As Integer
        Dim sNodeName As String
        Dim objNewNode As XmlNode
        For iarrLoop = 0 To iLast
            sNodeName = vNodeNames(iarrLoop)(0)
            objNewNode = gobjXMLDoc.CreateElement(sNodeName)
            objNewNode.InnerText = sPipeNumber
            AddAttribute(objNewNode, "AttributeType", vNodeNames(iarrLoop)(1))
            SubPipeNode.AppendChild(objNewNode)
            objNewNode = Nothing
        Next iarrLoop

    End Sub
    ''' <summary>
    ''' Adds a CpPipeLength element with text 0 and AttributeType Value to the new bulk item, using
    ''' the same name and type pairs as SetDynamicPipeNumberAttributes.
    ''' </summary>
    Private Sub SetSomeAttributesToZero(ByRef SubPipeNode As XmlNode)

        Dim vNodeNames As Object = New Object() {New Object() {"CpPipeLength", "Value"}}

        Dim iLast As Integer = -1
        On Error Resume Next
        iLast = UBound(vNodeNames)
        On Error GoTo 0

        Dim objNewNode As XmlNode
        Dim iLoop As Integer
        Dim sNodeName As String
        For iLoop = 0 To iLast
            sNodeName = vNodeNames(iLoop)(0)
            objNewNode = gobjXMLDoc.CreateElement(sNodeName)
            objNewNode.InnerText = "0"
            AddAttribute(objNewNode, "AttributeType", vNodeNames(iLoop)(1))
            SubPipeNode.AppendChild(objNewNode)
            objNewNode = Nothing

        Next iLoop

    End Sub
    ''' <summary>
    ''' Writes one row's values from sAttributeCache, in heading order, as child elements of Node,
    ''' skipping blanks and the item description column. Ordinary columns go straight under Node.
    ''' When objValveTypes reports a valve fittings type as already seen, a new numbered
    ''' InstallationBulkItemNumber opens under an icClassInstallBulkSetPipeItem bulk type, and the
    ''' following type and quantity values go there. The Static locals keep this valve state between
    ''' calls on this instance and reset when sCurrentEquipmentName changes.
    ''' </summary>
    Private Sub AddAttributesToNode(ByRef Node As XmlNode, ByRef sAttributeCache() As String, ByRef sCurrentEquipmentName As String)

        'need to work out if it is a body coating - or any sort of problem like this.
        Static objValveTypes As New clsValveTypes
        Dim ParentNode As XmlNode = Nothing
        Dim ComponentNode As XmlNode
        Dim sAttributeName As String = ""
        Dim sValveName As String = ""
        Dim bWasFoundAlready As Boolean
        Dim iValveNumber As Integer
        Static sCurrentValveFittingName As String
        Static StaticValveBulkTypeNode As XmlNode
        Static SValveFittingsXBulkItemNode As XmlNode
        For i As Integer = 0 To miMaxHeadings
            If sAttributeCache(i) = "" Then
                'ignore
            ElseIf iIndexToItemDescription <> i Then
                Select Case mAttributeHeadings(i).SpecialAttributeType
                    Case eSpecialAttributeType.eNotSpecial
                        ParentNode = Node
                        sAttributeName = mAttributeHeadings(i).sInternalName
                    Case eSpecialAttributeType.eValveFittingsXType
                        ' The first valve column seen adopts the current name. A change of name
                        ' hands the collected valves to ConvertUsedValves and drops the cached
                        ' bulk nodes, so the next item gets new ones.
                        If sCurrentValveFittingName = "" Then sCurrentValveFittingName = sCurrentEquipmentName
                        If sCurrentValveFittingName <> sCurrentEquipmentName Then
                            sCurrentValveFittingName = sCurrentEquipmentName
                            objValveTypes.ConvertUsedValves()
                            StaticValveBulkTypeNode = Nothing
                            SValveFittingsXBulkItemNode = Nothing
                        End If

                        ' sValveName is kept for the quantity column; because headings follow
                        ' sheet order, a quantity column read before any type column in this call
                        ' sees an empty name.
                        sValveName = sAttributeCache(i)
                        sAttributeName = objValveTypes.sGetValveTypeName(sValveName, sCurrentEquipmentName, bWasFoundAlready)
                        If bWasFoundAlready Then
                            'now add this node
                            objValveTypes.ClearValues()

                            ' The bulk type node is looked up or created once per item, and its
                            ' numbering restarts from 0 for the search below.
                            If StaticValveBulkTypeNode Is Nothing Then
                                If Not bGetNode(Node, "InstallationBulkType", StaticValveBulkTypeNode, "Name", "icClassInstallBulkSetPipeItem") Then
                                    StaticValveBulkTypeNode = gobjXMLDoc.CreateElement("InstallationBulkType")
                                    AddAttribute(StaticValveBulkTypeNode, "Name", "icClassInstallBulkSetPipeItem")
                                    Node.AppendChild(StaticValveBulkTypeNode)
                                End If
                                iValveNumber = 0
                            End If

                            ' Picks the first free item number above the current one. Example:
                            ' with items 1 and 2 present and iValveNumber at 0, the tests for 1
                            ' and 2 find nodes and 3 is free, so item 3 is created. Str puts a
                            ' leading space before positive numbers, which Trim removes.
                            Do
                                SValveFittingsXBulkItemNode = Nothing
                                iValveNumber += 1
                            Loop Until Not bGetNode(StaticValveBulkTypeNode, "InstallationBulkItemNumber", SValveFittingsXBulkItemNode, "Name", Trim(Str(iValveNumber)))

                            SValveFittingsXBulkItemNode = gobjXMLDoc.CreateElement("InstallationBulkItemNumber")
                            AddAttribute(SValveFittingsXBulkItemNode, "Name", Trim(Str(iValveNumber)))
                            CopySomePipeAttributesFrom(Node, SValveFittingsXBulkItemNode)
                            SetDynamicPipeNumberAttributes(Trim(Str(iValveNumber)), SValveFittingsXBulkItemNode)
                            SetSomeAttributesToZero(SValveFittingsXBulkItemNode)
                            StaticValveBulkTypeNode.AppendChild(SValveFittingsXBulkItemNode)
                            ' The name is requested again after ClearValues and the new item, and
                            ' this second result is the one written below.
                            sAttributeName = objValveTypes.sGetValveTypeName(sValveName, sCurrentEquipmentName, bWasFoundAlready)
                        End If


                        'this is what we really want to do.
                        ParentNode = IIf(Not SValveFittingsXBulkItemNode Is Nothing, SValveFittingsXBulkItemNode, Node)
                    Case eSpecialAttributeType.eValveFittingsXCount
                        sAttributeName = objValveTypes.sGetValveQuantityName(sValveName, sCurrentEquipmentName)
                        ParentNode = IIf(Not SValveFittingsXBulkItemNode Is Nothing, SValveFittingsXBulkItemNode, Node)
                End Select


                ' An empty name from any of the cases above writes nothing for this column.
                sAttributeName = Trim(sAttributeName)
                If sAttributeName <> "" Then
                    'check to see if this node already exists,
                    'if it does, just add 
                    ComponentNode = ParentNode.SelectSingleNode("./" & sAttributeName)
                    Dim bAddChildNode As Boolean
                    ' Only a child of ParentNode is updated in place, so an attribute of the same
                    ' name inside a bulk item below it is left alone.
                    If ComponentNode Is Nothing Then
                        ComponentNode = gobjXMLDoc.CreateElement(sAttributeName)
                        bAddChildNode = True
                    Else
                        bAddChildNode = False

                    End If

                    ' For an existing quantity element the cell value is added to the stored count
                    ' instead of replacing it: a stored 2 and a cell of 3 give 5. Both texts are
                    ' converted with CInt.
                    If Not bAddChildNode And mAttributeHeadings(i).SpecialAttributeType = eSpecialAttributeType.eValveFittingsXCount Then
                        'we do not have to set the node.
                        'we need to find the right value, and add to it.
                        Dim iExistingValue As Integer
                        Dim iNewValue As Integer
                        iExistingValue = CInt(ComponentNode.InnerText)

                        iNewValue = iExistingValue + CInt(sAttributeCache(i))
                        ComponentNode.InnerText = CStr(iNewValue)
                    Else
                        ComponentNode.InnerText = sAttributeCache(i)
                    End If
                    ' Title and units are added only when present; the type is always written, as
                    ' Text for text headings and Value otherwise.
                    If mAttributeHeadings(i).sName <> "" Then AddAttribute(ComponentNode, "AttributeName", mAttributeHeadings(i).sName)
                    If mAttributeHeadings(i).sUnits <> "" Then AddAttribute(ComponentNode, "Units", mAttributeHeadings(i).sUnits)
                    AddAttribute(ComponentNode, "AttributeType", IIf(mAttributeHeadings(i).AttributeType = eAttributeType.eText, "Text", "Value"))


                    ' New elements are appended only after their text and attributes are set;
                    ' existing ones are already in place.
                    If bAddChildNode Then
                        ParentNode.AppendChild(ComponentNode)
                    End If
                    ComponentNode = Nothing
                End If
                ParentNode = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' True when the fixed column for theIndex was found in the heading row; otherwise shows a stop
    ''' message naming the missing header and returns False.
    ''' </summary>
    Private Function bValidOffset(ByRef theIndex As eIndexes) As Boolean
        If mAreaIndexes(theIndex).iAreaIndex < 0 Then
            'this is a problem
            bValidOffset = False
            Dim sError As String
            sError = "There should be a column """ & mAreaIndexes(theIndex).sHeaderName & """ In the spreadsheets"
            sError &= vbCr & "yet this cannot be found."
            sError &= vbCr & "Please correct this before continuing"
            MessageBox.Show(sError, "Spreadsheet Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        Else
            bValidOffset = True
        End If
    End Function
    ''' <summary>
    ''' Converts the sheet at rRange into XML and returns True when the rows run out; each error
    ''' path shows a message and returns False. The heading row is read first. Data rows are then
    ''' read one at a time from the configured start offset until the area, the attribute cells or
    ''' the item description run out. bProcessingPipeFittings keeps the component type from the
    ''' previous call and stops it being read from the sheet.
    ''' </summary>
    Public Function ProcessSheet(ByRef rRange As Excel.Range, Optional ByRef bProcessingPipeFittings As Boolean = False) As Boolean

        Dim iRowOffset As Integer
        Dim SPMaterialArr() As String
        Dim bHasAttributes As Boolean
        Dim Node As XmlNode
        Dim TypeNode As XmlNode
        Dim TypeBulkNode As XmlNode
        Dim bIsAlreadyThere As Boolean
        Dim sTempArea As String
        Dim sCurrentItemDescription As String
        Dim sTempIBType As String
        Dim sTempIBTypeNum As String
        Dim bIsProcessJustBody As Boolean
        Dim sTempValue As String
        Dim AreaNode As clsArea
        Dim EquipNode As clsEquipmentType

        Call GetHeadingInfoFromSheet(rRange)
        If miMaxHeadings = -1 Then
            Dim sError As String = ""
            sError &= "The column heading Row of " & gSP3DiConfig.sGetAttributeAtEnum(SP3DIConfig.Main200.eSaveNames.eBaseColumn)
            sError &= vbCr & "Does not contain any data"
            sError &= vbCr & "Please correct this before continuing"
            MessageBox.Show(sError, "Spreadsheet Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Function
        End If

        sTempArea = ""
        ' This config value is the row offset of the first data row; iRowOffset moves down one
        ' row per pass.
        iRowOffset = iGetValEnumFromConfig(SP3DIConfig.Main200.eSaveNames.eEquipmentTypeName)

        ' Pipe-fitting sheets reuse the component type left by the previous call; any other sheet
        ' starts without one.
        If Not bProcessingPipeFittings Then msCurrentEquipmentTypeName = ""
        ' Sized once; every row overwrites all slots, so no values leak from one row to the next.
        ReDim SPMaterialArr(miMaxHeadings)
        Node = Nothing
        sTempIBType = ""
        sTempIBTypeNum = ""
        sCurrentItemDescription = ""
        bIsProcessJustBody = False
        ' With the static component option on, the type is read once from the config-named cell
        ' while none is held, and the per-row component column is not read.
        If StrComp(gSP3DiConfig.sGetAttributeAtEnum(SP3DIConfig.Main200.eSaveNames.eUseStaticCompName), "True", vbTextCompare) = 0 Then
            bIsProcessJustBody = True
            If msCurrentEquipmentTypeName = "" Then
                msCurrentEquipmentTypeName = rRange.Worksheet.Range(gSP3DiConfig.sGetAttributeAtEnum( _
                                                SP3DIConfig.Main200.eSaveNames.eStaticCompName)).Value
                If msCurrentEquipmentTypeName = "" Then
                    Dim sError As String = ""
                    sError &= "In the config file, you have specified that the component type be taken"
                    sError &= vbCr & "from cell " & gSP3DiConfig.sGetAttributeAtEnum( _
                                                SP3DIConfig.Main200.eSaveNames.eStaticCompName)
                    sError &= " Yet this cell is blank"
                    sError &= vbCr & "Please correct this before continuing"
                    MessageBox.Show(sError, "Spreadsheet Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    Exit Function
                End If
            End If
        End If
        Dim sConvertedEnum As String = ""
        ''on each row here , we need to pick up an area, the component type, and
        ''whether this row has any stuff on it.
        Do Until False 'ummm hate this , but hey - how else to do it.

            ' The area column is required; without it processing stops with an error, even on the
            ' first row.
            If bValidOffset(eIndexes.eIndexToArea) = False Then Exit Function
            ' A blank area cell inherits the previous row's area; a blank cell with no earlier
            ' area ends the sheet.
            If Not bGetValidName(rRange.Offset(iRowOffset, mAreaIndexes(eIndexes.eIndexToArea).iAreaIndex).Value, sTempArea) Then
                Exit Do
            End If

            ' For a repeated area name this returns the existing area.
            AreaNode = Add(sTempArea)

            If Not bProcessingPipeFittings Then
                If bIsProcessJustBody = False Then
                    If bValidOffset(eIndexes.eIndexToEquipmentType) = False Then Exit Function
                    ' The component type also inherits from the row above, so the error is
                    ' reported only when no type has been seen yet.
                    If Not bGetValidName(rRange.Offset(iRowOffset, mAreaIndexes(eIndexes.eIndexToEquipmentType).iAreaIndex).Value, msCurrentEquipmentTypeName) Then
                        'This is a problem
                        Dim sError As String = ""
                        sError &= "The component name is not correctly specified"
                        sError &= vbCr & "Please correct this before continuing"
                        MessageBox.Show(sError, "Spreadsheet Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                        Exit Function
                    End If
                End If
            End If
            EquipNode = AreaNode.Add(msCurrentEquipmentTypeName)


            bHasAttributes = False
            ' Reads every attribute cell of the row into SPMaterialArr, trimmed. For columns with
            ' an enum mapping the value is replaced when the config can convert it; otherwise the
            ' value is kept as read.
            For i As Integer = 0 To miMaxHeadings
                sTempValue = rRange.Offset(iRowOffset, mAttributeHeadings(i).iOffsetToAttribute).Value
                sTempValue = Trim(sTempValue)
                If mAttributeHeadings(i).bAttributeHasEnumMapping Then
                    If gSP3DiConfig.bConvertEnum(mAttributeHeadings(i).sSPAttributeName, sTempValue, sConvertedEnum) Then
                        sTempValue = sConvertedEnum
                    End If
                End If
                SPMaterialArr(i) = sTempValue
                If Not bHasAttributes Then
                    If SPMaterialArr(i) <> "" Then
                        bHasAttributes = True
                    End If
                End If
            Next i

            If Not bHasAttributes Then
                'then this is probably the last row on the sheet.
                Exit Do
            End If

            ' A blank item description cell inherits the previous row's description.
            If Not bGetValidName(SPMaterialArr(iIndexToItemDescription), sCurrentItemDescription) Then
                Exit Do
            End If

            'now that we have processed the line - we need to check to see if we are at the start of a new component
            'check to see if this component already exists.

            bIsAlreadyThere = bDoesNodeAlreadyExist(EquipNode.objItemSection, _
                                                    "CpItemDescription", _
                                                    sCurrentItemDescription, _
                                                    Node)

            ' A row is an attribute line, writing directly into the Equipment element, when the
            ' sheet has no bulk type column or both bulk cells are blank.
            Dim bIsAttributeLine As Boolean = False
            If mAreaIndexes(eIndexes.eIndexToInstallationBulkType).iAreaIndex = miUnknownIndex Then
                'there is no installation bulk type column
                bIsAttributeLine = True
            Else
                ' A blank cell's Value is Nothing, which equals "". A row whose bulk type and item
                ' number are both blank is an attribute line.
                Try
                    If ((rRange.Offset(iRowOffset, mAreaIndexes(eIndexes.eIndexToInstallationBulkType).iAreaIndex).Value = "") _
                      And _
                      (CStr(rRange.Offset(iRowOffset, mAreaIndexes(eIndexes.eIndexToInstallationBulkItemNumber).iAreaIndex).Value) = "")) Then
                        bIsAttributeLine = True
                    End If
                Catch ex As NullReferenceException
                    ' A NullReferenceException while reading these cells is also treated as an
                    ' attribute line.
                    bIsAttributeLine = True
                End Try

            End If

            If bIsAttributeLine Then
                ' Reuses the Equipment element found by description, or creates one tagged with
                ' it.
                If Not bIsAlreadyThere Then
                    TypeNode = AddNode("Equipment", "", EquipNode.objItemSection)
                    AddAttribute(TypeNode, "CpItemDescription", sCurrentItemDescription)
                Else
                    TypeNode = Node
                End If
                'This line has only attributes.
                AddAttributesToNode(TypeNode, SPMaterialArr, sCurrentItemDescription)
            Else
                'we are getting somewhere here - and so we can process the attributes
                If Not bGetValidName(rRange.Offset(iRowOffset, mAreaIndexes(eIndexes.eIndexToInstallationBulkType).iAreaIndex).Value, sTempIBType) Then
                    ' Reached when this row and all earlier rows have a blank bulk type; the row
                    ' is skipped and the loop moves on.
                    GoTo continue_Processing
                End If
                If Not bGetValidName(rRange.Offset(iRowOffset, mAreaIndexes(eIndexes.eIndexToInstallationBulkItemNumber).iAreaIndex).Value, sTempIBTypeNum) Then
                    GoTo continue_Processing
                End If

                If Not bIsAlreadyThere Then
                    TypeNode = AddNode("Equipment", "", EquipNode.objItemSection)
                    AddAttribute(TypeNode, "CpItemDescription", sCurrentItemDescription)
                Else
                    TypeNode = Node
                End If

                'we now need to see if the installation bulk type node exists.
                If bIsAlreadyThere Then
                    ' Children are searched only when the parent already existed, since a newly
                    ' created parent has none.
                    bIsAlreadyThere = bDoesNodeAlreadyExist(TypeNode, "Name", sTempIBType, Node)
                End If

                If Not bIsAlreadyThere Then
                    TypeBulkNode = AddNode("InstallationBulkType", "", TypeNode)
                    AddAttribute(TypeBulkNode, "Name", sTempIBType)
                Else
                    TypeBulkNode = Node
                End If

                If bIsAlreadyThere Then
                    'check to see if the installation bulk type number exists - and if it does - we move onto the next line.
                    bIsAlreadyThere = bDoesNodeAlreadyExist(TypeBulkNode, "Name", sTempIBTypeNum, Node)
                End If

                ' A bulk item number already present under this bulk type is left as it is, so a
                ' repeated row adds nothing.
                If Not bIsAlreadyThere Then
                    Dim NodeItem As XmlNode
                    NodeItem = AddNode("InstallationBulkItemNumber", "", TypeBulkNode)
                    AddAttribute(NodeItem, "Name", sTempIBTypeNum)
                    AddAttributesToNode(NodeItem, SPMaterialArr, sCurrentItemDescription)
                End If
            End If

continue_Processing:
            ' Every path that continues, including skipped rows, moves down one row; the loop ends
            ' only through Exit Do or an error exit.
            iRowOffset += 1
        Loop
        ' Reached only through Exit Do, when the data has run out.
        Return True

    End Function
End Class
