' Stand-in for the spreadsheet program's COM interop (Microsoft.Office.Interop.Excel). It reads
' .xlsx and .xls files through ExcelDataReader and has only the members that the loader calls.
Imports ExcelDataReader

Public Class Application
    Public ReadOnly Property Workbooks As New Workbooks

    ''' <summary>
    ''' Does nothing here; in Excel, Quit closes the running application.
    ''' </summary>
    Public Sub Quit()
    End Sub
End Class

Public Class Workbooks
    ''' <summary>
    ''' UpdateLinks and ReadOnly are ignored; all sheets are read into memory here and the file is
    ''' closed again.
    ''' </summary>
    Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing) As Workbook
        Return New Workbook(Filename)
    End Function
End Class

Public Class Workbook
    Public ReadOnly Property Sheets As New Sheets

    Friend Sub New(ByVal Filename As String)
        Using stream As IO.Stream = IO.File.OpenRead(Filename), reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
            Do
                Dim sh As New Worksheet With {.Name = reader.Name}
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    For i As Integer = 0 To reader.FieldCount - 1
                        row(i) = reader.GetValue(i)
                    Next
                    sh.Rows.Add(row)
                End While
                Sheets.List.Add(sh)
            Loop While reader.NextResult()
        End Using
    End Sub

    ''' <summary>
    ''' Does nothing and ignores SaveChanges; in Excel, Close closes the workbook.
    ''' </summary>
    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
    End Sub
End Class

Public Class Sheets
    Implements IEnumerable

    Friend ReadOnly List As New List(Of Worksheet)

    ''' <summary>
    ''' A 1-based number or a sheet name, which compares without case. A missing sheet throws.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As Worksheet
        Get
            If TypeOf Index Is String Then Return List.First(Function(sh) String.Compare(sh.Name, Index, True) = 0)
            Return List(CInt(Index) - 1)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List.GetEnumerator()
    End Function
End Class

Public Class Worksheet
    Public Property Name As String
    Friend ReadOnly Rows As New List(Of Object())

    Public ReadOnly Property Cells(ByVal Row As Integer, ByVal Column As Integer) As Range
        Get
            If Row < 1 Or Column < 1 Then Throw New ArgumentOutOfRangeException(NameOf(Row))
            Return New Range(Me, Row, Column)
        End Get
    End Property

    ''' <summary>
    ''' One cell in A1 form, such as "B2" or "$B$2".
    ''' </summary>
    Public ReadOnly Property Range(ByVal Cell1 As String) As Range
        Get
            ' Only a single-cell address is handled here, while Excel's Range also takes areas
            ' such as A1:B2 and defined names.
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(Cell1.Replace("$", ""), "^([A-Za-z]+)([0-9]+)$")
            Dim iColumn As Integer = 0
            For Each c As Char In m.Groups(1).Value.ToUpperInvariant()
                iColumn = iColumn * 26 + Asc(c) - Asc("A") + 1
            Next
            Return Cells(CInt(m.Groups(2).Value), iColumn)
        End Get
    End Property
End Class

Public Class Range
    Private ReadOnly mRow As Integer
    Private ReadOnly mColumn As Integer
    Public ReadOnly Property Worksheet As Worksheet

    Friend Sub New(ByVal Sheet As Worksheet, ByVal Row As Integer, ByVal Column As Integer)
        Worksheet = Sheet
        mRow = Row
        mColumn = Column
    End Sub

    Public ReadOnly Property Offset(Optional ByVal RowOffset As Integer = 0, Optional ByVal ColumnOffset As Integer = 0) As Range
        Get
            Return Worksheet.Cells(mRow + RowOffset, mColumn + ColumnOffset)
        End Get
    End Property

    ''' <summary>
    ''' Double for a number, String for text, Boolean, and Nothing for a blank cell.
    ''' </summary>
    Public ReadOnly Property Value As Object
        Get
            If mRow > Worksheet.Rows.Count OrElse mColumn > Worksheet.Rows(mRow - 1).Length Then Return Nothing
            Dim v As Object = Worksheet.Rows(mRow - 1)(mColumn - 1)
            If TypeOf v Is Integer Then Return CDbl(v)
            Return v
        End Get
    End Property
End Class
