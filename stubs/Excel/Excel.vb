' A stand-in for Excel, which is a host program that can't run here: it keeps the cells of each
' workbook in memory and saves them as plain text, with only the members that XLSXHelper calls.
' A saved file holds, for each sheet, its name on a line, then its rows, one line a row, values
' separated by commas, then an empty line.
Imports System.IO

Public Enum XlBordersIndex
    xlEdgeLeft = 7
    xlEdgeTop = 8
    xlEdgeBottom = 9
    xlEdgeRight = 10
    xlInsideVertical = 11
    xlInsideHorizontal = 12
End Enum

Public Enum XlLineStyle
    xlContinuous = 1
End Enum

Public Enum XlFixedFormatType
    xlTypePDF = 0
End Enum

Public Enum XlFixedFormatQuality
    xlQualityStandard = 0
End Enum

Public Enum XlFileFormat
    xlCSV = 6
    xlExcel8 = 56
End Enum

Public Class Application
    Public ReadOnly Property Workbooks As New Workbooks

    Public Sub Quit()
        Workbooks.Close()
    End Sub
End Class

Public Class Workbooks
    Public Function Add(Optional ByVal Template As Object = Nothing) As Workbook
        Dim book As New Workbook
        For i As Integer = 1 To 3
            book.AddSheet("Sheet" & i)
        Next
        Return book
    End Function

    ''' <summary>Reads a file that Workbook.SaveAs wrote back into a new workbook.</summary>
    Public Function Open(ByVal Filename As String) As Workbook
        Dim book As New Workbook
        Dim sheet As Worksheet = Nothing
        Dim row As Integer
        For Each line As String In File.ReadAllLines(Filename)
            If sheet Is Nothing Then
                sheet = book.AddSheet(line)
                row = 0
            ElseIf line = "" Then
                sheet = Nothing
            Else
                row += 1
                Dim values As String() = line.Split(","c)
                For col As Integer = 1 To values.Length
                    If values(col - 1) <> "" Then sheet.Cells(row, col) = values(col - 1)
                Next
            End If
        Next
        Return book
    End Function

    ''' <summary>Workbooks live only in memory, so there is nothing to close.</summary>
    Public Sub Close()
    End Sub
End Class

Public Class Workbook
    Private ReadOnly _sheets As New List(Of Worksheet)

    Friend Function AddSheet(ByVal name As String) As Worksheet
        Dim sheet As New Worksheet(Me) With {.Name = name}
        _sheets.Add(sheet)
        Return sheet
    End Function

    ''' <summary>Index starts at 1, as in Excel.</summary>
    Public ReadOnly Property Sheets(ByVal Index As Integer) As Worksheet
        Get
            Return _sheets(Index - 1)
        End Get
    End Property

    Public Sub SaveAs(ByVal Filename As String, Optional ByVal FileFormat As Object = Nothing)
        Using writer As New StreamWriter(Filename)
            If FileFormat IsNot Nothing AndAlso CInt(FileFormat) = XlFileFormat.xlCSV Then
                _sheets(0).WriteRows(writer)
            Else
                For Each sheet As Worksheet In _sheets
                    writer.WriteLine(sheet.Name)
                    sheet.WriteRows(writer)
                    writer.WriteLine()
                Next
            End If
        End Using
    End Sub

    Public Sub ExportAsFixedFormat(ByVal Type As XlFixedFormatType, ByVal Filename As String, Optional ByVal Quality As Object = Nothing,
                                   Optional ByVal IncludeDocProperties As Object = Nothing, Optional ByVal IgnorePrintAreas As Object = Nothing)
        If Type <> XlFixedFormatType.xlTypePDF Then Throw New ArgumentException("No fixed format " & CInt(Type) & ".", NameOf(Type))
        SaveAs(Filename)
    End Sub

    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
    End Sub
End Class

Public Class Worksheet
    Friend ReadOnly Values As New Dictionary(Of Tuple(Of Integer, Integer), Object)
    Private ReadOnly _book As Workbook

    Friend Sub New(ByVal book As Workbook)
        _book = book
        Cells = New Range(Me, 1, 1)
    End Sub

    Public Property Name As String

    ''' <summary>Its default property (row, column) gets a cell and sets that cell's value.</summary>
    Public ReadOnly Property Cells As Range

    ''' <summary>
    ''' Cell1 is a Range or an A1-style reference such as "AB12". Only the first cell is kept, as a
    ''' text file has no borders or widths for the rest of the range.
    ''' </summary>
    Public Function Range(ByVal Cell1 As Object, ByVal Cell2 As Object) As Range
        If TypeOf Cell1 Is Range Then Return Cell1
        Dim reference As String = CStr(Cell1).ToUpper(), column As Integer, i As Integer
        While Char.IsLetter(reference(i))
            column = column * 26 + AscW(reference(i)) - AscW("A"c) + 1
            i += 1
        End While
        Return New Range(Me, CInt(reference.Substring(i)), column)
    End Function

    ''' <summary>Saves the workbook that holds this sheet.</summary>
    Public Sub SaveAs(ByVal Filename As String, Optional ByVal FileFormat As Object = Nothing)
        _book.SaveAs(Filename, FileFormat)
    End Sub

    Friend Sub WriteRows(ByVal writer As TextWriter)
        If Values.Count = 0 Then Return
        Dim rows As Integer = Values.Keys.Max(Function(k) k.Item1)
        Dim columns As Integer = Values.Keys.Max(Function(k) k.Item2)
        For r As Integer = 1 To rows
            Dim line(columns - 1) As String
            For c As Integer = 1 To columns
                Dim value As Object = Nothing
                If Values.TryGetValue(Tuple.Create(r, c), value) Then line(c - 1) = Convert.ToString(value)
            Next
            writer.WriteLine(String.Join(",", line))
        Next
    End Sub
End Class

Public Class Range
    Private ReadOnly _sheet As Worksheet
    Private ReadOnly _row, _column As Integer

    Friend Sub New(ByVal sheet As Worksheet, ByVal row As Integer, ByVal column As Integer)
        _sheet = sheet
        _row = row
        _column = column
    End Sub

    ''' <summary>Gets the cell at (row, column), counted from this range's first cell, or sets its value.</summary>
    Default Public Property Item(ByVal RowIndex As Object, ByVal ColumnIndex As Object) As Object
        Get
            Return New Range(_sheet, _row + CInt(RowIndex) - 1, _column + CInt(ColumnIndex) - 1)
        End Get
        Set(ByVal value As Object)
            _sheet.Values(Tuple.Create(_row + CInt(RowIndex) - 1, _column + CInt(ColumnIndex) - 1)) = value
        End Set
    End Property

    Public ReadOnly Property EntireColumn As Range
        Get
            Return New Range(_sheet, 1, _column)
        End Get
    End Property

    ''' <summary>A text file has no column widths, so there is nothing to fit.</summary>
    Public Function AutoFit() As Object
        Return True
    End Function

    ''' <summary>A text file has no borders, so a new Border takes the line style and keeps it nowhere.</summary>
    Public ReadOnly Property Borders(ByVal Index As XlBordersIndex) As Border
        Get
            Return New Border
        End Get
    End Property
End Class

Public Class Border
    Public Property LineStyle As Object
End Class
