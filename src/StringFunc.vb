Imports Microsoft.VisualBasic
Imports System
Imports System.Text.RegularExpressions
Public Class StringFunc
    ''' <summary>
    ''' The match is non-greedy, so each tag ends at the nearest &gt;, and "a&lt;b&gt;c&lt;/b&gt;"
    ''' gives "ac". (.|\n) lets a tag span lines. A &lt; with no closing &gt; is left as it is.
    ''' </summary>
    Private Shared HTMLTAG_RULE As String = "<(.|\n)*?>"

    ''' <summary>
    ''' 字符串中的HTML标记替换为空字符
    ''' </summary>
    ''' <param name="OrigText">元字串</param>
    ''' <remarks>匹配标记作为递归循环遇到的标记之间的字符长度为零或更多的任何对<tag>和< / TAG > </remarks>
    Public Shared Function RemoveHTMLTag(ByVal OrigText As String) As String
        Return Regex.Replace(OrigText, HTMLTAG_RULE, String.Empty)
    End Function

    ''' <summary>
    ''' 从字符串左边取一定长度的字符串
    ''' </summary>
    ''' <param name="OrigText">原字符串</param>
    ''' <param name="TextLimit">取前面字符个数</param>
    Public Shared Function Get_FirstCertainText(ByVal OrigText As String, ByVal TextLimit As Integer) As String
        Dim rtnText As String = RemoveHTMLTag(OrigText)
        ' The limit counts characters after tags are stripped. A negative TextLimit makes
        ' Substring throw.
        If rtnText.Length > TextLimit Then
            rtnText = rtnText.Substring(0, TextLimit)
        End If
        Return rtnText
    End Function

    ''' <summary>
    ''' テキストファイルの内容をstringに変換
    ''' </summary>
    ''' <param name="FileToRead">file path</param>
    Public Function ReadTextFromFile(ByVal FileToRead As String) As String
        Dim returnString As String = ""
        If IO.File.Exists(FileToRead) Then
            Dim sr As New IO.StreamReader(FileToRead)
            Try
                returnString = sr.ReadToEnd()
            Finally
                sr.Close()
            End Try
        Else
            ' A missing file raises a plain Exception, not FileNotFoundException.
            Throw New Exception("File not found.")
        End If
        Return returnString
    End Function

    ''' <summary>
    ''' the digits that the text holds, "AB12" gives "12"; "" where it holds none
    ''' </summary>
    ''' <param name="OrigText">source</param>
    Public Shared Function Get_NumberFromString(ByVal OrigText As String) As String
        Return Regex.Replace(OrigText, "[^0-9]", String.Empty)
    End Function

    ''' <summary>
    ''' get current timestamp
    ''' </summary>
    Public Shared Function GetTimeStamp() As String
        ' The stamp is fourteen digits of local time, so stamps sort correctly as text.
        Return String.Format("{0:yyyyMMddHHmmss}", Now)
    End Function


    ''' <summary>
    ''' string replace
    ''' </summary>
    ''' <param name="OrigText">string which replace</param>
    ''' <param name="ReplaceText">First Array is Replace from,Second Array is replace to</param>
    Public Function TextToReplace(ByVal OrigText As String, ByVal ReplaceText As String()()) As String
        Dim tmpText As String = OrigText
        For i As Integer = 0 To ReplaceText.Length - 1

            ' Pairs with a Nothing side are skipped. Pairs run in order, so later pairs see the
            ' results of earlier ones. Each inner array needs two elements, and an empty "from"
            ' string throws.
            If ReplaceText(i)(0) IsNot Nothing AndAlso ReplaceText(i)(1) IsNot Nothing Then
                tmpText = tmpText.Replace(ReplaceText(i)(0), ReplaceText(i)(1))
            End If
        Next
        Return tmpText

    End Function

    ''' <summary>
    ''' read file and replace text
    ''' </summary>
    ''' <param name="FileToRead">file path </param>
    ''' <param name="ReplaceText">First Array is Replace from,Second Array is replace to</param>
    Public Function ReadFileWithReplaceText(ByVal FileToRead As String, ByVal ReplaceText As String()()) As String

        Dim rtnText As String = ""
        rtnText = ReadTextFromFile(FileToRead)
        ' An empty file is returned as it is, without any replacing.
        If rtnText <> "" Then
            rtnText = Me.TextToReplace(rtnText, ReplaceText)
        End If
        Return rtnText
    End Function

    ''' <summary>
    ''' add path slice
    ''' </summary>
    ''' <param name="DirectoryPath">directory path</param>
    Public Shared Function AddSlash(ByVal DirectoryPath As String) As String
        Dim tmpStr = DirectoryPath
        ' Only a backslash counts as a separator. An empty path makes Substring throw.
        If tmpStr.Substring(tmpStr.Length - 1) <> "\" Then
            tmpStr = tmpStr & "\"
        End If

        Return tmpStr
    End Function

    ''' <summary>
    ''' if DBNull then return DefaultValue,if not DBnull, return value
    ''' </summary>
    ''' <param name="OrigText">source</param>
    ''' <param name="DefaultValue">default value</param>
    ''' <returns>result</returns>
    Public Shared Function Coalesce(ByVal OrigText As Object, Optional ByVal DefaultValue As String = "") As String
        Dim tmpStr = DefaultValue
        ' Nothing is not DBNull, so it converts to Nothing rather than to DefaultValue. A value
        ' that can't be cast to String throws.
        If Not IsDBNull(OrigText) Then
            tmpStr = CType(OrigText, String)
        End If
        Return tmpStr
    End Function


End Class
