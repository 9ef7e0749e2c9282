' Converts a set of Excel workbooks named in the configuration into an in-memory XML document
' rooted at IcarusInputData, then walks that document to open or create project areas, equipment
' and installation bulk items through ICAPICOM objects and write their slots. PerformConversion
' drives the full path: it loads gSP3DiConfig, calls ConvertExcelToXML (which fills gobjXMLDoc
' through clsAreas.ProcessSheet), and then LoadXMLDocBackEnd, which logs in, opens the project and
' recurses with ProcessChildNodes, ProcessSingleEquipment and ProcessBulkInfo. LoadXMLFileToIcarus
' and LoadXMLDocToIcarus skip the Excel step and enter at LoadXMLDocBackEnd with a supplied
' document. State is shared through globals (gSP3DiConfig, gobjXMLDoc, gElementNode, gStatusBar,
' gLogFile) and the fields mAreas and mCurrentEquipmentType. gSP3DiConfig must be loaded before
' either back end runs, and both entry points set it to Nothing afterwards.
Option Strict Off
Option Explicit On
Imports Microsoft.Office.Interop
Imports AspenIcarus.SP3DIConfig
Imports AspenTech.Interop.AspenIcarus
Imports AspenTech.Interop.AspenIcarus.ICAPICOM
Imports BririNo.SP3DIBack.clsMain200
Imports System.IO
Imports System.Text
Imports System.Threading

Imports System.Runtime.InteropServices

Namespace SP3DIBack
Public Class clsMain200
    ''' <summary>
    ''' Holds the bFromPS flag of the latest PerformConversion call; it is read only to bracket that
    ''' run with SetInteractive(False) and SetInteractive(True).
    ''' </summary>
    Dim mbFromPS As Boolean
    Dim gICSystem As Object
    ''' <summary>
    ''' Registry of equipment types. ProcessChildNodes adds one entry per equipment-type node, and
    ''' the returned entry becomes mCurrentEquipmentType.
    ''' </summary>
    Private mEquipmentTypes As New clsEquipmentTypes
    ''' <summary>
    ''' The type whose attributes ProcessSingleEquipment registers and range-checks.
    ''' ProcessChildNodes sets it before recursing into a type's children, so equipment is checked
    ''' against the type node that encloses it.
    ''' </summary>
    Private mCurrentEquipmentType As clsEquipmentType

    ''' <summary>
    ''' Replaced by a new clsAreas when ConvertExcelToXML opens its first workbook.
    ''' PopulateSheetCache feeds every sheet of that conversion into it, so it must be set before
    ''' any sheet is processed.
    ''' </summary>
    Dim mAreas As clsAreas

    ''' <summary>
    ''' Tells ProcessSingleEquipment whether to hand an InstallationBulkType child to
    ''' ProcessBulkInfo. Bulk items are processed with eSkipBulkCheck, so inside a bulk item such an
    ''' element is treated like any other slot element.
    ''' </summary>
    Private Enum eBulkCheckSkip
        eSkipBulkCheck
        eDontSkipBulkCheck
    End Enum

    ''' <summary>
    ''' The level ProcessChildNodes is working at. Each level recurses into the next, from area to
    ''' equipment types to equipment.
    ''' </summary>
    Private Enum eProcessObjectType
        eProcessArea
        eProcessEquipmentTypes
        eProcessEquipment
    End Enum

    Private Sub Class_Initialize_Renamed()
        ' Cleared at construction, so PerformConversion and LoadXMLDocToIcarus skip
        ' SetIniFileNames unless SetIniFileDir is called first.
        gSP3DiConfigDir = ""
    End Sub


    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Terminate_Renamed()
    End Sub


    ''' <summary>
    ''' Runs a full conversion as if called with bFromPS True, then clears the sheet folder that
    ''' ConvertExcelToXML stored in gsFolderContainingSheets.
    ''' </summary>
    Public Sub Command_Initialize(ByRef BasicCmd As Object)
        PerformConversion(True)
        gsFolderContainingSheets = ""
    End Sub


    Private Sub SetInteractive(ByRef bNewSetting As Boolean)

    End Sub


    Public Sub PerformConversion(Optional ByRef bFromPS As Boolean = False)
        ' Stays False when ConvertExcelToXML throws, so the back end is skipped after the error
        ' message.
        Dim bOK As Boolean

        'First, store if this was called from PS
        mbFromPS = bFromPS

        'Make the dialogs non-interactive --- cannot use BasicUI with a Console App.
        If mbFromPS Then
            SetInteractive(False)
        End If

        ' The 100 steps cover only the Excel phase. LoadXMLDocBackEnd re-initializes the bar with
        ' the XML node count.
        gStatusBar.Initialize(100, "Getting XML structure from Excel")
        gStatusBar.Show()
        gStatusBar.Refresh()

        'Refresh is needed so dialog will actually show up -- FE problems.
        'DoEvents doesn't do it.  Maybe create a seperate thread
        'to put the status bar up??  May also be because it was being
        'called from PDS

        gSP3DiConfig = New SP3DIConfig.Main200
        If gSP3DiConfigDir <> "" Then
            gSP3DiConfig.SetIniFileNames(gSP3DiConfigDir)
        End If

        gSP3DiConfig.Load()

        ' Any exception from Excel automation, including failure to create the Excel application,
        ' is reported as Excel not found.
        Try
            bOK = ConvertExcelToXML()
        Catch ex As Exception
            MessageBox.Show("Error: Excel Not Found" & vbCrLf & ex.Message, "Excel Not Found Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try

        ' Only a completed conversion reaches the back end. At that point gobjXMLDoc holds the
        ' IcarusInputData root built from the workbooks.
        If bOK Then
           LoadXMLDocBackEnd()
        End If

        'One last source of interaction.  The user recieves a messagae that
        'editing may be needed for additional correction. It may be a good
        'idea to make sure that the users Does indeed see the message
        If mbFromPS Then
            SetInteractive(True)
        End If

        ' Released so that the next run starts from a freshly loaded configuration.
        gSP3DiConfig = Nothing

    End Sub


    ''' <summary>
    ''' Takes effect only if called before PerformConversion or LoadXMLDocToIcarus, because both
    ''' read gSP3DiConfigDir when they build the configuration.
    ''' </summary>
    Public Sub SetIniFileDir(ByRef FileDir As String)
        gSP3DiConfigDir = FileDir
    End Sub


    ''' <summary>
    ''' A missing file is reported, and nothing is loaded.
    ''' </summary>
    Public Sub LoadXMLFileToIcarus(ByRef sFileName As String)
        'The only thing VB needs to do is make sure the file actually exists.
        Dim objXMLDoc As Xml.XmlDocument
        Dim sMessage As String

        objXMLDoc = New Xml.XmlDocument
        If Not FileExists(sFileName) Then
            sMessage = "The xml file " & sFileName & vbCr & "Does not exist"
            MessageBox.Show(sMessage, "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Return
        End If

        ' Whitespace is kept, matching the xml:space preserve document that ConvertExcelToXML
        ' builds, so slot text keeps its leading and trailing spaces.
        objXMLDoc.PreserveWhitespace = True
        objXMLDoc.Load(sFileName)

        LoadXMLDocToIcarus(objXMLDoc)

    End Sub


    ''' <summary>
    ''' Loads the configuration from gSP3DiConfigDir, as PerformConversion does, for
    ''' LoadXMLDocBackEnd, and releases it afterwards.
    ''' </summary>
    Public Sub LoadXMLDocToIcarus(ByRef objXMLDoc As Xml.XmlDocument)
        ' The supplied document replaces gobjXMLDoc. GetElementNode then requires its root element
        ' to be IcarusInputData.
        gobjXMLDoc = objXMLDoc

        'Assume they have already set up the path, ini file name etc.
        gSP3DiConfig = New SP3DIConfig.Main200
        If gSP3DiConfigDir <> "" Then
            gSP3DiConfig.SetIniFileNames(gSP3DiConfigDir)
        End If
        gSP3DiConfig.Load()

        LoadXMLDocBackEnd()

        gSP3DiConfig = Nothing

    End Sub


    ''' <summary>
    ''' Copies the element children of the first AreaAttributes element under INode into
    ''' OtherAttributes. It returns True only when at least one was found; otherwise the array is
    ''' left untouched and the result is False. The array grows in blocks of 50 and is trimmed to
    ''' its exact size at the end, so UBound is the last filled index. For example, three attributes
    ''' grow it to 0..49 and then trim it to 0..2.
    ''' </summary>
    Private Function GetAnyOtherAreaAttributes(ByRef INode As System.Xml.XmlNode, ByRef OtherAttributes() As tOtherAttributes) As Boolean
        Dim lIndex As Integer
        Dim lMaxIndex As Integer
        Dim node As System.Xml.XmlNode
        Dim nodeChild As System.Xml.XmlNode

        ' Starting both at -1 makes the first element, at index 0, force the initial allocation.
        lMaxIndex = -1
        lIndex = -1

        For Each node In INode.ChildNodes
            If node.NodeType = System.Xml.XmlNodeType.Element Then
                If StrComp(node.Name, "AreaAttributes", CompareMethod.Text) = 0 Then
                    For Each nodeChild In node.ChildNodes
                        If nodeChild.NodeType = System.Xml.XmlNodeType.Element Then
                            lIndex = lIndex + 1
                            If lMaxIndex < lIndex Then
                                ' Growth happens only when the index passes the current bound.
                                ' Index 50 raises lMaxIndex from 49 to 99.
                                lMaxIndex = lMaxIndex + 50
                                ReDim Preserve OtherAttributes(lMaxIndex)
                            End If

                            With OtherAttributes(lIndex)
                                .sName = nodeChild.Name
                                .sUnits = sGetAttributeValue(nodeChild, "Units")
                                .sValue = nodeChild.InnerText
                                .sAttributeType = sGetAttributeValue(nodeChild, "AttributeType")
                            End With
                        End If
                    Next
                    ' Only the first AreaAttributes element is read; any later one is ignored.
                    Exit For
                End If
            End If
        Next node

        If lIndex >= 0 Then
            ' Trims the spare slots so that callers can loop 0 to UBound.
            ReDim Preserve OtherAttributes(lIndex)
            GetAnyOtherAreaAttributes = True
        End If

    End Function


    ''' <summary>
    ''' Selects the root element named IcarusInputData into gElementNode. A False result makes
    ''' LoadXMLDocBackEnd stop before it touches Icarus.
    ''' </summary>
    Private Function GetElementNode() As Boolean
       gElementNode = Nothing

        gElementNode = gobjXMLDoc.SelectSingleNode("IcarusInputData")
        If gElementNode Is Nothing Then
            Dim sBigErrorText As String

            sBigErrorText = "The element node <IcarusInputData> is not present in the DOM"

            sBigErrorText = sBigErrorText & vbCr & "aborting conversion"
            gLogFile.sWriteMessage(sBigErrorText)
            Return False
        End If

        GetElementNode = True

    End Function


    ''' <summary>
    ''' Handles one InstallationBulkType node. Its Name attribute selects the bulk class, and the
    ''' bulk object is opened, or created when opening fails, under Equip. For single-install
    ''' classes, each InstallationBulkItemNumber child writes its slots onto that one bulk object.
    ''' For set classes, each child becomes an entry named by its Name attribute, which is added if
    ''' missing, opened, filled and committed. The bulk object itself is committed last.
    ''' </summary>
    Private Sub ProcessBulkInfo(ByRef ParentNode As System.Xml.XmlNode, ByRef Equip As ICObject)
        Dim bOK As Boolean
        Dim BulkName As String
        Dim BulkTypeNum As Integer
        Dim BulkIndexName As String
        Dim bBulkSetClass As Boolean
        Dim IDXEquip As ICObject

        Dim sText As String
        Dim DomNode As System.Xml.XmlNode

        Dim bIsEntry As Boolean
        Dim IDXChildEquip As ICObject

        BulkName = sGetAttributeValue(ParentNode, "Name")
        BulkTypeNum = lGetIcObjectTypeFromText(BulkName)
        ' A name not known to lGetIcObjectTypeFromText is logged, and nothing is written for this
        ' node.
        If BulkTypeNum = -1 Then
            sText = "The installation bulk type has name """ & BulkName & """"
            sText = sText & " However this is not a valid bulk enum"
            gLogFile.sWriteMessage(sText)
        Else
            bBulkSetClass = IsSingleInstallBulkClass(BulkTypeNum)

            ' Known classes that are in neither list are logged as no longer used and skipped.
            ' These are icClassInstallBulkAddition, Duct, Instrumentation and PipeItem.
            If Not bBulkSetClass Then
                If Not IsInstallBulkSetClass(BulkTypeNum) Then
                    sText = "The installation bulk type has name """ & BulkName & """"
                    sText = sText & " However this bulk enum is no longer used"
                    gLogFile.sWriteMessage(sText)
                    Exit Sub
                End If
            End If

            IDXEquip = New ICObject

            With IDXEquip
                ' Open and Create return nonzero on success. The empty name addresses the bulk
                ' object of this class under Equip.
                bOK = (.Open("", BulkTypeNum, Equip) <> 0)
            End With

            If Not bOK Then
                'Create the new node
                With IDXEquip
                    bOK = (.Create("", BulkTypeNum, Equip) <> 0)
                End With
                ' A failed create is logged with the parent's CpItemDescription attribute, and
                ' this bulk node is abandoned without a commit.
                If Not bOK Then
                    sText = "Tried to create bulk Item " & BulkName & " under " & ParentNode.Name & " "
                    sText = sText & sGetAttributeValue(ParentNode, "CpItemDescription")
                    gLogFile.sWriteMessage(sText)
                    Return
                End If
            End If

            For Each DomNode In ParentNode.ChildNodes
                If DomNode.NodeType = System.Xml.XmlNodeType.Element Then
                    ' One status step per element child, in line with the element count from
                    ' lGetNumberOfNodes.
                    gStatusBar.IncrementStatusBar()
                    If StrComp(DomNode.Name, "InstallationBulkItemNumber", CompareMethod.Text) = 0 Then
                        ' Reset for each item, so one failed AddEntry does not block later item
                        ' numbers.
                        bOK = True
                        BulkIndexName = sGetAttributeValue(DomNode, "Name")
                        If bBulkSetClass Then
                            ' Every item-number node of a single-install class writes into the
                            ' same bulk object, not into a separate entry.
                            ProcessSingleEquipment(DomNode, IDXEquip, eBulkCheckSkip.eSkipBulkCheck)
                        Else
                            'Lets see if an entry has been made for this bulk item
                            bIsEntry = (IDXEquip.IsEntry(BulkIndexName) <> 0)
                            If Not bIsEntry Then
                                'Add this item
                                bIsEntry = (IDXEquip.AddEntry(BulkIndexName) <> 0)
                                If Not bIsEntry Then
                                    sText = "Tried to create bulk Item " & BulkName & " " & BulkIndexName & " under " & ParentNode.Name & " "
                                    sText = sText & sGetAttributeValue(ParentNode, "CpItemDescription")
                                    gLogFile.sWriteMessage(sText)
                                    bOK = False
                                End If
                            End If

                            If bOK Then
                                ' The entry is fetched by the same Name attribute used with
                                ' IsEntry and AddEntry.
                                IDXChildEquip = IDXEquip.Entry(BulkIndexName)

                                With IDXChildEquip
                                    bIsEntry = (.Open() <> 0)
                                End With

                                Call ProcessSingleEquipment(DomNode, IDXChildEquip, eBulkCheckSkip.eSkipBulkCheck)
                                bIsEntry = (IDXChildEquip.Commit <> 0)
                                IDXChildEquip = Nothing
                            End If
                        End If

                    End If
                End If
            Next Domnode
            ' The parent bulk object is committed once, after all its entries have been processed.
            bIsEntry = (IDXEquip.Commit <> 0)
        End If
    End Sub


    ''' <summary>
    ''' The text is validated through a scratch ICAPICOM.Slot and written to the named slot only
    ''' when IsValid returns nonzero. Otherwise it is dropped without a log entry.
    ''' </summary>
    Private Sub AddSlotInfoText(ByRef Equip As ICObject, ByRef szSlotName As String, ByRef Value As String)
        Dim ICSlot As ICAPICOM.Slot

        ICSlot = New ICAPICOM.Slot
        ICSlot.Value = Value
        If ICSlot.IsValid <> 0 Then
            'Add the slot
            ICSlot = Nothing
            Equip.Item(szSlotName) = Value
        End If
    End Sub

    ''' <summary>
    ''' Units travel with the value, so ValueWithConversion on the ICObject converts it into the
    ''' slot's units.
    ''' </summary>
    Private Sub AddSlotInfo(ByRef Equip As ICObject, ByRef szSlotName As String, ByRef Value As Double, ByRef Units As String)
        'NOTE: This will only set a slotvalue from a value initially set to 0 if value contains a small value like 1E-7
        Equip.ValueWithConversion(szSlotName, Units) = Value
    End Sub


    ''' <summary>
    ''' Maps the text of a bulk Name attribute to its icObjectClassType value. Any other text gives
    ''' -1, which ProcessBulkInfo logs as an invalid bulk enum.
    ''' </summary>
    Private Function lGetIcObjectTypeFromText(ByRef sName As String) As Integer
        Select Case sName
            Case "icClassInstallBulkAddition" 'icClassBulkItemOneValue
                lGetIcObjectTypeFromText = ICAPICOM.icObjectClassType.icClassInstallBulkAddition
            Case "icClassInstallBulkSetAddition" 'icClassBulkItemSetMultipleValues
                lGetIcObjectTypeFromText = ICAPICOM.icObjectClassType.icClassInstallBulkSetAddition
            Case "icClassInstallBulkAdjustment"
                lGetIcObjectTypeFromText = ICAPICOM.icObjectClassType.icClassInstallBulkAdjustment
            Case "icClassInstallBulkCivil"
                lGetIcObjectTypeFromText = ICAPICOM.icObjectClassType.icClassInstallBulkCivil
            Case "icClassInstallBulkDuct"
                lGetIcObjectTypeFromText = ICAPICOM.icObjectClassType.icClassInstallBulkDuct
            Case "icClassInstallBulkSetDuct"
                lGetIcObjectTypeFromText = ICAPICOM.icObjectClassType.icClassInstallBulkSetDuct
            Case "icClassInstallBulkElectrical"
                lGetIcObjectTypeFromText = ICAPICOM.icObjectClassType.icClassInstallBulkElectrical
            Case "icClassInstallBulkInstrumentation"
                lGetIcObjectTypeFromText = ICAPICOM.icObjectClassType.icClassInstallBulkInstrumentation
            Case "icClassInstallBulkSetInstrumentation"
                lGetIcObjectTypeFromText = ICAPICOM.icObjectClassType.icClassInstallBulkSetInstrumentation
            Case "icClassInstallBulkInsulation"
                lGetIcObjectTypeFromText = ICAPICOM.icObjectClassType.icClassInstallBulkInsulation
            Case "icClassInstallBulkPaint"
                lGetIcObjectTypeFromText = ICAPICOM.icObjectClassType.icClassInstallBulkPaint
            Case "icClassInstallBulkPipeGeneral"
                lGetIcObjectTypeFromText = ICAPICOM.icObjectClassType.icClassInstallBulkPipeGeneral
            Case "icClassInstallBulkPipeItem"  'icClassBulkItemPipeBasket
                lGetIcObjectTypeFromText = ICAPICOM.icObjectClassType.icClassInstallBulkPipeItem
            Case "icClassInstallBulkSetPipeItem"
                lGetIcObjectTypeFromText = ICAPICOM.icObjectClassType.icClassInstallBulkSetPipeItem
            Case "icClassInstallBulkSteel"
                lGetIcObjectTypeFromText = ICAPICOM.icObjectClassType.icClassInstallBulkSteel
            Case Else 'Invalid Type
                lGetIcObjectTypeFromText = -1
        End Select
    End Function

    ''' <summary>
    ''' Writes one slot on Equip for each element child of ParentNode, using the element name as the
    ''' slot name. AttributeType "Value" is parsed as a number and written with its Units attribute;
    ''' "Text" is written as text; any other type is ignored. Each written element is first
    ''' registered in mCurrentEquipmentType, and its clsAttribute check fills sSlotName with the
    ''' text that is logged when the check fails.
    ''' </summary>
    Private Function ProcessSingleEquipment(ByRef ParentNode As System.Xml.XmlNode, ByRef Equip As ICObject, Optional ByRef BulkCheckSkip As eBulkCheckSkip = eBulkCheckSkip.eDontSkipBulkCheck) As Boolean
        Dim DomNode As System.Xml.XmlNode
        Dim sAttributeType As String
        Dim Att As clsAttribute
        Dim bOK As Boolean
        Dim sSlotName As String = ""
        Dim dValue As Double
        Dim sUnits As String

        'This is where we handle the paint and insulation bulk items

        For Each DomNode In ParentNode.ChildNodes
            If DomNode.NodeType <> System.Xml.XmlNodeType.Element Then
            Else
                Call gStatusBar.IncrementStatusBar()
                ' At equipment level, an InstallationBulkType child is sent to ProcessBulkInfo
                ' instead of becoming a slot.
                If BulkCheckSkip = eBulkCheckSkip.eDontSkipBulkCheck Then
                    If StrComp(DomNode.Name, "InstallationBulkType", CompareMethod.Text) = 0 Then
                        Call ProcessBulkInfo(DomNode, Equip)
                        Continue For
                    End If
                End If

                sAttributeType = sGetAttributeValue(DomNode, "AttributeType")
                If StrComp(sAttributeType, "Value", CompareMethod.Text) = 0 Then
                    'Get the attribute from the collection
                    Att = mCurrentEquipmentType.Add(DomNode.Name)
                    ' Val reads the leading number and ignores the rest, and always uses "." as
                    ' the decimal point. For example, "12.5 m" gives 12.5, and an empty text gives
                    ' 0.
                    dValue = Val(DomNode.InnerText)
                    sUnits = sGetAttributeValue(DomNode, "Units")

                    ' A numeric value is written first and range-checked afterwards. A failed
                    ' check is only logged, so the value stays in the slot.
                    AddSlotInfo(Equip, DomNode.Name, dValue, sUnits)
                    bOK = Att.bIsValueInRange(Equip, sSlotName, dValue)
                    If bOK = False Then gLogFile.sWriteMessage(sSlotName)
                ElseIf StrComp(sAttributeType, "Text", CompareMethod.Text) = 0 Then
                    Att = mCurrentEquipmentType.Add(DomNode.Name)
                    ' Text is checked against the enum range before it is written. AddSlotInfoText
                    ' runs whatever the check returns.
                    bOK = Att.bIsValueInEnumRange(Equip, DomNode.InnerText, sSlotName)
                    If (bOK = False) Then gLogFile.sWriteMessage(sSlotName)

                    AddSlotInfoText(Equip, DomNode.Name, DomNode.InnerText)
                End If
            End If
        Next Domnode
    End Function

    ''' <summary>
    ''' Walks one XML level and recurses: area nodes are opened or created under the project, their
    ''' equipment-type children only register a type in mEquipmentTypes, and the equipment below
    ''' each type is opened or created under the area. The area object travels down as
    ''' AreaObj, and the type name as sEquipmentType.
    ''' </summary>
    Private Function ProcessChildNodes(ByRef DomNode As System.Xml.XmlNode, ByRef ProcessObjectType As eProcessObjectType, Optional ByRef Proj As ICAPICOM.Project = Nothing, Optional ByRef sEquipmentType As String = "", Optional ByRef AreaObj As ICObject = Nothing)
        Dim node As System.Xml.XmlNode
        Dim sName As String

        Dim sBigErrorText As String = ""
        Dim IcarusObj As ICObject = Nothing
        Dim bOK As Boolean
        Dim sSubClassType As String = ""

        Dim lAttributeIndex As Integer
        Dim lMaxAttributeIndex As Integer

        Dim OtherAttributes() As tOtherAttributes = Nothing
        Dim OtherAttributesOK As Boolean

        Dim TagName As System.Xml.XmlNode

        'First lets find the Design Conditions
        For Each node In DomNode.ChildNodes

            ' Text, whitespace and comment nodes are passed over without a status step.
            If node.NodeType <> System.Xml.XmlNodeType.Element Then
            Else
                Call gStatusBar.IncrementStatusBar()

                'Don't bother getting areaattributes from the equipment types sheet
                If ProcessObjectType = eProcessObjectType.eProcessEquipmentTypes Then
                    'Want all attributes the ones below and others
                    If StrComp(node.Name, "AreaAttributes", CompareMethod.Text) = 0 Then
                        ' AreaAttributes sits among the equipment-type nodes of an area.
                        ' GetAnyOtherAreaAttributes reads it when the area is created, and
                        ' skipping it here keeps it from being registered as a type.
                        Continue For
                    End If
                End If

                ' Areas and equipment types are named by their Name attribute, and equipment by
                ' its CpItemDescription attribute.
                sName = sGetAttributeValue(node, IIf(ProcessObjectType <> eProcessObjectType.eProcessEquipment, "Name", "CpItemDescription"))
                ' An unnamed node ends this level with False, so later siblings at this level are
                ' skipped. The recursive calls ignore that result, and the parent level goes on
                ' with its own next sibling.
                If sName = "" Then
                    If ProcessObjectType <> eProcessObjectType.eProcessArea Then
                        If sSubClassType = "" Then
                            ' The parent's Name is cached on first use only for the log message.
                            sSubClassType = sGetAttributeValue(DomNode, "Name")
                        End If
                        gLogFile.sWriteMessage("There is Node under " & sSubClassType & " without a name")
                    Else
                        gLogFile.sWriteMessage("This is an area node without a name")
                    End If

                    Return False
                End If

                'Open, and if it works, edit
                If ProcessObjectType = eProcessObjectType.eProcessEquipmentTypes Then
                    ' Equipment types create no Icarus object. The returned entry is what
                    ' ProcessSingleEquipment checks against for the equipment below.
                    mCurrentEquipmentType = mEquipmentTypes.Add(sName)
                Else
                    IcarusObj = New ICObject

                    Select Case ProcessObjectType
                        Case eProcessObjectType.eProcessArea
                            ' Areas are opened under the project. Equipment is opened under the
                            ' area object passed down, as the subclass named by sEquipmentType.
                            bOK = (IcarusObj.Open(sName, ICAPICOM.icObjectClassType.icClassProjectArea, Proj) <> 0)
                        Case eProcessObjectType.eProcessEquipment
                            bOK = (IcarusObj.Open(sName, ICAPICOM.icObjectClassType.icClassProjectComponent, AreaObj, sEquipmentType) <> 0)
                    End Select


                    'See if it this exists already
                    If Not bOK Then
                        ' Create runs only when Open failed. So AreaAttributes and
                        ' CpItemDescription are applied only to newly created objects, while an
                        ' existing equipment item still gets its slots from ProcessSingleEquipment
                        ' below.
                        Select Case ProcessObjectType
                            Case eProcessObjectType.eProcessArea
                                bOK = (IcarusObj.Create(sName, ICAPICOM.icObjectClassType.icClassProjectArea, Proj) <> 0)
                                If Not bOK Then
                                    sBigErrorText = "Tried to Create Area " & sName & " in Icarus but this failed"
                                    gLogFile.sWriteMessage(sBigErrorText)
                                End If
                            Case eProcessObjectType.eProcessEquipment
                                bOK = (IcarusObj.Create(sName, ICAPICOM.icObjectClassType.icClassProjectComponent, AreaObj, sEquipmentType) <> 0)
                                If Not bOK Then
                                    sBigErrorText = "Tried to Create Equipment " & sName & " in Icarus but this failed"
                                    gLogFile.sWriteMessage(sBigErrorText)
                                End If
                        End Select

                        If bOK Then
                            If ProcessObjectType = eProcessObjectType.eProcessArea Then
                                OtherAttributesOK = GetAnyOtherAreaAttributes(node, OtherAttributes)
                                If OtherAttributesOK Then
                                    ' Valid because GetAnyOtherAreaAttributes trimmed the array to
                                    ' the filled entries.
                                    lMaxAttributeIndex = UBound(OtherAttributes)
                                    For lAttributeIndex = 0 To lMaxAttributeIndex
                                        With OtherAttributes(lAttributeIndex)
                                            If StrComp(.sAttributeType, "Value", CompareMethod.Text) = 0 Then
                                                ' CDbl follows the thread culture. ConvertExcelToXML
                                                ' sets en-US, so a value such as "0.5" parses as one
                                                ' half on that path.
                                                AddSlotInfo(IcarusObj, .sName, CDbl(.sValue), .sUnits)
                                            Else
                                                'This may not be right
                                                IcarusObj.Item(.sName) = .sValue
                                            End If
                                        End With
                                    Next lAttributeIndex
                                End If
                                ' Any attributes applied to a new area are committed before its
                                ' equipment types are processed.
                                bOK = (IcarusObj.Commit <> 0)
                            Else
                                ' The leading .// searches every depth below the equipment node
                                ' for CpUserTag, not just its direct children.
                                TagName = node.SelectSingleNode(".//CpUserTag")
                                'Check if we are using the tag name as the item description
                                If StrComp(gSP3DiConfig.sGetAttributeAtEnum(SP3DIConfig.Main200.eSaveNames.eUseTagAsDescr), "False", CompareMethod.Text) <> 0 And TagName IsNot Nothing Then
                                    'Tag name.  need to get rid of the names of the parents, not going to do this yet though
                                    'Make sure to set the innertext and see if it works.  If not error message is okay
                                    'The name is the Tagname
                                    AddSlotInfoText(IcarusObj, "CpItemDescription", TagName.InnerText)

                                    TagName = Nothing
                                Else
                                    AddSlotInfoText(IcarusObj, "CpItemDescription", sName)
                                End If

                                bOK = (IcarusObj.Commit <> 0)
                            End If
                        End If

                        If Not bOK Then
                            ' A failed create or commit ends this level with False, skipping the
                            ' node's children and the siblings after it.
                            Return False
                        End If
                    End If
                End If


                'Depending on which sheet this is, call the Equipment processing next.
                Select Case ProcessObjectType
                    Case eProcessObjectType.eProcessArea
                        ' The area object, whether opened or newly created, is passed as AreaObj
                        ' so that equipment is created under it.
                        ProcessChildNodes(node, eProcessObjectType.eProcessEquipmentTypes, , , IcarusObj)
                    Case eProcessObjectType.eProcessEquipmentTypes
                        ' The type name goes down as the equipment subclass, and the inherited
                        ' area object goes with it.
                        ProcessChildNodes(node, eProcessObjectType.eProcessEquipment, , sName, AreaObj)
                    Case eProcessObjectType.eProcessEquipment
                        Call ProcessSingleEquipment(node, IcarusObj)
                        ' Slots written by ProcessSingleEquipment take effect in Icarus only
                        ' through this commit.
                        IcarusObj.Commit()
                End Select
                IcarusObj = Nothing
            End If
        Next node

        Return True
    End Function

    ''' <summary>
    ''' Counts every element below ParentNode, excluding ParentNode itself, for use as the status
    ''' bar total. For example, one area holding one type with two equipment nodes of three slots
    ''' each gives 1 + 1 + 2 + 6 = 10.
    ''' </summary>
    Private Function lGetNumberOfNodes(ByRef ParentNode As System.Xml.XmlNode) As Integer
        Dim lVal As Integer
        Dim DomNode As System.Xml.XmlNode

        For Each DomNode In ParentNode.ChildNodes
            If DomNode.NodeType = System.Xml.XmlNodeType.Element Then
                lVal = lVal + 1 + lGetNumberOfNodes(DomNode)
            End If
        Next Domnode

        lGetNumberOfNodes = lVal
    End Function

    ''' <summary>
    ''' Returns False when Initialize fails and no Icarus system ProgID is configured. While one is
    ''' configured, the user is asked to retry, and Cancel returns False.
    ''' </summary>
    Private Function bMakeSureIcarusIsUp(ByRef Icarus As ICAPICOM.System) As Boolean
        Dim bOK As Boolean
        Dim bCancel As Boolean
        Dim sMessage As String
        Dim sComProgID As String
        Dim sCurrentProduct As String
        Dim rkey As Microsoft.Win32.RegistryKey
        Dim sRegKey As String = String.Format("Software\AspenTech\Aspen Icarus Products\{0}\", "40.0")
        Dim args() As String

        bOK = False

        'Sets the current product on some systems to EED. This may be because these systems have more than one registered
        'product on them. This makes sure it updates it to the right product type.

        args = Environment.GetCommandLineArgs()
        Dim currentproduct As String = ""

        ' args(0) is the program path, so a length of 3 means exactly two user arguments, and the
        ' second one names the product. Any other count leaves it empty, and the registry is not
        ' changed.
        If args.Length = 3 Then currentproduct = args(2)

        Try
            ' The key is opened writable so that the Current Product value can be replaced.
            rkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sRegKey, True)
            If rkey IsNot Nothing Then
                sCurrentProduct = rkey.GetValue("Current Product")
                ' The value is written only when a product was given and it differs from the
                ' stored one.
                If sCurrentProduct <> currentproduct And currentproduct <> "" Then
                    rkey.SetValue("Current Product", currentproduct)
                End If
                rkey.Close()
                rkey = Nothing
            End If

        Catch ex As Exception
            ' A registry failure is shown as a warning, and startup still goes on to Initialize.
            MessageBox.Show(ex.Message, "Registry Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)

        End Try

        Do While (True)
            ' Initialize returns nonzero on success, which is the only way to leave the loop with
            ' True.
            If Icarus.Initialize() <> 0 Then
                Exit Do
            End If
            bCancel = False
            sComProgID = gSP3DiConfig.sGetAttributeAtEnum(SP3DIConfig.Main200.eSaveNames.eIcarusSystem)

            ' Without a configured system ProgID there is no retry prompt, and the first failure
            ' returns False.
            If sComProgID <> "" Then
                sMessage = "Failed to Initialize Icarus!"
                bCancel = (MessageBox.Show(sMessage, "Initialize Error", MessageBoxButtons.RetryCancel, MessageBoxIcon.Exclamation) = DialogResult.Cancel)
            Else
                bCancel = True
            End If

            If bCancel Then Return bOK
        Loop ' Do While
        bOK = True
        Return bOK
    End Function

    ''' <summary>
    ''' Requires gobjXMLDoc and a loaded gSP3DiConfig. It reads the user, project name and password
    ''' from the configuration, makes sure Icarus is up, logs in, opens the project and loads its
    ''' units, then walks the tree from the IcarusInputData root. The status bar and log file are
    ''' closed and released only when the project opened, and the system is terminated whenever the
    ''' login succeeded.
    ''' </summary>
    Private Sub LoadXMLDocBackEnd()
        Dim sUserName As String
        Dim sProjectName As String
        Dim sProjectPassword As String
        Dim IDXSystem As ICAPICOM.System
        Dim IDXProject As ICAPICOM.Project
        Dim lPassCode As Integer
        Dim bOK As Boolean
        Dim AskScan As SP3DIConfig.Main200.eAskScan
        Dim lTotalNumNodes As Integer

        If Not GetElementNode() Then Exit Sub

        'Set some variables in the config file

        sUserName = gSP3DiConfig.sGetAttributeAtEnum(SP3DIConfig.Main200.eSaveNames.eUsername)
        sProjectName = gSP3DiConfig.sGetAttributeAtEnum(SP3DIConfig.Main200.eSaveNames.ePROJECTNAME)
        sProjectPassword = gSP3DiConfig.sGetAttributeAtEnum(SP3DIConfig.Main200.eSaveNames.eProjectPW)

        IDXSystem = New ICAPICOM.System
        IDXProject = New ICAPICOM.Project

        If Not bMakeSureIcarusIsUp(IDXSystem) Then
            Return
        End If

        AskScan = gSP3DiConfig.AskScan

        bOK = (IDXSystem.Login(sUserName, lPassCode) <> 0)
        IDXSystem.KeyCode = "YOUR-ICARUS-KEY-CODE"

        If bOK Then
            'Now lets Dive in and do the converting
            If IDXProject.Open(IDXSystem, sProjectName, sProjectPassword) <> 0 Then
                Call IDXProject.LoadUnits()
                ' The element count sets the status bar range for the load phase.
                lTotalNumNodes = lGetNumberOfNodes(gElementNode)
                gStatusBar.Initialize(lTotalNumNodes, "Loading XML data into Icarus")
                gStatusBar.Show()

                Call ProcessChildNodes(gElementNode, eProcessObjectType.eProcessArea, IDXProject)
                gStatusBar.bAllowUnload = True

                gStatusBar.Close()
                gStatusBar = Nothing

                ' The log is shown after the load, so every message written during the walk is
                ' visible to the user.
                gLogFile.ViewLogFile()
                gLogFile = Nothing
            End If

            bOK = (IDXSystem.Terminate() <> 0)
        End If

        IDXProject = Nothing
        IDXSystem = Nothing

    End Sub

    ''' <summary>
    ''' Builds gobjXMLDoc from the configured workbooks. It retries the configuration check until it
    ''' passes or the user cancels. Then, for each sheet index, it goes through the sheet types,
    ''' opens each workbook read-only and hands the start cell of the chosen worksheet to
    ''' PopulateSheetCache, stopping at the first failure. The result is True only when the last
    ''' PopulateSheetCache call succeeded.
    ''' </summary>
    Private Function ConvertExcelToXML() As Boolean
        Dim Excel_app As Microsoft.Office.Interop.Excel.Application = New Microsoft.Office.Interop.Excel.Application
        Dim bk As Microsoft.Office.Interop.Excel.Workbook
        Dim sh As Microsoft.Office.Interop.Excel.Worksheet
        Dim Range As Microsoft.Office.Interop.Excel.Range

        Dim FileName As String
        Dim sName As String
        Dim lSheetNum As Integer
        Dim bOK As Boolean
        Dim sMessage As String
        Dim lFirstRow As Integer
        Dim lNumSheetsEachFile As Integer
        Dim bHasMultipleSheets As Boolean
        Dim SheetType As SP3DIConfig.Main200.eGetSheetType
        Dim bFirst As Boolean
        Dim bAllOK As Boolean
        Dim bFilesFound As Boolean

        'The Excel Close method of "Save" didn't work even though the
        'Close shows it was dirty, so a save is done before we quit.

        bFirst = True
        bAllOK = False

        'Systems that use 0,5 instead of 0.5 as a decimal separator
        'could cause problems with number to string conversions.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.CreateSpecificCulture("en-US")

        With gSP3DiConfig
            ' Repeats until the configured folder, a non-zero sheet count and every general-values
            ' workbook are all present, or the user cancels.
            Do
                gsFolderContainingSheets = .sGetAttributeAtEnum(SP3DIConfig.Main200.eSaveNames.eExcelDirecotry)

                bOK = True
                ' Reset on each pass, so a count setting that is missing or not numeric gives 0
                ' and counts as a configuration error.
                lNumSheetsEachFile = 0
                On Error Resume Next
                lNumSheetsEachFile = Val(.sGetAttributeAtEnum(SP3DIConfig.Main200.eSaveNames.eNumSPR))
                On Error GoTo 0

                If lNumSheetsEachFile = 0 Then
                    bOK = False
                Else
                    For lSheetNum = 0 To lNumSheetsEachFile - 1
                        ' Only the general-values workbook of each index is checked for existence
                        ' at this point.
                        FileName = gsFolderContainingSheets & "\" & .sGetSpreadsheetName(lSheetNum, SP3DIConfig.Main200.eGetSheetType.eProcessGeneralSprValues)
                        If Not FileExists(FileName) Then
                            bOK = False
                            ' Jumps past bFilesFound straight to the retry prompt.
                            GoTo Continue_Loop
                        End If
                    Next lSheetNum
                    bFilesFound = True
                End If
Continue_Loop:
                ' Retry reads the settings from gSP3DiConfig again. Cancel quits Excel and returns
                ' False before any XML is built.
                If Not bOK Then
                    sMessage = "The spreadsheets defined in the configuration files were not valid."
                    If MessageBox.Show(sMessage, "Configuration Error", MessageBoxButtons.RetryCancel, MessageBoxIcon.Exclamation) = DialogResult.Cancel Then
                        Excel_app.Quit()
                        Return False
                    End If
                End If
            Loop While Not bOK

            sName = gSP3DiConfig.sGetAttributeAtEnum(SP3DIConfig.Main200.eSaveNames.eSprSheetName)
            For lSheetNum = 0 To lNumSheetsEachFile - 1

                ' The For loop steps through every enum value from general values to pipe fitting
                ' values, in order.
                For SheetType = SP3DIConfig.Main200.eGetSheetType.eProcessGeneralSprValues To SP3DIConfig.Main200.eGetSheetType.eProcessPipeFittingValues
                    FileName = .sGetSpreadsheetName(lSheetNum, SheetType)

                    If FileName = "" Then
                        Exit For    'Instrumentation does not have a pipe fitting values sheet
                    End If
                    FileName = gsFolderContainingSheets & "\" & FileName

                    ' Created once for each conversion, with a new clsAreas, so every workbook appends
                    ' under a single IcarusInputData root.
                    If bFirst Then
                        bFirst = False
                        mAreas = New clsAreas
                        gobjXMLDoc = New Xml.XmlDocument
                        With gobjXMLDoc
                            .PreserveWhitespace = True
                            Call .AppendChild(.CreateProcessingInstruction("xml", " version=""1.0"" encoding=""UTF-8"""))
                            gElementNode = .CreateElement("IcarusInputData")
                            AddAttribute(gElementNode, "xml:space", "preserve")

                            Call .AppendChild(gElementNode)
                        End With
                    End If

                    ' Opened with link updating off and read-only, so Close(False) discards
                    ' nothing of value.
                    bk = Excel_app.Workbooks.Open(FileName, 0, True)
                    lFirstRow = 0

                    'Define the starting number
                    On Error Resume Next
                    lFirstRow = Val(.sGetAttributeAtEnum(SP3DIConfig.Main200.eSaveNames.eFirstRow))  'Reserved for multiple areas in single file
                    bHasMultipleSheets = .bHasMultipleSheets(lSheetNum)

                    If bHasMultipleSheets Then
                        For Each sh In bk.Sheets
                            ' Worksheets whose names begin with "$" are passed over.
                            If StrComp(Left(sh.Name, 1), "$", CompareMethod.Binary) <> 0 Then
                                'Skip the first Where Clause
                                Range = sh.Cells(lFirstRow, 1)
                                ' Only the pipe fitting sheet type turns on pipe-fitting handling
                                ' in ProcessSheet.
                                bAllOK = PopulateSheetCache(Range, SheetType = SP3DIConfig.Main200.eGetSheetType.eProcessPipeFittingValues)
                                Range = Nothing
                                sh = Nothing

                                If Not bAllOK Then
                                    Exit For
                                End If
                            End If
                        Next sh
                        bk.Close(False)
                        ' When the index has multiple sheets, only the first sheet type's workbook
                        ' is read for it, because this leaves the sheet type loop.
                        Exit For
                    Else
                        ' Write out elements
                        If sName = "" Then
                            ' A blank sheet-name setting selects the first worksheet of each
                            ' workbook.
                            sh = bk.Sheets(1)
                            On Error GoTo 0
                            If sh Is Nothing Then
                                sMessage = "The spreadsheet: " & FileName & vbCr & "does not have any worksheets defined. " & vbCr & "Please correct the spreadsheet"
                                MessageBox.Show(sMessage, "Spreadsheet Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                                Excel_app.Quit()
                                Return False
                            End If
                        Else
                            sh = bk.Sheets(sName)
                            On Error GoTo 0

                            If sh Is Nothing Then
                                sMessage = "The spreadsheet: " & FileName & vbCr & "does not have a worksheet called: " & sName & vbCr & "either change the configuration file, or correct the spreadsheet"
                                MessageBox.Show(sMessage, "Spreadsheet Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                                Excel_app.Quit()
                                Return False
                            End If
                        End If

                        Range = sh.Cells(lFirstRow, 1)
                        bAllOK = PopulateSheetCache(Range, SheetType = SP3DIConfig.Main200.eGetSheetType.eProcessPipeFittingValues)

                        Range = Nothing
                        sh = Nothing

                        ' Closed without saving. The workbook was opened read-only, and its data
                        ' is already held in mAreas.
                        bk.Close(False)
                        If Not bAllOK Then
                            Exit For
                        End If

                    End If
                Next SheetType
                ' A failed sheet also stops the remaining sheet indexes.
                If Not bAllOK Then Exit For
            Next lSheetNum


            If bAllOK Then
                ' When ExcelDump is "True" in any letter case, the built document is written to
                ' ExcelDump.xml in the Excel folder.
                If StrComp(.sGetAttributeAtEnum(SP3DIConfig.Main200.eSaveNames.ExcelDump), "True", CompareMethod.Text) = 0 Then
                    gobjXMLDoc.Save(.sGetAttributeAtEnum(SP3DIConfig.Main200.eSaveNames.eExcelDirecotry) & "\ExcelDump.xml")
                End If
            End If
        End With

        Excel_app.Quit()
        bk = Nothing

        Excel_app = Nothing
        If Not bAllOK Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Returns the result of mAreas.ProcessSheet for the sheet that starts at rFirstAtt, passing on
    ''' the pipe-fitting flag unchanged.
    ''' </summary>
    Private Function PopulateSheetCache(ByRef rFirstAtt As Microsoft.Office.Interop.Excel.Range, Optional ByRef bProcessingPipeFittings As Boolean = False) As Boolean
        Dim bAllOK As Boolean

        bAllOK = False
        ' ConvertExcelToXML makes mAreas new with each conversion's document, so every sheet from
        ' every workbook of that conversion accumulates into the same clsAreas.
        If Not mAreas.ProcessSheet(rFirstAtt, bProcessingPipeFittings) Then
        Else
            bAllOK = True
        End If
        Return bAllOK
    End Function

    ''' <summary>
    ''' These single-install classes are filled as one bulk object by ProcessBulkInfo: Adjustment,
    ''' PipeGeneral, Civil, Steel, Electrical, Insulation and Paint.
    ''' </summary>
    Private Function IsSingleInstallBulkClass(ByRef lBulkType As Integer) As Boolean
        Select Case lBulkType
            Case ICAPICOM.icObjectClassType.icClassInstallBulkAdjustment,
                ICAPICOM.icObjectClassType.icClassInstallBulkPipeGeneral,
                ICAPICOM.icObjectClassType.icClassInstallBulkCivil,
                ICAPICOM.icObjectClassType.icClassInstallBulkSteel,
                ICAPICOM.icObjectClassType.icClassInstallBulkElectrical,
                ICAPICOM.icObjectClassType.icClassInstallBulkInsulation,
                ICAPICOM.icObjectClassType.icClassInstallBulkPaint

                Return True
            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    ''' These set classes hold one named entry per item number in ProcessBulkInfo: SetAddition,
    ''' SetPipeItem, SetDuct and SetInstrumentation.
    ''' </summary>
    Private Function IsInstallBulkSetClass(ByRef lBulkType As Integer) As Boolean
        Select Case lBulkType
            Case ICAPICOM.icObjectClassType.icClassInstallBulkSetAddition,
                ICAPICOM.icObjectClassType.icClassInstallBulkSetPipeItem,
                ICAPICOM.icObjectClassType.icClassInstallBulkSetDuct,
                ICAPICOM.icObjectClassType.icClassInstallBulkSetInstrumentation

                Return True
            Case Else
                Return False
        End Select
    End Function

End Class
End Namespace
