Imports System.Text.RegularExpressions
Public Class ValidationHelper
    ''' <summary>
    ''' Leading digits must be followed by a letter, and the top-level label must be 2 to 9 letters.
    ''' </summary>
    Public Shared Email_Rule As String = "^[0-9]*[a-zA-Z]([.\w]*[0-9a-zA-Z])*@([a-zA-Z][-\w\.]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9}$"
    Public Shared PostCode_Rule As String = "^[A-PR-UWYZ]((\d(\d|[A-HJKSTUW])?)|([A-HK-Y]\d(\d|[ABEHMNPRV-Y])?)) \d[ABD-HJLNP-UW-Z]{2}$"
    Public Shared IsNum_Rule As String = "^[0-9]{0,}$"

    Public Shared Function IsNum() As Boolean
    End Function

    ''' <summary>
    ''' string replace
    ''' </summary>
    ''' <param name="Text">string which replace</param>
    ''' <param name="TextToReplace">文字列群 </param>
    ''' <param name="ReplacedText">replacement text</param>
    Public Shared Function ReplaceText(ByVal Text As String, ByVal TextToReplace() As String, ByVal ReplacedText As String) As String
        For i As Integer = 0 To TextToReplace.Length - 1
            ' Each entry must be non-empty, because Nothing or "" makes Replace throw.
            Text = Text.Replace(TextToReplace(i), ReplacedText)
        Next
        Return Text

    End Function
    Public Function GetFilePathOnly(ByVal filePath As String) As String

        ' With no backslash, pos is -1 and Substring throws.
        Dim pos As Integer = filePath.LastIndexOf("\")
        Return filePath.Substring(0, pos)
    End Function

    Public Function GetFileName(ByVal filePath As String) As String
        Dim pos As Integer = filePath.LastIndexOf("\")
        ' With no backslash, pos + 1 is 0, so the whole string is returned.
        Return filePath.Substring(pos + 1)
    End Function
    'Return True if this customer code is valid

    Public Shared Function ValidCustomerCode(ByVal customerCode As String) As Boolean
        Return Regex.IsMatch(customerCode, "^[0-9]{6}$")
    End Function 'ValidCustomerCode
    'Return True is number is valid (allowed negative signs and decimal point, no commas) 
    Public Shared Function ValidateNumber(ByVal number As Double) As Boolean
        ' The text comes from Double.ToString in the current culture, so exponent forms such as
        ' 1E+20 and a comma decimal separator do not match.
        Return Regex.IsMatch(number.ToString(), "^(-|)(\d+\.\d+|0|\d+)$") ' -01.23 is also valid
    End Function 'ValidateNumber

    ''' <summary>
    ''' Determines whether a string is a valid format for an email address.
    ''' </summary>
    ''' <param name="emailAddress">The email address to be tested.</param>
    ''' <returns>
    ''' <c>true</c> if the given <paramref name="emailAddress" /> is valid;
    ''' otherwise <c>false</c>.
    ''' </returns>
    Public Shared Function ValidateEmailAddress(ByVal emailAddress As String) As Boolean
        Return Regex.IsMatch(emailAddress, Email_Rule)
    End Function

    ''' <summary>
    ''' This pattern will allow for most common postcode formats
    ''' </summary>
    ''' <param name="postcode">The postcode to be tested.</param>

    Public Shared Function ValidatePostCode(ByVal postcode As String) As Boolean

        ' This uses its own pattern, not PostCode_Rule. [A-Z-[CIKMOV]] is .NET class subtraction:
        ' any capital letter except C, I, K, M, O and V. Upper case and exactly one space are
        ' required.
        Return Regex.IsMatch(postcode, "^[A-Z]{1,2}[0-9R][0-9A-Z]? [0-9][A-Z-[CIKMOV]]{2}$")
    End Function

    Public Shared Function IsNum(ByVal number As String) As Boolean
        ' {0,} also matches the empty string, so "" returns True. Signs and decimal points fail.
        Return Regex.IsMatch(number, IsNum_Rule)
    End Function

End Class
