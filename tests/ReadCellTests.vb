''' <summary>
''' Runs readCell through Host.Eval, each test on a fresh book from NewBook. A failure inside the
''' spreadsheet work comes back as the text 0 with its message in the log, while a missing file
''' throws instead. Eval deletes the log first, so each Logged check sees only the call just before
''' it.
''' </summary>
Public Class ReadCellTests
    <Fact>
    Sub ReadsANumberCell()
        Assert.Equal("2.25", Eval($"readCell(""{NewBook()}"",""Data"",1,1)"))
    End Sub

    <Fact>
    Sub NumbersTakeTheSessionDecimalSymbolAndOtherValuesAreQuoted()
        Dim book As String = NewBook()
        Dim context As New Store()
        context.SessionProfile.DecimalSymbol = ","c
        ' The standard decimal point is swapped for the session's comma, so 2.25 comes back as
        ' 2,25.
        Assert.Equal("2,25", Eval($"readCell(""{book}"",""Data"",1,1)", context))
        Assert.Equal("""hello""", Eval($"readCell(""{book}"",""Data"",1,2)"))
    End Sub

    <Fact>
    Sub SheetIsAnExactNameOrA1BasedIndexRoundedHalfToEven()
        Dim book As String = NewBook()
        Assert.Equal("""notes""", Eval($"readCell(""{book}"",""Notes"",1,1)"))
        ' 2.5 rounds half to even to 2, which selects Notes, the second sheet.
        Assert.Equal("""notes""", Eval($"readCell(""{book}"",2.5,1,1)"))
        ' Text that parses as an index in range wins over the sheet named 1.
        Assert.Equal("2.25", Eval($"readCell(""{book}"",""1"",1,1)"))
        ' Names match case-sensitively, so data misses the sheet Data.
        Assert.Equal("0", Eval($"readCell(""{book}"",""data"",1,1)"))
        Assert.Contains("No worksheet found by specified name or id.", Logged())
        ' The book has three sheets, so index 4 finds none and the result stays 0.
        Assert.Equal("0", Eval($"readCell(""{book}"",4,1,1)"))
    End Sub

    <Fact>
    Sub RowAndColumnAre1BasedAndRoundedHalfToEven()
        Dim book As String = NewBook()
        ' Row 2.5 rounds to 2, where Data holds 20.
        Assert.Equal("20", Eval($"readCell(""{book}"",""Data"",2.5,1)"))
        ' Column 0.5 rounds half to even to 0, which is below the 1-based range.
        Assert.Equal("0", Eval($"readCell(""{book}"",""Data"",1,0.5)"))
        Assert.Contains("No cell found by specified position.", Logged())
    End Sub

    <Fact>
    Sub AnEmptyCellIsLoggedAndGives0()
        ' Cell (9,9) is blank, so reading its value fails and the error is logged.
        Assert.Equal("0", Eval($"readCell(""{NewBook()}"",""Data"",9,9)"))
        Assert.Contains("[ERROR]", Logged())
    End Sub

    <Fact>
    Sub FileExpandsVariablesAndResolvesAgainstTheWorksheetElseTheCurrentFolder()
        Dim folder As String = Path.GetDirectoryName(NewBook())
        Environment.SetEnvironmentVariable("EXCELIO_TEST_DIR", folder)
        ' The variable is expanded before the existence check, so the path reaches the new folder.
        Assert.Equal("2.25", Eval("readCell(""%EXCELIO_TEST_DIR%/book.xlsx"",""Data"",1,1)"))

        Dim context As New Store() With {.FileName = Path.Combine(folder, "sheet.sm")}
        ' The relative name is resolved against the folder of FileName; sheet.sm itself need not
        ' exist.
        Assert.Equal("2.25", Eval("readCell(""book.xlsx"",""Data"",1,1)", context))

        Dim current As String = Environment.CurrentDirectory
        Try
            Environment.CurrentDirectory = folder
            ' With no FileName the name stays relative to the current directory, which the Finally
            ' restores for later tests.
            Assert.Equal("2.25", Eval("readCell(""book.xlsx"",""Data"",1,1)"))
        Finally
            Environment.CurrentDirectory = current
        End Try
    End Sub

    <Fact>
    Sub AMissingFileThrowsInTheSessionLanguageWithoutStartingTheApplication()
        ' Clearing the application first lets the Null check below prove the missing-file check
        ' ran before any application was created.
        Plugin.ExcelApp = Nothing
        Assert.Equal("Указанный файл не существует.", Assert.Throws(Of Exception)(Function() Eval("readCell(""missing.xlsx"",1,1,1)", InLanguage("RUS"))).Message)
        ' UKR has no message set, so the English text is expected.
        Assert.Equal("File doesn't exist.", Assert.Throws(Of Exception)(Function() Eval("readCell(""missing.xlsx"",1,1,1)", InLanguage("UKR"))).Message)
        Assert.Null(Plugin.ExcelApp)
    End Sub

    <Fact>
    Sub KeepHoldsTheOpenedWorkbookForTheNextCallAndWithoutItTheApplicationQuits()
        Dim book As String = NewBook()
        Assert.Equal("2.25", Eval($"readCell(""{book}"",""Data"",1,1,keep)"))
        Using wb As New XLWorkbook(book)
            wb.Worksheet("Data").Cell(1, 1).Value = 7
            wb.Save()
        End Using
        ' keep in any letter case leaves the workbook open, so the cached 2.25 is read although
        ' the file now holds 7.
        Assert.Equal("2.25", Eval($"readCell(""{book}"",""Data"",1,1,KEEP)"))
        ' Any other fifth argument still reads the open workbook, but the application then quits.
        Assert.Equal("2.25", Eval($"readCell(""{book}"",""Data"",1,1,other)"))
        ' A new application opens the file again and sees 7.
        Assert.Equal("7", Eval($"readCell(""{book}"",""Data"",1,1)"))
    End Sub
End Class
