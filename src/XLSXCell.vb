''' <summary>
''' Holds a cell reference and its value, and the constructor derives 1-based column and row indexes
''' by passing the letters before the trailing row digits to RetrieveColumnIndex.
''' </summary>
Public Class XLSXCell

    Public Property CellName As String
    Public Property CellValue As String
    Public Property CellColumnIndex As Integer
    Public Property CellRowIndex As Integer

    Public Sub New(ByVal _CellName As String, ByVal _CellValue As String)
        CellName = _CellName
        CellValue = _CellValue
        Dim _RowDigits As String = StringFunc.Get_NumberFromString(CellName)

        ' With no row digits, the row becomes 1 and the column stays 0.
        If _RowDigits = "" Then
            CellRowIndex = 1
        Else
            Me.CellColumnIndex = CInt(RetrieveColumnIndex(CellName.Substring(0, CellName.Length - _RowDigits.Length)))
            CellRowIndex = CInt(_RowDigits)
        End If
    End Sub

    Public Function RetrieveColumnIndex(ByVal CellName As String) As String
        Dim _ColumnIndex As Integer

        CellName = CellName.ToUpper()
        _ColumnIndex = 0
        For Each _Char As Char In CellName
            ' Letters count as base-26 digits with A=1, so "AB" gives 1*26+2 = 28.
            _ColumnIndex = _ColumnIndex * 26 + AscW(_Char) - 65 + 1
        Next

        Return CStr(_ColumnIndex)
    End Function

End Class
