Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Validation
Imports Xunit

Public Class OpenXMLXLSXHelperTests
    Inherits TestFolder

    ''' <summary>Each sheet's name with its cells, as "reference" -> "type:text", once the file passes Open XML's validator.</summary>
    Private Shared Function ReadWorkbook(ByVal file As String) As Dictionary(Of String, Dictionary(Of String, String))
        Dim sheets As New Dictionary(Of String, Dictionary(Of String, String))
        Using doc As SpreadsheetDocument = SpreadsheetDocument.Open(file, False)
            ' Errors are mapped to their descriptions, so a failing file shows what the validator
            ' objected to.
            Assert.Empty(New OpenXmlValidator().Validate(doc).Select(Function(e) e.Description))
            For Each s As Sheet In doc.WorkbookPart.Workbook.Sheets.Elements(Of Sheet)()
                Dim part As WorksheetPart = doc.WorkbookPart.GetPartById(s.Id)
                ' Every cell must carry both a DataType and a CellValue, or reading them here
                ' throws. ToDictionary also throws if two cells share a reference.
                sheets(s.Name) = part.Worksheet.Descendants(Of Cell)().ToDictionary(
                    Function(c) c.CellReference.Value, Function(c) c.DataType.Value.ToString() & ":" & c.CellValue.Text)
            Next
        End Using
        Return sheets
    End Function

    Private Shared Function People() As DataTable
        Dim tbl As New DataTable("People")
        tbl.Columns.Add("Name", GetType(String))
        tbl.Columns.Add("Age", GetType(Integer))
        tbl.Columns.Add("Member", GetType(Boolean))
        tbl.Rows.Add("Ann", 41, True)
        ' Bob's Age is DBNull, to check how an empty value is written.
        tbl.Rows.Add("Bob", DBNull.Value, False)
        Return tbl
    End Function

    <Fact>
    Public Sub ExportsDataTableWithHeaderSheetNameAndStartRow()
        ' A start row of 3 puts the header in row 3 and the data from row 4.
        Assert.True(New OpenXMLXLSXHelper().ExportDatatableToXLSX(People(), Folder, "people", True, "Staff", 3))

        Dim cells = ReadWorkbook(Path.Combine(Folder, "people.xlsx"))("Staff")
        Assert.Equal("String:Name", cells("A3"))
        Assert.Equal("String:Ann", cells("A4"))
        Assert.Equal("Number:41", cells("B4"))
        Assert.Equal("Boolean:1", cells("C4"))
        ' DBNull is written as an empty String cell, not skipped. That gives 9 cells: 3 header
        ' cells plus 3 for each of the 2 rows.
        Assert.Equal("String:", cells("B5"))
        Assert.Equal(9, cells.Count)
    End Sub

    <Fact>
    Public Sub WritesNumbersDatesAndTimesInTheFileFormUnderAnyCulture()
        Dim tbl As New DataTable
        tbl.Columns.Add("Rate", GetType(Decimal))
        tbl.Columns.Add("Since", GetType(DateTime))
        tbl.Columns.Add("Shift", GetType(TimeSpan))
        tbl.Rows.Add(1.5D, New DateTime(2026, 12, 15, 10, 30, 0), TimeSpan.FromMinutes(90))
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' German culture formats 1.5 as "1,5". Restoring it in Finally keeps later code on this
        ' thread unaffected even if the export throws.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(New OpenXMLXLSXHelper().ExportDatatableToXLSX(tbl, Folder, "typed", False))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try

        Dim cells = ReadWorkbook(Path.Combine(Folder, "typed.xlsx"))("Sheet1")
        ' The values must be in the file's invariant form: a decimal point, and ISO dates.
        Assert.Equal("Number:1.5", cells("A1"))
        Assert.Equal("Date:2026-12-15T10:30:00.000", cells("B1"))
        ' The TimeSpan of 90 minutes becomes the time 01:30 on 1899-12-30, the spreadsheet's day
        ' zero.
        Assert.Equal("Date:1899-12-30T01:30:00.000", cells("C1"))
    End Sub

    <Fact>
    Public Sub ExportsWithoutHeaderToSheet1()
        ' A name that already ends in .xlsx is not given a second extension, and the blank sheet
        ' name " " falls back to Sheet1.
        Assert.True(New OpenXMLXLSXHelper().ExportDatatableToXLSX(People(), Folder, "plain.xlsx", False, " "))

        Dim book = ReadWorkbook(Path.Combine(Folder, "plain.xlsx"))
        Assert.Equal({"Sheet1"}, book.Keys)
        Assert.Equal("String:Ann", book("Sheet1")("A1"))
        Assert.Equal("String:Bob", book("Sheet1")("A2"))
    End Sub

    <Fact>
    Public Sub ExportsDataSetOneSheetPerTable()
        Dim ds As New DataSet
        ds.Tables.Add(People())
        ' The padded table name should become the sheet name "Codes". Code in A1 shows that a
        ' header is written without being asked for.
        Dim codes As New DataTable(" Codes ")
        codes.Columns.Add("Code", GetType(Decimal))
        codes.Rows.Add(1.5D)
        ds.Tables.Add(codes)

        Assert.True(New OpenXMLXLSXHelper().ExportDataSetToXLSX(ds, Folder, "set"))

        Dim book = ReadWorkbook(Path.Combine(Folder, "set.xlsx"))
        ' The sheets must appear in the DataSet's table order.
        Assert.Equal({"People", "Codes"}, book.Keys)
        Assert.Equal("String:Ann", book("People")("A2"))
        Assert.Equal("String:Code", book("Codes")("A1"))
        Assert.Equal("Number:1.5", book("Codes")("A2"))
    End Sub

End Class
