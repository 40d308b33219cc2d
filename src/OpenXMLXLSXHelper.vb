' Writes a DataTable, or every table of a DataSet, into a new xlsx workbook with the Open XML SDK,
' one worksheet per table. Each public export adds a trailing backslash to the directory and an
' .xlsx extension to the name, creates the directory if needed, and builds a workbook holding a
' Sheets list. For each table, ExportDataTableToWorkSheet adds a worksheet part, writes an
' optional header row and then one row per DataRow through CreateCellContent, and returns the
' Sheet entry, which the caller must append to Sheets. The workbook is saved before the document
' is disposed.
Imports System
Imports System.Data
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class OpenXMLXLSXHelper

    ''' DataTableを新しいxlsxファイルに追加
    ''' <param name="tbl">データテーブル</param>
    ''' <param name="FilePath">保存先ディレクトリ</param>
    ''' <param name="FileName">保存するファイル名</param>
    ''' <param name="IncludeHeader">ヘッダ行を追加するか?</param>
    ''' <param name="SheetName">ワークシートの名前</param>
    ''' <param name="StartingRowIndex">開始行のインデックス</param>
    Public Function ExportDatatableToXLSX(ByVal tbl As DataTable, ByVal FilePath As String, ByVal FileName As String, Optional ByVal IncludeHeader As Boolean = True,
                        Optional ByVal SheetName As String = "", Optional ByVal StartingRowIndex As Integer = 1) As Boolean
        ' AddSlash reads the last character of the path, so an empty FilePath throws here rather
        ' than writing to the current directory.
        FilePath = StringFunc.AddSlash(FilePath)
        'ファイル名もxlsx形式に統一
        FileName = GenerateDestinationFileName(FileName)

        ' A single-table workbook has one sheet, so the fixed id 1 is unique.
        Const SheetID As Integer = 1

        'ディレクトリがなかったら作成
        If Not IO.Directory.Exists(FilePath) Then
            IO.Directory.CreateDirectory(FilePath)
        End If

        'スプレッドシートの定義
        Using spreadsheetDoc As SpreadsheetDocument = SpreadsheetDocument.Create(FilePath & FileName, SpreadsheetDocumentType.Workbook)
            'ワークブックパートの追加、ワークブックになる
            Dim workbookPart As WorkbookPart = spreadsheetDoc.AddWorkbookPart()
            ' The Workbook root must exist before the Sheets list is appended to it below.
            workbookPart.Workbook = New Workbook()

            'wbの中に、シートを保存する
            If SheetName.Trim.Length = 0 Then
                ' A blank or whitespace-only name falls back to "Sheet1". A Nothing SheetName
                ' throws on Trim.
                SheetName = "Sheet1"
            End If

            Dim sheetObj = spreadsheetDoc.WorkbookPart.Workbook.AppendChild(Of Sheets)(New Sheets())
            ' The worksheet part and its rows are built inside the called method. Only the Sheet
            ' entry, which links the name, the id and the part's relationship id, is appended
            ' here.
            sheetObj.Append(ExportDataTableToWorkSheet(spreadsheetDoc, workbookPart, tbl, SheetName, SheetID, IncludeHeader, StartingRowIndex))
            workbookPart.Workbook.Save()

            ' Returning inside Using still disposes the document, which closes the package.
            ' Failures surface as exceptions, so False is never returned.
            Return True
        End Using
    End Function

    ''' Xlsxファイル内、複数のシートを作る
    ''' <param name="ds">データセット</param>
    ''' <param name="FilePath">保存先ディレクトリ</param>
    ''' <param name="FileName">保存するファイル名</param>
    ''' <param name="IncludeHeader">ヘッダ列を追加するか?</param>
    ''' <param name="StartingRowIndex">開始行のインデックス</param>
    Public Function ExportDataSetToXLSX(ByVal ds As DataSet, ByVal FilePath As String, ByVal FileName As String, Optional ByVal IncludeHeader As Boolean = True, Optional ByVal StartingRowIndex As Integer = 1) As Boolean
        FilePath = StringFunc.AddSlash(FilePath)
        FileName = GenerateDestinationFileName(FileName)

        'ディレクトリがあるかどうか
        If Not IO.Directory.Exists(FilePath) Then
            IO.Directory.CreateDirectory(FilePath)
        End If

        ' The value set below is replaced on every loop pass.
        Dim sheetName As String
        ''スプレッドシートの定義
        Using spreadsheetDoc As SpreadsheetDocument = SpreadsheetDocument.Create(FilePath & FileName, SpreadsheetDocumentType.Workbook)
            Dim workbookPart As WorkbookPart = spreadsheetDoc.AddWorkbookPart()
            workbookPart.Workbook = New Workbook()
            sheetName = "Sheet1"
            Dim sheetObj = spreadsheetDoc.WorkbookPart.Workbook.AppendChild(Of Sheets)(New Sheets())

            ' An empty DataSet gives a workbook whose Sheets list is empty.
            For i As Integer = 0 To ds.Tables.Count - 1
                ' Sheet ids follow table order and are 1-based: 1, 2, 3 and so on.
                Dim SheetID As Integer = i + 1
                Dim shtHead As String = "Sheet"

                ' An unnamed table gets "Sheet" plus its zero-based position, while its id is
                ' 1-based. For example, an unnamed third table becomes "Sheet2" with id 3.
                If ds.Tables(i).TableName.Trim.Length = 0 Then
                    sheetName = shtHead & i
                Else
                    sheetName = ds.Tables(i).TableName.Trim
                End If

                'tablename=sheetname
                sheetObj.Append(ExportDataTableToWorkSheet(spreadsheetDoc, workbookPart, ds.Tables(i), sheetName, SheetID, IncludeHeader, StartingRowIndex))
            Next

            workbookPart.Workbook.Save()
            Return True
        End Using
    End Function

    ''' <summary>
    ''' エクスポート対象のDataTableをSheetに作る
    ''' </summary>
    ''' <param name="SpreadsheetDoc">OpenXmlオブジェクト</param>
    ''' <param name="WBPart">新しいワークブックを定義</param>
    ''' <param name="tbl">datatable</param>
    ''' <param name="SheetName">シート名</param>
    ''' <param name="SheetID">Sheetのインデックス</param>
    ''' <param name="IncludeHeader">ヘッダ行を追加するか?</param>
    ''' <param name="StartingRowIndex">開始行のインデックス</param>
    Private Function ExportDataTableToWorkSheet(ByVal SpreadsheetDoc As SpreadsheetDocument, ByVal WBPart As WorkbookPart,
                                                ByVal tbl As DataTable, ByVal SheetName As String,
                                                ByVal SheetID As Integer, ByVal IncludeHeader As Boolean,
                                                ByVal StartingRowIndex As Integer) As Sheet
        ' Each table gets its own worksheet part in the workbook part. Its SheetData is the only
        ' container the rows are appended to.
        Dim wsPart As WorksheetPart = WBPart.AddNewPart(Of WorksheetPart)()
        wsPart.Worksheet = New Worksheet(New SheetData())

        'シートを作る
        Dim s As Sheet = Create_WorkSheet(SpreadsheetDoc, wsPart, SheetName, SheetID)

        'ヘッダ情報を設置
        Dim sheetData = wsPart.Worksheet.GetFirstChild(Of SheetData)()

        ' Convert.ToUInt32 throws OverflowException for a negative StartingRowIndex. With
        ' StartingRowIndex 3, the header goes on row 3.
        Dim headerRow As New Row With {.RowIndex = Convert.ToUInt32(StartingRowIndex)}
        If IncludeHeader Then

            For Each col As DataColumn In tbl.Columns
                ' Column positions are 1-based, so the first column maps to letter A. A header
                ' value is a String, so it is stored as text.
                Dim c As Cell = CreateCellContent(tbl.Columns.IndexOf(col) + 1, StartingRowIndex, col.ColumnName)
                headerRow.AppendChild(c)
            Next
            sheetData.AppendChild(headerRow)
            ' StartingRowIndex is passed ByVal, so this only shifts the data rows of this sheet
            ' down by one.
            StartingRowIndex += 1
        End If

        'sheetDataに転送
        For i As Integer = 0 To tbl.Rows.Count - 1
            Dim dr As DataRow = tbl.Rows(i)
            ' For example, StartingRowIndex 1 with a header gives header row 1, and table row 0
            ' lands on sheet row 2.
            Dim rowIndex As Integer = i + StartingRowIndex
            sheetData.AppendChild(ConvertDataRowToContentRow(dr, rowIndex))
        Next

        Return s
    End Function

    ''' <summary>
    ''' DestinationFileName(出力ファイル名)を設定
    ''' </summary>
    ''' <param name="FileName">設定したい出力ファイル名</param>
    Private Shared Function GenerateDestinationFileName(ByVal FileName As String) As String
        Dim fname As String = ""

        ' EndsWith is case-sensitive, so "Report.XLSX" becomes "Report.XLSX.xlsx", and "data.xls"
        ' becomes "data.xls.xlsx".
        If (FileName.EndsWith(".xlsx")) Then
            fname &= FileName
        Else
            fname &= FileName & ".xlsx"
        End If

        Return fname
    End Function

    '''シートを作る
    ''' <param name="SpreadsheetDoc">エクセル内容を定義</param>
    ''' <param name="WSPart">新しいシートの定義</param>
    ''' <param name="SheetName">シート名</param>
    ''' <param name="SheetID">シートのインデックス</param>
    ''' <returns>新しいシートのリターン</returns>
    Private Function Create_WorkSheet(ByVal SpreadsheetDoc As SpreadsheetDocument, ByVal WSPart As WorksheetPart,
                                      ByVal SheetName As String, ByVal SheetID As Integer) As Sheet
        Dim s As New Sheet
        ' GetIdOfPart returns the relationship id of the worksheet part within the workbook part.
        ' This is how the Sheet entry finds its data.
        s.Id = SpreadsheetDoc.WorkbookPart.GetIdOfPart(WSPart)
        s.SheetId = CUInt(SheetID)
        s.Name = SheetName

        Return s
    End Function

    ''' 各行のセルの内容をSheetDataにセッティング
    ''' <param name="dr">データテーブル内の行まだは列</param>
    ''' <param name="rowIndex">現在行のインデックス</param>
    ''' <returns>現在行の内容を返す</returns>
    Private Function ConvertDataRowToContentRow(ByVal dr As DataRow, ByVal rowIndex As Integer) As Row
        Dim r As New Row With
        {
            .RowIndex = Convert.ToUInt32(rowIndex)
        }

        ' Every column gets a cell in column order, DBNull fields included, so column i always
        ' maps to letter i+1.
        For i As Integer = 0 To dr.Table.Columns.Count - 1
            Dim c As Cell = CreateCellContent(i + 1, rowIndex, dr(i))
            r.AppendChild(c)
        Next

        Return r
    End Function

    ''' <summary>
    ''' 各行をセルの内容をセッティング
    ''' </summary>
    ''' <param name="columnIndex">列のインデックス</param>
    ''' <param name="rowIndex">現在行のインデックス</param>
    ''' <param name="cValue">セルの内容</param>
    ''' <returns>セルへの内容を返す</returns>
    Private Function CreateCellContent(ByVal columnIndex As Integer, ByVal rowIndex As Integer, ByVal cValue As Object) As Cell
        Dim c As New Cell()
        Try
            '値をセットする
            c.CellValue = New CellValue(Convert.ToString(cValue))

            ' Only Int32 and Decimal are typed Number. Double, Int64 and all other types fall to
            ' String and are stored as text in the current culture's formatting; a DBNull field
            ' gives an empty text. Numbers, booleans and dates are written in the file format's
            ' own forms, whatever the culture.
            Select Case cValue.GetType.ToString
                Case "System.Int32"
                    c.DataType = CellValues.Number
                Case "System.Decimal"
                    c.CellValue = New CellValue(CDec(cValue))
                    c.DataType = CellValues.Number
                Case "System.Boolean"
                    ' Boolean cells hold 1 or 0, not the True and False text from
                    ' Convert.ToString.
                    c.CellValue = New CellValue(If(CBool(cValue), "1", "0"))
                    c.DataType = CellValues.Boolean
                Case "System.TimeSpan"
                    ' A time is a date-time on Excel's day zero, 30 December 1899.
                    c.CellValue = New CellValue(DateTime.FromOADate(0).Add(CType(cValue, TimeSpan)))
                    c.DataType = CellValues.Date
                Case "System.DateTime"
                    c.CellValue = New CellValue(CDate(cValue))
                    c.DataType = CellValues.Date
                Case Else
                    c.DataType = CellValues.String
            End Select
        Catch ex As Exception
            ' Nothing makes GetType throw, so it ends here as an empty cell typed Error.
            c.CellValue = New CellValue("")
            c.DataType = CellValues.Error
        End Try
        ' The reference is set after the Try, so error cells are addressed too. For example,
        ' column 3 of row 5 gives "C5".
        c.CellReference = GenerateColumnNameByColumnID(columnIndex) & rowIndex

        Return c
    End Function

    ''' 現在列や行のアドレスをCellのアドレスに変換
    ''' <param name="columnIndex">列インデックス</param>
    ''' <returns>現在列のアドレス</returns>
    Private Function GenerateColumnNameByColumnID(ByVal columnIndex As Integer) As String
        Dim digit As Integer
        Dim columnName As String = String.Empty
        Dim dividend As Integer = columnIndex
        ' Letters count in base 26 with no zero digit. For 28, digit 1 gives "B" and the dividend
        ' becomes 1. Digit 0 then gives "A", so the result is "AB". For 26, digit 25 gives "Z" and
        ' the dividend becomes 0. Zero or a negative index gives an empty string.
        While dividend > 0
            digit = (dividend - 1) Mod 26
            columnName = Convert.ToChar(65 + digit).ToString() & columnName
            dividend = (dividend - digit) \ 26
        End While

        Return columnName
    End Function

End Class
