Public Class WriteCellTests
    <Fact>
    Sub WritesANumberThatIsSaved()
        Dim book As String = NewBook()
        Assert.Equal("1", Eval($"writeCell(3.5,""{book}"",""Data"",2,3)"))
        Assert.Equal(3.5, CellOf(book, 2, 3).GetNumber())
    End Sub

    <Fact>
    Sub TextIsStoredAsTextWithoutItsQuotes()
        Dim book As String = NewBook()
        Assert.Equal("1", Eval($"writeCell(""12"",""{book}"",""Data"",4,1,keep)"))
        Assert.Equal("12", CellOf(book, 4, 1).GetText())
    End Sub

    <Fact>
    Sub ALanguageWithoutMessagesFallsBackToEnglish()
        Assert.Equal("File doesn't exist.", Assert.Throws(Of Exception)(Function() Eval("writeCell(1,""missing.xlsx"",""Data"",1,1)", InLanguage("UKR"))).Message)
        Assert.Equal("0", Eval($"writeCell(1,""{NewBook()}"",""Nope"",1,1)", InLanguage("UKR")))
        Assert.Contains("No worksheet found by specified name or id.", Logged())
    End Sub

    <Fact>
    Sub ABadPositionIsLoggedAndGives0()
        Assert.Equal("0", Eval($"writeCell(5,""{NewBook()}"",""Data"",0,1)"))
        Assert.Contains("No cell found by specified position.", Logged())
    End Sub
End Class
