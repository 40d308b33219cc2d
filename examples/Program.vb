Imports ShareTorraTorLib

' Exports a small table to .xlsx in the folder named on the command line, then reads a cell
' reference and checks an email address.
Module Program
    Sub Main(ByVal args As String())
        ' Under Mono, MONO_IOMAP maps the library's backslashes in full paths only.
        Dim folder As String = IO.Path.GetFullPath(If(args.Length > 0, args(0), "output"))

        Dim tbl As New DataTable("Orders")
        tbl.Columns.Add("Customer", GetType(String))
        tbl.Columns.Add("Quantity", GetType(Integer))
        tbl.Rows.Add("Ann", 3)
        tbl.Rows.Add("Bob", 5)

        Dim helper As New OpenXMLXLSXHelper
        helper.ExportDatatableToXLSX(tbl, folder, "orders", True, "Orders")
        Console.WriteLine("Written: " & IO.Path.Combine(folder, "orders.xlsx"))

        Dim cell As New XLSXCell("AB12", "total")
        Console.WriteLine("AB12 is column " & cell.CellColumnIndex & ", row " & cell.CellRowIndex)

        Console.WriteLine("ann@example.com is valid: " & ValidationHelper.ValidateEmailAddress("ann@example.com"))
    End Sub
End Module
