' Writes error messages to SP3Derr.log and can offer to open it in Notepad afterwards. The file is
' created on the first sWriteMessage call. Each message then reopens the file in append mode and
' closes it again, so no handle stays open between calls. ViewLogFile prompts only if this
' instance has written at least one message.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Friend Class clsLogfile

    Private Const sLogFileName As String = "SP3Derr.log"
    Private msFullLogFilePath As String
    Private bLogFileCreated As Boolean

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Private Sub CreateLogFile()

        Dim iFileNumber As Integer
        Dim sLogfileFolder As String
        iFileNumber = VB.FreeFile
        ' Uses the sheets folder when one is set, otherwise the folder holding the running
        ' assembly.
        If gsFolderContainingSheets = "" Then
            Dim sAssemblyPath As String = New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath
            sLogfileFolder = System.IO.Path.GetDirectoryName(sAssemblyPath)
            msFullLogFilePath = sLogfileFolder & "\" & sLogFileName
        Else
            msFullLogFilePath = gsFolderContainingSheets & "\" & sLogFileName
        End If
        ' Output mode truncates an existing file, so the first message from each instance starts a
        ' fresh log.
        FileOpen(iFileNumber, msFullLogFilePath, OpenMode.Output, OpenAccess.Default, OpenShare.Default, -1)
        PrintLine(iFileNumber, "Aspen Icarus Loader Error log created " & DateTime.Now.ToString("g",
                                System.Globalization.DateTimeFormatInfo.InvariantInfo))

        FileClose(iFileNumber)

        bLogFileCreated = True

    End Sub

    Private Sub Class_Initialize_Renamed()
        bLogFileCreated = False
    End Sub


    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Sub sWriteMessage(ByRef sMessage As String)
        Dim iFileNumber As Integer

        If Not bLogFileCreated Then
            CreateLogFile()
        End If

        iFileNumber = VB.FreeFile
        FileOpen(iFileNumber, msFullLogFilePath, OpenMode.Append, OpenAccess.Default, OpenShare.Default, -1)
        PrintLine(iFileNumber, sMessage)
        FileClose(iFileNumber)

    End Sub

    Public Sub ViewLogFile()



        Dim sMsg As String
        Dim iRes As System.Windows.Forms.DialogResult

        sMsg = "There were errors in the conversion process, do you wish"
        sMsg = sMsg & vbCr & "to view the logfile?"

        ' bLogFileCreated is set only by CreateLogFile, so no prompt appears when nothing was
        ' logged.
        If bLogFileCreated Then
            iRes = System.Windows.Forms.MessageBox.Show(sMsg, "Aspen Icarus Loader", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Exclamation)
            If iRes = System.Windows.Forms.DialogResult.Yes Then
                Process.Start("notepad.exe", msFullLogFilePath)
            End If
        End If

    End Sub

End Class
