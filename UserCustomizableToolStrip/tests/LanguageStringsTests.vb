Imports Xunit

Public Class LanguageStringsTests
    <Fact>
    Public Sub ValuesRunFromZeroToTwelveWithNoGaps()
        Dim values = CType([Enum].GetValues(GetType(CustomizableToolStripLanguageStrings)), Integer())
        ' Sorting lets the comparison check the set of values regardless of the order GetValues
        ' returns.
        Array.Sort(values)
        ' Range(0, 13) yields 0 through 12, so any gap, duplicate or extra value fails.
        Assert.Equal(Enumerable.Range(0, 13).ToArray(), values)
    End Sub
End Class
