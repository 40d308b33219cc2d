Imports System.IO
Imports Xunit

Public Class StringFuncTests

    <Fact>
    Public Sub RemovesTagsThenShortens()
        ' Tags are removed even when one spans a line break, and the text around them, spaces
        ' included, is kept.
        Assert.Equal("ac", StringFunc.RemoveHTMLTag("a<b>c</b>"))
        Assert.Equal("x y", StringFunc.RemoveHTMLTag("x<br" & vbLf & "/> y"))
        ' Tags are stripped before the text is cut to 5 characters. Text already shorter, such as
        ' "Hi", is returned whole.
        Assert.Equal("Hello", StringFunc.Get_FirstCertainText("<p>Hello world</p>", 5))
        Assert.Equal("Hi", StringFunc.Get_FirstCertainText("<p>Hi</p>", 5))
    End Sub

    <Fact>
    Public Sub ReadsFileAndReplacesPairsInOrder()
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllText(path, "one two")
        Dim func As New StringFunc
        ' Pairs apply in order: "one"→"two" gives "two two", then "two"→"three" gives "three
        ' three". The pair with a Nothing key must be passed over without error.
        Dim pairs As String()() = {New String() {"one", "two"}, New String() {Nothing, "x"}, New String() {"two", "three"}}

        Assert.Equal("one two", func.ReadTextFromFile(path))
        Assert.Equal("three three", func.ReadFileWithReplaceText(path, pairs))
        File.WriteAllText(path, "")
        ' An empty file gives an empty string, with no replacement attempted.
        Assert.Equal("", func.ReadFileWithReplaceText(path, pairs))
        File.Delete(path)
        ' Assert.Throws(Of Exception) needs exactly the base Exception type, with this message,
        ' not a subclass such as FileNotFoundException.
        Assert.Equal("File not found.", Assert.Throws(Of Exception)(Function() func.ReadTextFromFile(path)).Message)
    End Sub

    <Fact>
    Public Sub SmallHelpers()
        ' The timestamp must be exactly 14 digits and nothing else.
        Assert.Matches("^\d{14}$", StringFunc.GetTimeStamp())
        ' A backslash is appended only when the path does not already end with one.
        Assert.Equal("C:\out\", StringFunc.AddSlash("C:\out"))
        Assert.Equal("C:\out\", StringFunc.AddSlash("C:\out\"))
        Assert.Equal("none", StringFunc.Coalesce(DBNull.Value, "none"))
        Assert.Equal("12", StringFunc.Coalesce(12, "none"))
        ' Nothing gives Nothing, not the fallback; only DBNull is replaced.
        Assert.Null(StringFunc.Coalesce(Nothing, "none"))
    End Sub

    <Fact>
    Public Sub CellReferenceGivesColumnAndRow()
        Dim cell As New XLSXCell("AB12", "x")
        ' AB is 1×26 + 2 = 28.
        Assert.Equal(28, cell.CellColumnIndex)
        Assert.Equal(12, cell.CellRowIndex)
        Dim noRow As New XLSXCell("AB", "x")
        ' A reference with no digits gives column 0 and row 1.
        Assert.Equal(0, noRow.CellColumnIndex)
        Assert.Equal(1, noRow.CellRowIndex)
    End Sub

    <Fact>
    Public Sub ListsFilesWithAndWithoutSubfolders()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        File.WriteAllText(Path.Combine(folder, "sub", "b.txt"), "b")
        File.WriteAllText(Path.Combine(folder, "a.txt"), "a")

        Dim helper As New FileHelper
        Assert.Equal({"a.txt"}, helper.GetAllFilesOnTheDirectory(folder, False).Select(Function(f) f.Name))
        ' The recursive listing also reaches sub/b.txt, in the order shown.
        Assert.Equal({"a.txt", "b.txt"}, helper.GetAllFilesOnTheDirectory(folder, True).Select(Function(f) f.Name))
        Directory.Delete(folder, True)
    End Sub

End Class
