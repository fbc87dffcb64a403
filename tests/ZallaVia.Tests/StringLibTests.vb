Imports Xunit

Public Class StringLibTests
    <Fact>
    Public Sub CSVparseKeepsQuotedCommas()
        Dim values = StringLib.CSVparse("""a,b"",c", ","c)
        Xunit.Assert.Equal(2, values.Length)
    End Sub
End Class
