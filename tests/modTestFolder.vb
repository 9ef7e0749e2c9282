Imports System.IO
Imports System.Xml
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Friend Module modTestFolder

    ''' <summary>
    ''' A new folder that holds the test workbooks and the example configuration, pointed at that
    ''' folder and changed by the given "key=value" lines. The stand-in keeps its projects there.
    ''' </summary>
    Function sNewFolder(ParamArray sSettings() As String) As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim sData As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
        Directory.CreateDirectory(sDir)
        For Each sFile As String In Directory.GetFiles(sData)
            File.Copy(sFile, Path.Combine(sDir, Path.GetFileName(sFile)))
        Next
        Dim sLines As New List(Of String)(File.ReadAllLines(Path.Combine(sDir, "SP3DIConfig.ini")))
        For Each sSetting As String In sSettings.Concat({"eExcelDirecotry=" & sDir})
            Dim sKey As String = sSetting.Split("="c)(0) & "="
            Dim i As Integer = sLines.FindIndex(Function(s) s.StartsWith(sKey))
            If i < 0 Then sLines.Add(sSetting) Else sLines(i) = sSetting
        Next
        File.WriteAllLines(Path.Combine(sDir, "SP3DIConfig.ini"), sLines)
        Environment.SetEnvironmentVariable("ICARUS_PROJECT_DIR", sDir)
        Return sDir
    End Function

    ''' <summary>
    ''' Runs a job. A clean run asks nothing, so a question, such as whether to view the error
    ''' log, is answered No and fails the test.
    ''' </summary>
    Sub RunWithoutQuestions(ByVal job As Action)
        Using answerer As New clsDialogAnswerer(Windows.Forms.DialogResult.No)
            job()
            Xunit.Assert.Empty(answerer.Captions)
        End Using
    End Sub

    ''' <summary>
    ''' A clsMain200 as a host makes it, pointed at the configuration in sDir.
    ''' </summary>
    Function objMainFor(ByVal sDir As String) As SP3DIBack.clsMain200
        objMainFor = New SP3DIBack.clsMain200
        objMainFor.SetIniFileDir(sDir)
    End Function

    Function LoadXml(ByVal sFile As String) As XmlDocument
        LoadXml = New XmlDocument
        LoadXml.Load(sFile)
    End Function

End Module

''' <summary>
''' While it lives, answers each message box that opens by clicking the button for the next of the
''' given answers, as a user would, and keeps each box's caption.
''' </summary>
Friend Class clsDialogAnswerer
    Implements IDisposable

    Private WithEvents mTimer As New Windows.Forms.Timer With {.Interval = 50, .Enabled = True}
    Private ReadOnly mAnswers As Queue(Of Windows.Forms.DialogResult)
    Public ReadOnly Captions As New List(Of String)

    Public Sub New(ParamArray answers() As Windows.Forms.DialogResult)
        mAnswers = New Queue(Of Windows.Forms.DialogResult)(answers)
    End Sub

    Private Sub mTimer_Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
        Dim dialog = Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).FirstOrDefault(Function(f) f.Modal)
        If dialog Is Nothing Then Return
        Captions.Add(dialog.Text)
        Dim answer = mAnswers.Dequeue()
        dialog.Controls.OfType(Of Windows.Forms.Button).First(Function(b) b.Text.Replace("&", "") = answer.ToString()).PerformClick()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
    End Sub
End Class
