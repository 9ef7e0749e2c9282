Option Strict Off
Option Explicit On
Namespace Global.AspenIcarus.SP3DIConfig
''' <summary>
''' The loader's configuration: one INI file, SP3DIConfig.ini, read from the folder given to
''' SetIniFileNames, or from the folder of the running assembly when none is given. Its
''' [Settings] keys are the eSaveNames member names. Sections and keys compare without case.
''' </summary>
Public Class Main200

    Public Enum eSaveNames
        eUsername
        ePROJECTNAME
        eProjectPW
        eIcarusSystem
        eUseTagAsDescr
        eExcelDirecotry
        eNumSPR
        eSprSheetName
        eFirstRow
        ExcelDump
        eBaseColumn
        eTitleRowOffset
        eUnitsRowOffset
        eEquipmentTypeName
        eUseStaticCompName
        eStaticCompName
    End Enum

    Public Enum eGetSheetType
        eProcessGeneralSprValues
        eProcessPipeFittingValues
    End Enum

    Public Enum eAskScan
        eNo
        eYes
    End Enum

    Public AskScan As eAskScan

    Private msIniFileDir As String
    Private mSections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    Public Sub SetIniFileNames(ByVal sDir As String)
        msIniFileDir = sDir
    End Sub

    Public Sub Load()
        Dim sDir As String = msIniFileDir
        Dim sSection As Dictionary(Of String, String) = Nothing
        Dim i As Integer
        If sDir Is Nothing Then sDir = IO.Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath)
        mSections.Clear()
        For Each sLine As String In IO.File.ReadAllLines(IO.Path.Combine(sDir, "SP3DIConfig.ini"))
            sLine = Trim(sLine)
            If sLine.StartsWith("[") And sLine.EndsWith("]") Then
                sSection = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                mSections(Trim(Mid(sLine, 2, Len(sLine) - 2))) = sSection
            ElseIf sLine <> "" And Not sLine.StartsWith(";") And sSection IsNot Nothing Then
                ' A key with no "=" is set to "".
                i = InStr(sLine, "=")
                If i = 0 Then i = Len(sLine) + 1
                sSection(Trim(Left(sLine, i - 1))) = Trim(Mid(sLine, i + 1))
            End If
        Next sLine
    End Sub

    ''' <summary>
    ''' True when the section holds the key; sValue is then its value, else "".
    ''' </summary>
    Private Function bGetValue(ByVal sSection As String, ByVal sKey As String, ByRef sValue As String) As Boolean
        Dim keys As Dictionary(Of String, String) = Nothing
        bGetValue = mSections.TryGetValue(sSection, keys) AndAlso keys.TryGetValue(Trim(sKey), sValue)
        If Not bGetValue Then sValue = ""
    End Function

    Private Function sGetValue(ByVal sSection As String, ByVal sKey As String) As String
        sGetValue = ""
        bGetValue(sSection, sKey, sGetValue)
    End Function

    ''' <summary>
    ''' "" when the setting is unset.
    ''' </summary>
    Public Function sGetAttributeAtEnum(ByVal SaveName As eSaveNames) As String
        Return sGetValue("Settings", SaveName.ToString())
    End Function

    ''' <summary>
    ''' The file of workbook n ([Workbook0], [Workbook1], ...) for the sheet type, or "" when it has
    ''' none.
    ''' </summary>
    Public Function sGetSpreadsheetName(ByVal n As Integer, ByVal SheetType As eGetSheetType) As String
        Return sGetValue("Workbook" & n, SheetType.ToString())
    End Function

    Public Function bHasMultipleSheets(ByVal n As Integer) As Boolean
        Return StrComp(sGetValue("Workbook" & n, "MultipleSheets"), "True", CompareMethod.Text) = 0
    End Function

    Public Function bIgnoreColumn(ByVal sHeading As String) As Boolean
        Return bGetValue("IgnoreColumns", sHeading, "")
    End Function

    Public Function bConvertAttributeName(ByVal sHeading As String, ByRef sInternalName As String) As Boolean
        Return bGetValue("AttributeNames", sHeading, sInternalName)
    End Function

    ''' <summary>
    ''' sType is "Value" or "Text".
    ''' </summary>
    Public Function bGetDefaultAttributeType(ByVal sHeading As String, ByRef sType As String) As Boolean
        Return bGetValue("AttributeTypes", sHeading, sType)
    End Function

    ''' <summary>
    ''' A heading's enum mapping is its own section, [Enum:heading], of cell value = converted value.
    ''' </summary>
    Public Function bDoesAttributeHaveEnumMapping(ByVal sHeading As String) As Boolean
        Return mSections.ContainsKey("Enum:" & Trim(sHeading))
    End Function

    Public Function bConvertEnum(ByVal sHeading As String, ByVal sValue As String, ByRef sConverted As String) As Boolean
        Return bGetValue("Enum:" & Trim(sHeading), sValue, sConverted)
    End Function

    ''' <summary>
    ''' [AreaAttributes] name = attribute type, units, value.
    ''' </summary>
    Public Function sGetDefaultAreaAttribute(ByVal sName As String, ByRef sAttributeType As String, ByRef sUnits As String, ByRef sValue As String) As Boolean
        Dim sParts() As String
        If Not bGetValue("AreaAttributes", sName, sValue) Then Return False
        sParts = Split(sValue, ",", 3)
        ReDim Preserve sParts(2)
        sAttributeType = Trim(sParts(0))
        sUnits = Trim(sParts(1))
        sValue = Trim(sParts(2))
        Return True
    End Function

End Class
End Namespace
