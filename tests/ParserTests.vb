''' <summary>
''' Checks that Arguments reads "-name value", "--name=value" split at the first equals sign, quoted
''' values and bare flags as "true", answers "U" with bob despite a later "-U eve", and gives Null
''' for the leading address.
''' </summary>
Public Class ArgumentsTests
    <Fact>
    Public Sub ReadsNamesValuesAndFlags()
        Dim params As New Arguments({"example.com", "-u", "bob", "--p=se=cret", "-q", """x y""", "-v", "-U", "eve", "-n"})
        Assert.Equal("bob", params("u"))
        Assert.Equal("se=cret", params("p"))
        Assert.Equal("x y", params("q"))
        Assert.Equal("true", params("v"))
        Assert.Equal("true", params("n"))
        Assert.Equal("bob", params("U"))
        Assert.Null(params("example.com"))
    End Sub
End Class

Public Class NumberListTests
    <Fact>
    Public Sub TracksMinimumMaximumAndRoundedAverage()
        Dim times As New NumberList()
        times.Add(12)
        Assert.Equal(12, times.Minimum)
        Assert.Equal(12, times.Maximum)
        times.Add(10)
        times.Add(13)
        Assert.Equal(10, times.Minimum)
        Assert.Equal(13, times.Maximum)
        ' (12 + 10 + 13) / 3 is about 11.67, which rounds to 12; truncating would give 11.
        Assert.Equal(12, times.Average())
    End Sub
End Class
