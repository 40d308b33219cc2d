' Writes tabular data into an Excel workbook through COM interop and saves it as XLSX, XLS, CSV or
' PDF. The data can come from a Windows Forms ListView, a DataTable, a web GridView, a Windows
' Forms DataGridView, or every table of a DataSet. Each public export starts its own Excel
' instance and opens the template if that file exists, or else adds a blank workbook. It then
' fills cells one at a time from row 1 down, autofits the columns and optionally borders the
' filled block, then saves to the path that GenerateDestinationFileName builds. Afterwards the
' workbook is closed without saving again, Excel is quit and the COM references are passed to
' ReleaseExcelObject. Every export returns True once it reaches its end, and failures surface as
' exceptions from Excel or the file system.
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Every member is Shared, so the class is used without an instance and keeps no state between
''' calls.
''' </summary>
Public Class XLSXHelper

#Region "Variables and Constants"


  ''' <summary>
  ''' Picks the extension in GenerateDestinationFileName and the save path in each export. XLS is
  ''' saved in the Excel 97-2003 format.
  ''' </summary>
  Public Enum ExportFileType
    ''' <summary>
    ''' Any value other than PDF, CSV or XLS falls into the final Else branches, so it is saved with
    ''' a plain SaveAs call and given the .xlsx extension.
    ''' </summary>
    XLSX = 1
    PDF = 2
    CSV = 3
    XLS = 4
  End Enum

#End Region


#Region "DataTable to XLSX"

#Region "ListView to XLSX"

  ''' <summary>
  ''' Takes the column count from lv.Columns and reads SubItems(iCtr) for each column, so every item
  ''' must have at least as many subitems as the view has columns, or the indexer throws. Item n
  ''' lands on sheet row n + 1, or n + 2 when a header is written.
  ''' </summary>
  Public Shared Function ExportListViewToXLSX(ByVal lv As System.Windows.Forms.ListView, ByVal ToIncludeHeader As Boolean, ByVal IncludeBorder As Boolean, ByVal FileType As ExportFileType, ByVal FilePath As String, ByVal FileName As String, Optional ByVal ExcelTemplateFile As String = "", Optional ByVal CustomSheetName As String = "") As Boolean

    ' Type.Missing passed to Workbooks.Add lets Excel create a new workbook from its default
    ' template.
    Dim m As Object = Type.Missing

    Dim colCount As Integer = 0
    Dim rowCount As Integer = 0

    Dim strFileName As String

    Dim xlApp As Excel.Application
    Dim xlBook As Excel.Workbook
    Dim xlSheet As Excel.Worksheet
    Dim xlRange As Excel.Range


    ' Each call creates its own Excel instance, and nothing is shared between exports.
    xlApp = New Excel.Application

    ' File.Exists is False for the default empty string and for a wrong path, so both cases
    ' quietly fall back to a blank workbook.
    If File.Exists(ExcelTemplateFile) Then
      xlBook = xlApp.Workbooks.Open(ExcelTemplateFile)
    Else
      xlBook = xlApp.Workbooks.Add(m)
    End If

    If ExcelTemplateFile.Trim.Length > 0 Then
    End If

    ' Data always goes into the first sheet, because Excel sheet indexes are 1-based, whether the
    ' workbook came from the template or was just added.
    xlSheet = xlBook.Sheets(1)

    ' A blank or whitespace-only name keeps the sheet's current name.
    If CustomSheetName.Trim.Length > 0 Then
      xlSheet.Name = CustomSheetName
    End If

    'Write the Column Header
    colCount = lv.Columns.Count
    ' rowCount tracks how many sheet rows get used, and later sets the bottom edge of the range
    ' that is autofitted and bordered.
    rowCount = lv.Items.Count

    '' we want to include the datagridview headers
    If ToIncludeHeader Then
      ' The header occupies row 1, so data starts on row 2 and the used block grows by one. For
      ' example, 3 items give data rows 2 to 4 and a rowCount of 4.
      rowCount += 1
      For iCtr As Integer = 0 To lv.Columns.Count - 1
        ' Excel cells are 1-based, so the 0-based column index iCtr maps to column iCtr + 1,
        ' starting at column A.
        xlSheet.Cells(1, iCtr + 1) = lv.Columns(iCtr).Text
      Next

      For jCtr As Integer = 0 To lv.Items.Count - 1
        For iCtr As Integer = 0 To lv.Columns.Count - 1
          If Not lv.Items(jCtr).SubItems(iCtr).Text Is Nothing Then xlSheet.Cells(jCtr + 2, iCtr + 1) = lv.Items(jCtr).SubItems(iCtr).Text
        Next
      Next
    Else '' we do not want to include the datagrid headers

      For jCtr As Integer = 0 To lv.Items.Count - 1
        For iCtr As Integer = 0 To lv.Columns.Count - 1
          If lv.Items(jCtr).SubItems(iCtr).Text IsNot DBNull.Value Then xlSheet.Cells(jCtr + 1, iCtr + 1) = lv.Items(jCtr).SubItems(iCtr).Text
        Next
      Next
    End If


    ' Cells(rowCount, colCount) is the bottom-right corner of what was written. For example, a
    ' header plus 3 items over 4 columns gives A1:D4. Excel has no row or column 0, so this needs
    ' at least one column, and at least one item when no header is written.
    xlRange = xlSheet.Range("A1", xlSheet.Cells(rowCount, colCount))

        ' AutoFit resizes the entire sheet columns, so any template content further down those
        ' columns also affects the widths.
        xlRange.EntireColumn.AutoFit()

    ' ''Set the borders for the range that contains cells
    If IncludeBorder Then
      ' The six calls draw the outer edges plus the inner horizontal and vertical lines, which
      ' boxes every cell of the block.
      xlRange.Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlContinuous
    End If

    'Save the file
    strFileName = GenerateDestinationFileName(FilePath, FileName, FileType)

    ' PDF goes through ExportAsFixedFormat instead of SaveAs. The two False arguments leave out
    ' document properties and keep print areas, so a template's print area limits what the PDF
    ' shows.
    If FileType = ExportFileType.PDF Then
      xlBook.ExportAsFixedFormat(Excel.XlFixedFormatType.xlTypePDF, strFileName, Excel.XlFixedFormatQuality.xlQualityStandard, False, False)
    ElseIf FileType = ExportFileType.CSV Then
      ' A CSV save writes only the active sheet, since the format has no room for more than one
      ' sheet.
      xlBook.SaveAs(strFileName, FileFormat:=Excel.XlFileFormat.xlCSV)
    ElseIf FileType = ExportFileType.XLS Then
      xlBook.SaveAs(strFileName, FileFormat:=Excel.XlFileFormat.xlExcel8)
    Else
      ' No format is passed here, so Excel uses its default workbook format, which matches the
      ' .xlsx name built for this case.
      xlBook.SaveAs(strFileName)
    End If

    ' False discards changes on close. The file is already written, and a PDF export leaves the
    ' workbook marked unsaved, which would otherwise raise a prompt.
    xlBook.Close(False)
    ' Quit ends the Excel instance this call started, so it must come after the save and close.
    xlApp.Quit()

    ' Drops the interop references so the Excel process can exit once nothing holds it.
    ReleaseExcelObject(xlApp)
    ReleaseExcelObject(xlBook)
    ReleaseExcelObject(xlSheet)
    Return True
  End Function

#End Region

#Region "DataTable export to excel"
  ''' <summary>
  ''' Follows the same flow as the ListView export, but each cell gets the DataRow's own value
  ''' object instead of a string. DBNull values are skipped, so those cells stay blank or keep
  ''' whatever the template already had there.
  ''' </summary>
  Public Shared Function ExportDataTableToXLSX(ByVal tbl As DataTable, ByVal ToIncludeHeader As Boolean, ByVal IncludeBorder As Boolean, ByVal FileType As ExportFileType, ByVal FilePath As String, ByVal FileName As String, Optional ByVal ExcelTemplateFile As String = "", Optional ByVal UseTableNameAsSheetName As Boolean = False) As Boolean

    Dim m As Object = Type.Missing

    Dim colCount As Integer = 0
    Dim rowCount As Integer = 0

    Dim strFileName As String

    Dim xlApp As Excel.Application
    Dim xlBook As Excel.Workbook
    Dim xlSheet As Excel.Worksheet
    Dim xlRange As Excel.Range


    xlApp = New Excel.Application

    If File.Exists(ExcelTemplateFile) Then
      xlBook = xlApp.Workbooks.Open(ExcelTemplateFile)
    Else
      xlBook = xlApp.Workbooks.Add(m)
    End If

    If ExcelTemplateFile.Trim.Length > 0 Then
    End If

    ' The first sheet receives the table, as in the ListView export.
    xlSheet = xlBook.Sheets(1)

    If UseTableNameAsSheetName Then
      ' Excel refuses an empty TableName or one that breaks its sheet-naming rules, and the
      ' assignment then throws.
      xlSheet.Name = tbl.TableName
    End If

    'Write the Column Header
    colCount = tbl.Columns.Count
    ' With a header, rowCount ends as data rows + 1. For example, 10 rows over 5 columns give the
    ' range A1:E11 below.
    rowCount = tbl.Rows.Count


    If ToIncludeHeader Then '' we want to include the datagridview headers
      rowCount += 1
      For iCtr As Integer = 0 To tbl.Columns.Count - 1
        xlSheet.Cells(1, iCtr + 1) = tbl.Columns(iCtr).ColumnName
      Next

      For jCtr As Integer = 0 To tbl.Rows.Count - 1
        For iCtr As Integer = 0 To tbl.Columns.Count - 1
          If Not tbl.Rows(jCtr)(iCtr) Is DBNull.Value Then
            ' jCtr + 2 skips the header row. Without a header the same row goes to jCtr + 1.
            xlSheet.Cells(jCtr + 2, iCtr + 1) = tbl.Rows(jCtr)(iCtr)
          End If
        Next
      Next

    Else '' we do not want to include the datagrid headers

      For jCtr As Integer = 0 To tbl.Rows.Count - 1
        For iCtr As Integer = 0 To tbl.Columns.Count - 1
          If Not tbl.Rows(jCtr)(iCtr) Is DBNull.Value Then
            xlSheet.Cells(jCtr + 1, iCtr + 1) = tbl.Rows(jCtr)(iCtr)
          End If
        Next
      Next
    End If


    xlRange = xlSheet.Range("A1", xlSheet.Cells(rowCount, colCount))

        xlRange.EntireColumn.AutoFit()

    ' ''Set the borders for the range that contains cells
    If IncludeBorder Then
      xlRange.Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlContinuous
    End If

    'Save the file
    strFileName = GenerateDestinationFileName(FilePath, FileName, FileType)

    If FileType = ExportFileType.PDF Then
      xlBook.ExportAsFixedFormat(Excel.XlFixedFormatType.xlTypePDF, strFileName, Excel.XlFixedFormatQuality.xlQualityStandard, False, False)
    ElseIf FileType = ExportFileType.CSV Then
      xlBook.SaveAs(strFileName, FileFormat:=Excel.XlFileFormat.xlCSV)
    ElseIf FileType = ExportFileType.XLS Then
      xlBook.SaveAs(strFileName, FileFormat:=Excel.XlFileFormat.xlExcel8)
    Else
      xlBook.SaveAs(strFileName)
    End If

    xlBook.Close(False)
    xlApp.Quit()


    ReleaseExcelObject(xlApp)
    ReleaseExcelObject(xlBook)
    ReleaseExcelObject(xlSheet)

    Return True
  End Function

  ''' <summary>
  ''' Joins FilePath and FileName and creates the folder if it is missing. It appends the extension
  ''' for FileType unless FileName already ends with .pdf, .xlsx, .csv or .xls, in which case the
  ''' given extension wins over FileType. For example, ("C:\Out", "report", PDF) gives
  ''' "C:\Out\report.pdf", while ("C:\Out", "report.csv", PDF) stays "C:\Out\report.csv". EndsWith
  ''' is case-sensitive here, so "REPORT.PDF" with PDF becomes "REPORT.PDF.pdf".
  ''' </summary>
  Private Shared Function GenerateDestinationFileName(ByVal FilePath As String, ByVal FileName As String, ByVal FileType As ExportFileType) As String

    'Get the filename and path
    FilePath = AddSlash(FilePath)
    ' Only the FilePath folder is created here. A folder part inside FileName must already exist
    ' unless the caller creates it first, as the grid exports do with PathName.
    If Not Directory.Exists(FilePath) Then Directory.CreateDirectory(FilePath)

    Dim strFile As String
    strFile = FilePath
    If FileName.EndsWith(".pdf") Or FileName.EndsWith(".xlsx") Or FileName.EndsWith(".csv") Or FileName.EndsWith(".xls") Then
      strFile &= FileName
    ElseIf FileType = ExportFileType.PDF Then
      strFile &= FileName & ".pdf"
    ElseIf FileType = ExportFileType.CSV Then
      strFile &= FileName & ".csv"
    ElseIf FileType = ExportFileType.XLS Then
      strFile &= FileName & ".xls"
    Else
      strFile &= FileName & ".xlsx"
    End If

    Return strFile

  End Function

#End Region

  ''' <summary>
  ''' Reads each cell's Text, the string the web grid rendered, and writes it even when it is empty.
  ''' GridView.Rows holds the data rows the grid currently shows, which is only the current page
  ''' when paging is on.
  ''' </summary>
  Public Shared Function ExportGridViewToXLSX(ByVal dgv As System.Web.UI.WebControls.GridView, ByVal ToIncludeHeader As Boolean, ByVal IncludeBorder As Boolean, ByVal FileType As ExportFileType, ByVal FilePath As String, ByVal FileName As String, Optional ByVal ExcelTemplateFile As String = "", Optional ByVal CustomSheetName As String = "") As Boolean

    Dim m As Object = Type.Missing

    Dim colCount As Integer = 0
    Dim rowCount As Integer = 0
    Dim xpos As Integer = 0
    Dim strFileName As String
    Dim PathName As String

    Dim xlApp As Excel.Application
    Dim xlBook As Excel.Workbook
    Dim xlSheet As Excel.Worksheet
    Dim xlRange As Excel.Range


    ' The file is saved under FilePath, so PathName is FilePath with FileName's folder, up to and
    ' including its last backslash. For example, "C:\Out" and "2024\list" give "C:\Out\2024\".
    xpos = FileName.LastIndexOf("\")
    PathName = AddSlash(FilePath) & FileName.Substring(0, xpos + 1)
    If Not Directory.Exists(PathName) Then Directory.CreateDirectory(PathName)

    xlApp = New Excel.Application
    If File.Exists(ExcelTemplateFile) Then
      xlBook = xlApp.Workbooks.Open(ExcelTemplateFile)
    Else
      xlBook = xlApp.Workbooks.Add(m)
    End If
    ' The grid goes into the first sheet, whether the workbook came from the template or was just
    ' added.
    xlSheet = xlBook.Sheets(1)

    If CustomSheetName.Trim.Length > 0 Then
      xlSheet.Name = CustomSheetName
    End If

    'Write the Column Header
    colCount = dgv.Columns.Count
    rowCount = dgv.Rows.Count

    If ToIncludeHeader Then '' we want to include the datagridview headers
      rowCount += 1
      For iCtr As Integer = 0 To dgv.Columns.Count - 1
        xlSheet.Cells(1, iCtr + 1) = dgv.Columns(iCtr).HeaderText
      Next

      For jCtr As Integer = 0 To dgv.Rows.Count - 1
        For iCtr As Integer = 0 To dgv.Columns.Count - 1
          ' Data rows start on sheet row 2 because the header holds row 1.
          xlSheet.Cells(jCtr + 2, iCtr + 1) = dgv.Rows(jCtr).Cells(iCtr).Text
        Next
      Next

    Else '' we do not want to include the datagrid headers

      For jCtr As Integer = 0 To dgv.Rows.Count - 1
        For iCtr As Integer = 0 To dgv.Columns.Count - 1
          xlSheet.Cells(jCtr + 1, iCtr + 1) = dgv.Rows(jCtr).Cells(iCtr).Text
        Next
      Next
    End If

    ' The range spans A1 to the last written cell, as in the other exports.
    xlRange = xlSheet.Range("A1", xlSheet.Cells(rowCount, colCount))

    xlRange.EntireColumn.AutoFit()

    ' ''Set the borders for the range that contains cells
    If IncludeBorder Then
      xlRange.Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlContinuous
    End If

    'Save the file
    strFileName = GenerateDestinationFileName(FilePath, FileName, FileType)

    If FileType = ExportFileType.PDF Then
      xlBook.ExportAsFixedFormat(Excel.XlFixedFormatType.xlTypePDF, strFileName, Excel.XlFixedFormatQuality.xlQualityStandard, False, False)
    ElseIf FileType = ExportFileType.CSV Then
      xlBook.SaveAs(strFileName, FileFormat:=Excel.XlFileFormat.xlCSV)
    ElseIf FileType = ExportFileType.XLS Then
      xlSheet.SaveAs(strFileName, FileFormat:=Excel.XlFileFormat.xlExcel8)
    Else
      xlSheet.SaveAs(strFileName)
    End If


    xlBook.Close(False)
    xlApp.Quit()

        ReleaseExcelObject(xlApp)
        ReleaseExcelObject(xlBook)
        ReleaseExcelObject(xlSheet)

    Return True

  End Function

  ''' <summary>
  ''' Leaves out the new-row placeholder that the grid shows when users may add rows. Every
  ''' exported cell must have a Value, because Value.ToString is called without a null check.
  ''' </summary>
  Public Shared Function ExportDataGridViewToXLSX(ByVal dgv As System.Windows.Forms.DataGridView, ByVal ToIncludeHeader As Boolean, ByVal IncludeBorder As Boolean, ByVal FileType As ExportFileType, ByVal FilePath As String, ByVal FileName As String, Optional ByVal ExcelTemplateFile As String = "", Optional ByVal CustomSheetName As String = "") As Boolean

    Dim m As Object = Type.Missing

    Dim colCount As Integer = 0
    Dim rowCount As Integer = 0
    Dim xpos As Integer = 0
    Dim strFileName As String
    Dim PathName As String

    Dim xlApp As Excel.Application
    Dim xlBook As Excel.Workbook
    Dim xlSheet As Excel.Worksheet
    Dim xlRange As Excel.Range


    ' When FileName has no backslash, LastIndexOf returns -1 and Substring(0, 0) is empty, so
    ' PathName is just FilePath with a trailing backslash. For example, "C:\Out" with "list" gives
    ' "C:\Out\".
    xpos = FileName.LastIndexOf("\")
    PathName = AddSlash(FilePath) & FileName.Substring(0, xpos + 1)
    If Not Directory.Exists(PathName) Then Directory.CreateDirectory(PathName)

    xlApp = New Excel.Application

    If File.Exists(ExcelTemplateFile) Then
      xlBook = xlApp.Workbooks.Open(ExcelTemplateFile)
    Else
      xlBook = xlApp.Workbooks.Add(m)
    End If

    xlSheet = xlBook.Sheets(1)

    If CustomSheetName.Trim.Length > 0 Then
      xlSheet.Name = CustomSheetName
    End If

    'Write the Column Header
    colCount = dgv.Columns.Count
    rowCount = dgv.Rows.Count
    ' NewRowIndex is -1 unless the grid shows its placeholder row, which is always last, so
    ' subtracting one drops exactly that row. For example, 5 data rows plus the placeholder give
    ' Rows.Count 6 and a rowCount of 5.
    If dgv.NewRowIndex >= 0 Then rowCount -= 1

    If ToIncludeHeader Then '' we want to include the datagridview headers
      rowCount += 1
      For iCtr As Integer = 0 To dgv.ColumnCount - 1
        xlSheet.Cells(1, iCtr + 1) = dgv.Columns(iCtr).HeaderText
      Next

      ' rowCount already includes the header here, so rowCount - 2 is the last data row index.
      ' With 5 data rows, rowCount is 6 and jCtr runs 0 to 4.
      For jCtr As Integer = 0 To rowCount - 2
        For iCtr As Integer = 0 To dgv.ColumnCount - 1
          ' DataGridView.Item takes the column index first and the row index second.
          xlSheet.Cells(jCtr + 2, iCtr + 1) = dgv.Item(iCtr, jCtr).Value.ToString
        Next
      Next

    Else '' we do not want to include the datagrid headers

      ' Without a header, rowCount counts only data rows, so the loop runs 0 to rowCount - 1.
      For jCtr As Integer = 0 To rowCount - 1
        For iCtr As Integer = 0 To dgv.ColumnCount - 1
          xlSheet.Cells(jCtr + 1, iCtr + 1) = dgv.Item(iCtr, jCtr).Value.ToString
        Next
      Next
    End If

    ' The bottom-right corner uses the adjusted rowCount, so the placeholder row is never included
    ' in the range.
    xlRange = xlSheet.Range("A1", xlSheet.Cells(rowCount, colCount))

        xlRange.EntireColumn.AutoFit()

    ' ''Set the borders for the range that contains cells
    If IncludeBorder Then
      xlRange.Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlContinuous
      xlRange.Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlContinuous
    End If

        'Save the file
    strFileName = GenerateDestinationFileName(FilePath, FileName, FileType)

    If FileType = ExportFileType.PDF Then
      xlBook.ExportAsFixedFormat(Excel.XlFixedFormatType.xlTypePDF, strFileName, Excel.XlFixedFormatQuality.xlQualityStandard, False, False)
    ElseIf FileType = ExportFileType.CSV Then
      xlBook.SaveAs(strFileName, FileFormat:=Excel.XlFileFormat.xlCSV)
    ElseIf FileType = ExportFileType.XLS Then
      xlSheet.SaveAs(strFileName, FileFormat:=Excel.XlFileFormat.xlExcel8)
    Else
      xlSheet.SaveAs(strFileName)
    End If

    xlBook.Close(False)
    xlApp.Quit()

        ReleaseExcelObject(xlApp)
        ReleaseExcelObject(xlBook)
        ReleaseExcelObject(xlSheet)

    Return True

  End Function

  ''' <summary>
  ''' Writes table n of the DataSet to sheet n, in table order, and adds no sheets. The workbook,
  ''' whether from the template or new, must already have at least as many sheets as the DataSet has
  ''' tables. NoOfHeaderColumnsToSkip moves data down only when ToIncludeHeader is False.
  ''' </summary>
  Public Shared Function ExportDataSetToXLSX(ByVal ds As DataSet, ByVal ToIncludeHeader As Boolean, ByVal IncludeBorder As Boolean, ByVal FileType As ExportFileType, ByVal FilePath As String, ByVal FileName As String, Optional ByVal ExcelTemplateFile As String = "", Optional ByVal NoOfHeaderColumnsToSkip As Integer = 0, Optional ByVal UseTableNameAsSheetName As Boolean = False) As Boolean


        Dim m As Object = Type.Missing

        Dim colCount As Integer = 0
        Dim rowCount As Integer = 0

        Dim strFileName As String

        Dim xlApp As Excel.Application
        Dim xlBook As Excel.Workbook
        Dim xlSheet As Excel.Worksheet
        Dim xlRange As Excel.Range


        ' A single Excel instance and workbook serve every table, and the file is saved once after
        ' the loop.
        xlApp = New Excel.Application

        If File.Exists(ExcelTemplateFile) Then
            xlBook = xlApp.Workbooks.Open(ExcelTemplateFile)
        Else
            xlBook = xlApp.Workbooks.Add(m)
        End If

        'Save the file
        strFileName = GenerateDestinationFileName(FilePath, FileName, FileType)

        ' Sheet indexes are 1-based, so the counter starts at 1 and advances once per table.
        Dim SheetCtr As Integer = 1

        For Each tbl As Data.DataTable In ds.Tables
            ' Throws when the workbook has fewer sheets than SheetCtr.
            xlSheet = xlBook.Sheets(SheetCtr)

            If UseTableNameAsSheetName Then
                xlSheet.Name = tbl.TableName
            End If

            'Write the Column Header
            colCount = tbl.Columns.Count
            rowCount = tbl.Rows.Count


            If ToIncludeHeader Then '' we want to include the datagridview headers
                rowCount += 1
                For iCtr As Integer = 0 To tbl.Columns.Count - 1
                    xlSheet.Cells(1, iCtr + 1) = tbl.Columns(iCtr).ColumnName
                Next

                For jCtr As Integer = 0 To tbl.Rows.Count - 1
                    For iCtr As Integer = 0 To tbl.Columns.Count - 1
                        If Not tbl.Rows(jCtr)(iCtr) Is DBNull.Value Then
                            xlSheet.Cells(jCtr + 2, iCtr + 1) = tbl.Rows(jCtr)(iCtr)
                        End If
                    Next
                Next

            Else '' we do not want to include the datagrid headers

                For jCtr As Integer = 0 To tbl.Rows.Count - 1
                    For iCtr As Integer = 0 To tbl.Columns.Count - 1
                        If Not tbl.Rows(jCtr)(iCtr) Is DBNull.Value Then
                            ' The offset leaves that many rows above the data untouched. For
                            ' example, with a value of 2 the first data row lands on sheet row 3.
                            xlSheet.Cells(jCtr + 1 + NoOfHeaderColumnsToSkip, iCtr + 1) = tbl.Rows(jCtr)(iCtr)
                        End If
                    Next
                Next
            End If

            xlRange = xlSheet.Range("A1", xlSheet.Cells(rowCount + 1, colCount))

            xlRange.EntireColumn.AutoFit()

            ' ''Set the borders for the range that contains cells
            If IncludeBorder Then
                xlRange.Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.XlLineStyle.xlContinuous
                xlRange.Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
                xlRange.Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                xlRange.Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
                xlRange.Borders(Excel.XlBordersIndex.xlInsideHorizontal).LineStyle = Excel.XlLineStyle.xlContinuous
                xlRange.Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlContinuous
            End If

            ' Moves to the next sheet for the next table.
            SheetCtr += 1

            ' The range and sheet are released on every pass because the next pass reassigns both
            ' variables.
            ReleaseExcelObject(xlRange)
            ReleaseExcelObject(xlSheet)
        Next

        ' Runs only after every table has been written, so one save covers all sheets.
        If FileType = ExportFileType.PDF Then
            xlBook.ExportAsFixedFormat(Excel.XlFixedFormatType.xlTypePDF, strFileName, Excel.XlFixedFormatQuality.xlQualityStandard, False, False)
        ElseIf FileType = ExportFileType.CSV Then
            xlBook.SaveAs(strFileName, FileFormat:=Excel.XlFileFormat.xlCSV)
        ElseIf FileType = ExportFileType.XLS Then
            xlBook.SaveAs(strFileName, FileFormat:=Excel.XlFileFormat.xlExcel8)
        Else
            xlBook.SaveAs(strFileName)
        End If


        xlBook.Close(False)
        xlApp.Quit()
        xlApp.Workbooks.Close()

        ReleaseExcelObject(xlApp)
        ReleaseExcelObject(xlBook)

        Return True
    End Function

    ''' <summary>
    ''' Releases the interop reference through Marshal.ReleaseComObject. Any exception, such as one
    ''' for a Nothing or non-COM argument, is caught, so cleanup cannot end an export with an error.
    ''' </summary>
    Private Shared Sub ReleaseExcelObject(ByVal obj As Object)
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
        Finally
            ' The Finally block runs on every call, so each export forces several full garbage
            ' collections, one per released object.
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Adds a trailing backslash unless FilePath already ends with one. For example, "C:\Out"
    ''' becomes "C:\Out\" and "C:\Out\" is returned unchanged. An empty FilePath makes Substring
    ''' receive -1 and throw, so callers must pass a non-empty path.
    ''' </summary>
    Private Shared Function AddSlash(ByVal FilePath As String) As String

        If FilePath.Substring(FilePath.Length - 1) <> "\" Then
            FilePath &= "\"
        End If

        Return FilePath

  End Function

#End Region


End Class
