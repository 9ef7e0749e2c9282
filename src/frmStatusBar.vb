Option Strict Off
Option Explicit On
Friend Class frmStatusBar
    Inherits System.Windows.Forms.Form

    ' The user cannot close the form while this is False.
    Public bAllowUnload As Boolean

    Private ReadOnly mProgressBar As New ProgressBar With {.Dock = DockStyle.Fill}

    Public Sub New()
        MyBase.New()
        FormBorderStyle = FormBorderStyle.FixedDialog
        ControlBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Drawing.Size(400, 30)
        Controls.Add(mProgressBar)
    End Sub

    ''' <summary>
    ''' Restarts the bar at 0; the ProgressBar rejects a negative lMax.
    ''' </summary>
    Public Sub Initialize(ByVal lMax As Integer, ByVal sCaption As String)
        Text = sCaption
        mProgressBar.Maximum = lMax
        mProgressBar.Value = 0
    End Sub

    Public Sub IncrementStatusBar()
        ' Extra calls leave the bar full instead of throwing, as Value may not pass Maximum.
        If mProgressBar.Value < mProgressBar.Maximum Then mProgressBar.Value += 1
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Cancels every close, even Close called from code, until bAllowUnload is True.
        e.Cancel = Not bAllowUnload
        MyBase.OnFormClosing(e)
    End Sub

End Class
