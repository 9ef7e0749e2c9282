Option Strict Off
Option Explicit On
''' <summary>
''' Does a host command's part and no more:
'''   &lt;configDir&gt; [&lt;currentProduct&gt;]   convert the workbooks and load them
'''   /xml &lt;file.xml&gt; &lt;configDir&gt;      load an XML file
''' </summary>
Module modExample
    Sub Main(ByVal args() As String)
        Dim objMain As New BririNo.SP3DIBack.clsMain200
        If args.Length = 3 AndAlso args(0) = "/xml" Then
            objMain.SetIniFileDir(args(2))
            objMain.LoadXMLFileToIcarus(args(1))
        Else
            objMain.SetIniFileDir(args(0))
            objMain.Command_Initialize(Nothing)
        End If
    End Sub
End Module
