''' <summary>
''' Absent or empty options fall back to the given default, "1" and "0" read as true and false, and
''' a repeated option such as -verb yields its first value.
''' </summary>
Public Class CCmdLineParserTests
    <Fact>
    Public Sub DefaultsBooleansAndRepeatedOptions()
        Dim oParser As New CCmdLineParser({"VisioHelper.exe", "-prange", "", "-bw", "1", "-collate", "0", "-verb", "print", "-verb", "convert"})
        Assert.Equal("all", oParser.GetFeatureValue("-prange", "all"))
        Assert.Equal("no", oParser.GetFeatureValue("-log", "no"))
        Assert.Equal(1, oParser.GetIntegerFeatureValue("-copies", 1))
        Assert.True(oParser.GetBooleanFeatureValue("-bw", False))
        Assert.False(oParser.GetBooleanFeatureValue("-collate", True))
        Assert.Equal("print", oParser.GetFeatureValue("-verb", ""))
    End Sub
End Class
