Imports System.Windows.Forms
Imports BririNo.SP3DIBack
Imports Xunit

Public Class MessageTests

    <Fact>
    Public Sub AMissingWorkbookAsksToRetryAndCancelLoadsNothing()
        Dim sDir As String = sNewFolder("eProcessGeneralSprValues=Missing.xlsx")
        Dim objMain As New clsMain200
        objMain.SetIniFileDir(sDir)
        Using answerer As New clsDialogAnswerer(DialogResult.Retry, DialogResult.Cancel)
            objMain.PerformConversion()
            Assert.Equal({"Configuration Error", "Configuration Error"}, answerer.Captions)
        End Using
        Assert.False(IO.File.Exists(IO.Path.Combine(sDir, "Example.xml")))
    End Sub

End Class
