''' <summary>
''' Checks writeCell through Host.Eval: a successful write gives 1 and is found in the saved file
''' when CellOf reads it back, while a bad sheet, position or value gives 0 with its message logged
''' and a missing file throws.
''' </summary>
Public Class WriteCellTests
    <Fact>
    Sub WritesANumberThatIsSaved()
        Dim book As String = NewBook()
        Assert.Equal("1", Eval($"writeCell(3.5,""{book}"",""Data"",2,3)"))
        Assert.Equal(3.5, CellOf(book, 2, 3).GetNumber())
        ' The application quit after the first call; the next one starts another.
        Assert.Equal("1", Eval($"writeCell(4,""{book}"",""Data"",2,3)"))
        Assert.Equal(4, CellOf(book, 2, 3).GetNumber())
    End Sub

    <Fact>
    Sub TextIsStoredAsTextWithoutItsQuotes()
        Dim book As String = NewBook()
        Assert.Equal("1", Eval($"writeCell(""12"",""{book}"",""Data"",4,1,keep)"))
        ' The quoted 12 is stored as text without its quotes rather than as a number.
        Assert.Equal("12", CellOf(book, 4, 1).GetText())
    End Sub

    <Fact>
    Sub ALanguageWithoutMessagesFallsBackToEnglish()
        Assert.Equal("File doesn't exist.", Assert.Throws(Of Exception)(Function() Eval("writeCell(1,""missing.xlsx"",""Data"",1,1)", InLanguage("UKR"))).Message)
        ' UKR has no message set, so both the thrown and the logged messages are the English ones.
        Assert.Equal("0", Eval($"writeCell(1,""{NewBook()}"",""Nope"",1,1)", InLanguage("UKR")))
        Assert.Contains("No worksheet found by specified name or id.", Logged())
    End Sub

    <Fact>
    Sub ABadPositionOrValueIsLoggedAndGives0()
        Dim book As String = NewBook()
        ' Row 0 is below the 1-based range.
        Assert.Equal("0", Eval($"writeCell(5,""{book}"",""Data"",0,1)"))
        Assert.Contains("No cell found by specified position.", Logged())
        Assert.Equal("0", Eval($"writeCell(x,""{book}"",""Data"",1,1)"))
        Assert.Contains("[ERROR]", Logged())
    End Sub
End Class
