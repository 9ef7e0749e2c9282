' Stand-in for the estimating system's ICAPICOM interop. It does not rebuild the system: each
' project is one plain XML file, <name>.xml, in the folder that ICARUS_PROJECT_DIR names (the
' current folder when it is unset), and the attribute definitions come from Attributes.xml in that
' folder when it exists.
Imports System.Xml

Public Enum icObjectClassType
    icClassProjectArea = 1
    icClassProjectComponent = 2
    icClassInstallBulkAdjustment = 7105
    icClassInstallBulkAddition = 7115
    icClassInstallBulkPipeGeneral = 7125
    icClassInstallBulkPipeItem = 7135
    icClassInstallBulkDuct = 7145
    icClassInstallBulkCivil = 7155
    icClassInstallBulkSteel = 7165
    icClassInstallBulkInstrumentation = 7175
    icClassInstallBulkElectrical = 7185
    icClassInstallBulkInsulation = 7195
    icClassInstallBulkPaint = 7205
    icClassInstallBulkSetAddition = 7305
    icClassInstallBulkSetPipeItem = 7315
    icClassInstallBulkSetDuct = 7325
    icClassInstallBulkSetInstrumentation = 7335
End Enum

Friend Module modFolder
    Friend Function sProjectFolder() As String
        Dim sFolder As String = Environment.GetEnvironmentVariable("ICARUS_PROJECT_DIR")
        Return If(String.IsNullOrEmpty(sFolder), Global.System.IO.Directory.GetCurrentDirectory(), sFolder)
    End Function
End Module

Public Class System
    ''' <summary>
    ''' Kept and never checked.
    ''' </summary>
    Public Property KeyCode As String

    ''' <summary>
    ''' 0, a system that is not up, when the projects folder does not exist.
    ''' </summary>
    Public Function Initialize() As Integer
        Return If(Global.System.IO.Directory.Exists(sProjectFolder()), 1, 0)
    End Function

    ''' <summary>
    ''' A plain sign-in stand-in: every user is let in.
    ''' </summary>
    Public Function Login(ByVal sUser As String, ByRef lPassCode As Integer) As Integer
        Return 1
    End Function

    Public Function Terminate() As Integer
        Return 1
    End Function
End Class

Public Class Project
    Friend Doc As XmlDocument
    Friend File As String

    Public Function Open(ByVal ICSystem As System, ByVal sName As String, ByVal sPassword As String) As Integer
        File = Global.System.IO.Path.Combine(sProjectFolder(), sName & ".xml")
        Doc = New XmlDocument
        If Global.System.IO.File.Exists(File) Then
            Doc.Load(File)
        Else
            Doc.AppendChild(Doc.CreateElement("Project")).Attributes.Append(Doc.CreateAttribute("Name")).Value = sName
        End If
        Return 1
    End Function

    Public Sub LoadUnits()
    End Sub
End Class

Public Class ICObject
    Private mNode As XmlElement
    Private mProject As Project

    Private Function FindChild(ByVal sElement As String, ByVal sName As String, Optional ByVal lClass As icObjectClassType = 0) As XmlElement
        For Each child As XmlElement In mNode.SelectNodes(sElement)
            If child.GetAttribute("Name") = sName And (lClass = 0 Or child.GetAttribute("Class") = lClass.ToString()) Then Return child
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Parent is a Project or an ICObject; anything else has no children.
    ''' </summary>
    Private Shared Function ParentOf(ByVal Parent As Object) As ICObject
        Dim objProject As Project = TryCast(Parent, Project)
        If objProject IsNot Nothing Then Return New ICObject With {.mNode = objProject.Doc.DocumentElement, .mProject = objProject}
        Return TryCast(Parent, ICObject)
    End Function

    Public Function Open(ByVal sName As String, ByVal lClass As icObjectClassType, ByVal Parent As Object, Optional ByVal sSubType As String = "") As Integer
        Dim objParent As ICObject = ParentOf(Parent)
        If objParent Is Nothing Then Return 0
        mProject = objParent.mProject
        mNode = objParent.FindChild("Object", sName, lClass)
        Return Open()
    End Function

    ''' <summary>
    ''' Opens an entry that Entry returned.
    ''' </summary>
    Public Function Open() As Integer
        Return If(mNode Is Nothing, 0, 1)
    End Function

    ''' <summary>
    ''' 0 when the parent already holds an object of that class and name.
    ''' </summary>
    Public Function Create(ByVal sName As String, ByVal lClass As icObjectClassType, ByVal Parent As Object, Optional ByVal sSubType As String = "") As Integer
        If Open(sName, lClass, Parent) <> 0 Or mProject Is Nothing Then Return 0
        mNode = ParentOf(Parent).mNode.AppendChild(mProject.Doc.CreateElement("Object"))
        mNode.SetAttribute("Class", lClass.ToString())
        mNode.SetAttribute("Name", sName)
        mNode.SetAttribute("SubType", sSubType)
        Return 1
    End Function

    Public Function IsEntry(ByVal sName As String) As Integer
        Return If(FindChild("Entry", sName) Is Nothing, 0, 1)
    End Function

    Public Function AddEntry(ByVal sName As String) As Integer
        If IsEntry(sName) <> 0 Then Return 0
        mNode.AppendChild(mProject.Doc.CreateElement("Entry")).Attributes.Append(mProject.Doc.CreateAttribute("Name")).Value = sName
        Return 1
    End Function

    Public Function Entry(ByVal sName As String) As ICObject
        Return New ICObject With {.mNode = FindChild("Entry", sName), .mProject = mProject}
    End Function

    Private Function SlotNode(ByVal sSlot As String) As XmlElement
        Dim node As XmlElement = FindChild("Slot", sSlot)
        If node Is Nothing Then
            node = mNode.AppendChild(mProject.Doc.CreateElement("Slot"))
            node.SetAttribute("Name", sSlot)
        End If
        Return node
    End Function

    ''' <summary>
    ''' A slot's text.
    ''' </summary>
    Public WriteOnly Property Item(ByVal sSlot As String) As String
        Set(ByVal sValue As String)
            SlotNode(sSlot).SetAttribute("Value", sValue)
        End Set
    End Property

    ''' <summary>
    ''' A slot's number, stored with the units as given.
    ''' </summary>
    Public WriteOnly Property ValueWithConversion(ByVal sSlot As String, ByVal sUnits As String) As Double
        Set(ByVal dValue As Double)
            SlotNode(sSlot).SetAttribute("Value", dValue.ToString(Globalization.CultureInfo.InvariantCulture))
            SlotNode(sSlot).SetAttribute("Units", sUnits)
        End Set
    End Property

    Public ReadOnly Property Name As String
        Get
            Return mNode.GetAttribute("Name")
        End Get
    End Property

    ''' <summary>
    ''' The attribute definitions of Attributes.xml: &lt;A Name Mi Ma&gt; holding nested &lt;SO Entry&gt;.
    ''' </summary>
    Public ReadOnly Property [As] As [As]
        Get
            Dim definitions As New [As]
            Dim sFile As String = Global.System.IO.Path.Combine(sProjectFolder(), "Attributes.xml")
            If Global.System.IO.File.Exists(sFile) Then
                Dim doc As New XmlDocument
                doc.Load(sFile)
                For Each node As XmlElement In doc.DocumentElement.SelectNodes("A")
                    definitions.Add(New A With {.Name = node.GetAttribute("Name"), .Mi = node.GetAttribute("Mi"), .Ma = node.GetAttribute("Ma"), .SOs = SOs.Read(node)})
                Next
            End If
            Return definitions
        End Get
    End Property

    ''' <summary>
    ''' Writes the whole project file.
    ''' </summary>
    Public Function Commit() As Integer
        mProject.Doc.Save(mProject.File)
        Return 1
    End Function
End Class

Public Class Slot
    Public Value As String

    Public ReadOnly Property IsValid As Integer
        Get
            Return If(Trim(Value) = "", 0, 1)
        End Get
    End Property
End Class

Public Class [As]
    Inherits List(Of A)
End Class

Public Class A
    Public Name As String
    Public Mi As String
    Public Ma As String
    Public SOs As SOs

    Public ReadOnly Property HasScrollOptions As Integer
        Get
            Return SOs.Count
        End Get
    End Property
End Class

Public Class SOs
    Inherits List(Of SO)

    Friend Shared Function Read(ByVal node As XmlElement) As SOs
        Read = New SOs
        For Each child As XmlElement In node.SelectNodes("SO")
            Read.Add(New SO With {.Entry = child.GetAttribute("Entry"), .SubScroll = Read(child)})
        Next
    End Function
End Class

Public Class SO
    Public Entry As String
    Public SubScroll As SOs

    Public ReadOnly Property HasSubScroll As Boolean
        Get
            Return SubScroll.Count > 0
        End Get
    End Property
End Class
