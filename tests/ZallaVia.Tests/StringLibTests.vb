Imports Xunit

Public Class StringLibTests
    ' Delimiters inside quotes are kept, fields are trimmed then unquoted, doubled quotes collapse.
    <Theory>
    <InlineData("a,""b,c"",d", ","c, "a|b,c|d")>
    <InlineData("""a """"q"""" b"",x", ","c, "a ""q"" b|x")>
    <InlineData(" ""x"" , y ,"" z """, ","c, "x|y| z ")>
    <InlineData("a,"""",b", ","c, "a||b")>
    <InlineData("a;b,c;", ";"c, "a|b,c|")>
    Public Sub CSVparseSplitsOutsideQuotes(line As String, delim As Char, expected As String)
        Xunit.Assert.Equal(expected.Split("|"c), StringLib.CSVparse(line, delim))
    End Sub

    ' A line with no delimiter outside quotes gives Nothing, not a one-element array.
    <Theory>
    <InlineData("abc")>
    <InlineData("""a,b""")>
    <InlineData("")>
    Public Sub CSVparseWithoutDelimiterGivesNothing(line As String)
        Xunit.Assert.Null(StringLib.CSVparse(line, ","c))
    End Sub

    <Fact>
    Public Sub AddPrefixOnlyWhenMissing()
        Xunit.Assert.Equal("T:Task", StringLib.AddPrefix("Task", "T:"))
        Xunit.Assert.Equal("T:Task", StringLib.AddPrefix("T:Task", "T:"))
        Xunit.Assert.Equal("T:T", StringLib.AddPrefix("T", "T:"))
    End Sub

    ' Only a leading, case-sensitive prefix is removed; Nothing or empty gives "".
    <Theory>
    <InlineData("T:Task", "Task")>
    <InlineData("Task", "Task")>
    <InlineData("xT:Task", "xT:Task")>
    <InlineData("t:Task", "t:Task")>
    <InlineData(Nothing, "")>
    <InlineData("", "")>
    Public Sub RemovePrefixOnlyAtStart(source As String, expected As String)
        Xunit.Assert.Equal(expected, StringLib.RemovePrefix(source, "T:"))
    End Sub

    ' Only ASCII digits at the start count; a sign or point ends the run.
    <Theory>
    <InlineData("123ab", "123")>
    <InlineData("14.0.0.7012", "14")>
    <InlineData("42", "42")>
    <InlineData("-5", "")>
    <InlineData("abc", "")>
    <InlineData("", "")>
    Public Sub IntegerStartOfStringTakesLeadingDigits(str As String, expected As String)
        Xunit.Assert.Equal(expected, StringLib.IntegerStartOfString(str))
    End Sub
End Class
