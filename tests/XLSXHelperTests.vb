Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Windows.Forms
Imports Xunit

''' <summary>The exports run through the Excel stand-in in stubs/Excel, which saves plain text.</summary>
Public Class XLSXHelperTests
    Inherits TestFolder

    ''' <summary>
    ''' The lines hold each sheet's name, then its comma-separated rows, then an empty line.
    ''' </summary>
    Private Function Saved(ByVal name As String) As String()
        Return File.ReadAllLines(Path.Combine(Folder, name))
    End Function

    Private Shared Function People(ByVal name As String) As DataTable
        Dim tbl As New DataTable(name)
        tbl.Columns.Add("Name", GetType(String))
        tbl.Columns.Add("Qty", GetType(Integer))
        tbl.Rows.Add("Ann", 3)
        ' Bob's DBNull Qty checks that an empty cell becomes an empty field.
        tbl.Rows.Add("Bob", DBNull.Value)
        Return tbl
    End Function

    <Fact>
    Public Sub ExportsListViewWithHeaderToXlsx()
        Dim lv As New ListView
        lv.Columns.Add("Name")
        lv.Columns.Add("Qty")
        lv.Items.Add(New ListViewItem({"Ann", "3"}))

        Assert.True(XLSXHelper.ExportListViewToXLSX(lv, True, True, XLSXHelper.ExportFileType.XLSX, Folder, "list", "", "Items"))
        ' The header row goes under the sheet named Items. The workbook's other two default sheets
        ' follow, still empty.
        Assert.Equal({"Items", "Name,Qty", "Ann,3", "", "Sheet2", "", "Sheet3", ""}, Saved("list.xlsx"))
    End Sub

    <Fact>
    Public Sub ExportsDataTableWithoutHeaderToCsv()
        Assert.True(XLSXHelper.ExportDataTableToXLSX(People("People"), False, True, XLSXHelper.ExportFileType.CSV, Folder, "table", "", True))
        ' The CSV format writes only the first sheet's rows, with no name line. DBNull leaves the
        ' trailing empty field in "Bob,".
        Assert.Equal({"Ann,3", "Bob,"}, Saved("table.csv"))
    End Sub

    <Fact>
    Public Sub ExportsGridViewWithPlainFileNameOrSubfolderToPdf()
        Dim grid As New GridView With {.AutoGenerateColumns = False, .DataSource = People("People")}
        grid.Columns.Add(New BoundField With {.DataField = "Name", .HeaderText = "Who"})
        grid.Columns.Add(New BoundField With {.DataField = "Qty", .HeaderText = "How many"})
        grid.DataBind()

        Assert.True(XLSXHelper.ExportGridViewToXLSX(grid, True, True, XLSXHelper.ExportFileType.PDF, Folder, "grid"))
        ' Headers come from HeaderText, not DataField. The grid renders the empty Qty as "&nbsp;",
        ' which is exported as it stands. Take(5) skips the empty default sheets.
        Assert.Equal({"Sheet1", "Who,How many", "Ann,3", "Bob,&nbsp;", ""}, Saved("grid.pdf").Take(5))
        ' A subfolder in the file name is created under Folder, and the file there matches the
        ' plain export.
        Assert.True(XLSXHelper.ExportGridViewToXLSX(grid, True, True, XLSXHelper.ExportFileType.PDF, Folder, "sub\grid"))
        Assert.Equal(Saved("grid.pdf"), Saved(Path.Combine("sub", "grid.pdf")))
    End Sub

    <Fact>
    Public Sub ExportsDataGridViewWithoutPlaceholderRowToXls()
        Dim dgv As New DataGridView
        dgv.Columns.Add("Name", "Name")
        dgv.Columns.Add("Qty", "Qty")
        dgv.Rows.Add("Ann", "3")
        dgv.Rows.Add("Bob", "5")

        Assert.True(XLSXHelper.ExportDataGridViewToXLSX(dgv, False, True, XLSXHelper.ExportFileType.XLS, Folder, "dgv"))
        ' While AllowUserToAddRows is on, the grid holds an extra blank new row. The identical
        ' expected lines in both cases show that row is not exported.
        Assert.Equal({"Sheet1", "Ann,3", "Bob,5", ""}, Saved("dgv.xls").Take(4))
        dgv.AllowUserToAddRows = False
        Assert.True(XLSXHelper.ExportDataGridViewToXLSX(dgv, False, True, XLSXHelper.ExportFileType.XLS, Folder, "all"))
        Assert.Equal({"Sheet1", "Ann,3", "Bob,5", ""}, Saved("all.xls").Take(4))
    End Sub

    <Fact>
    Public Sub ExportsDataSetOneSheetPerTable()
        Dim ds As New DataSet
        ds.Tables.Add(People("People"))
        ds.Tables.Add(People("More"))

        Assert.True(XLSXHelper.ExportDataSetToXLSX(ds, True, True, XLSXHelper.ExportFileType.XLSX, Folder, "set", "", 0, True))
        ' Each table fills its own sheet in table order, with the header first. Only the third
        ' default sheet is left empty.
        Assert.Equal({"People", "Name,Qty", "Ann,3", "Bob,", "", "More", "Name,Qty", "Ann,3", "Bob,", "", "Sheet3", ""}, Saved("set.xlsx"))
    End Sub

End Class
