Option Strict Off
Option Explicit On
Imports System.Xml
Module modGlobals

    Public gSP3DiConfigDir As String
    Public gsFolderContainingSheets As String
    Public gSP3DiConfig As SP3DIConfig.Main200
    Public gobjXMLDoc As XmlDocument
    Public gElementNode As XmlNode

    Private mStatusBar As frmStatusBar
    Private mLogFile As clsLogfile

    Public Structure tOtherAttributes
        Public sName As String
        Public sUnits As String
        Public sValue As String
        Public sAttributeType As String
    End Structure

    Public Enum eAttributeType
        eText
        eNotText
    End Enum

    Public Enum eSpecialAttributeType
        eNotSpecial
        eValveFittingsXType
        eValveFittingsXCount
    End Enum

    ' clsAttribute adds 2 for a minimum and 4 for a maximum to eUnableTo, giving 1, 3, 5 or 7.
    Public Enum eFoundMinMax
        eNo = 0
        eUnableTo = 1
        eHasEnumeration = 8
    End Enum

    ' Like an "As New" global: a use after it was set to Nothing gets a fresh instance.
    Public Property gStatusBar As frmStatusBar
        Get
            If mStatusBar Is Nothing Then mStatusBar = New frmStatusBar
            Return mStatusBar
        End Get
        Set(ByVal Value As frmStatusBar)
            mStatusBar = Value
        End Set
    End Property

    Public Property gLogFile As clsLogfile
        Get
            If mLogFile Is Nothing Then mLogFile = New clsLogfile
            Return mLogFile
        End Get
        Set(ByVal Value As clsLogfile)
            mLogFile = Value
        End Set
    End Property

    Public Function FileExists(ByVal sFile As String) As Boolean
        Return IO.File.Exists(sFile)
    End Function

    ''' <summary>
    ''' "" when the attribute is absent.
    ''' </summary>
    Public Function sGetAttributeValue(ByVal node As XmlNode, ByVal sName As String) As String
        Dim attribute As XmlNode = node.Attributes?.GetNamedItem(sName)
        Return If(attribute Is Nothing, "", attribute.Value)
    End Function

    ''' <summary>
    ''' Sets or replaces the attribute; a prefixed name such as "xml:space" works too.
    ''' </summary>
    Public Sub AddAttribute(ByVal node As XmlNode, ByVal sName As String, ByVal sValue As String)
        CType(node, XmlElement).SetAttribute(sName, sValue)
    End Sub

    ''' <summary>
    ''' True when parent has a child element named sNodeName (whose sAttributeName attribute is
    ''' sAttributeValue, when an attribute name is given); node is then set to it.
    ''' </summary>
    Public Function bGetNode(ByVal parent As XmlNode, ByVal sNodeName As String, ByRef node As XmlNode, ByVal sAttributeName As String, ByVal sAttributeValue As String) As Boolean
        For Each child As XmlNode In parent.ChildNodes
            If child.NodeType = XmlNodeType.Element AndAlso StrComp(child.Name, sNodeName, CompareMethod.Text) = 0 Then
                If sAttributeName = "" OrElse StrComp(sGetAttributeValue(child, sAttributeName), sAttributeValue, CompareMethod.Text) = 0 Then
                    node = child
                    Return True
                End If
            End If
        Next child
        Return False
    End Function

End Module
