''' <summary>
''' Checks the plug-in as a whole: Initialize registers readCell and writeCell at two argument
''' counts each and logs them, Dispose deletes the log, and a call whose argument count matches no
''' registered term is refused.
''' </summary>
Public Class PluginTests
    <Fact>
    Sub InitializeListsTheTermsAndLogsThemAndDisposeDeletesTheLog()
        Dim plugin As New Plugin()
        plugin.Initialize()
        ' Each term becomes name(argument count) followed by its description in the default
        ' language, and the list is sorted before comparing so the test does not rely on the order
        ' GetTermsHandled returns.
        Dim terms As String() = Array.ConvertAll(plugin.GetTermsHandled(New SessionProfile()), Function(t) $"{t.Text}({t.ArgsCount}) {t.Description}")
        Assert.Equal({"readCell(4) (file,sheet,row,col) imports data from the Excel cell.",
                      "readCell(5) (file,sheet,row,col,keep) imports data from the Excel cell.",
                      "writeCell(5) ('value', 'fileName', 'sheetName', 'row', 'column') - Exports data to the Excel cell.",
                      "writeCell(6) ('value', 'fileName', 'sheetName', 'row', 'column', keep) - Exports data to the Excel cell."},
                     terms.OrderBy(Function(t) t))
        Assert.Equal(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ExcelIOCom.log"), Plugin.LogFile)
        Assert.Contains("readCell(5) - (file,sheet,row,col,keep)", File.ReadAllText(Plugin.LogFile))
        Assert.Contains("4 function(s) loaded.", File.ReadAllText(Plugin.LogFile))

        Dim book As String = NewBook()
        ' Eval goes through Host's own plug-in instance, not the one built here, and keep leaves
        ' the shared application open across the Dispose below.
        Assert.Equal("2.25", Eval($"readCell(""{book}"",""Data"",1,1,keep)"))
        plugin.Dispose()
        Assert.False(File.Exists(Plugin.LogFile))
        ' Without keep this call quits the shared application, so no workbook stays open for later
        ' tests, and it shows the Host instance still evaluates after this one is disposed.
        Assert.Equal("2.25", Eval($"readCell(""{book}"",""Data"",1,1)"))
    End Sub

    <Fact>
    Sub ACallWithAnotherArgumentCountIsNotHandled()
        Dim plugin As New Plugin()
        plugin.Initialize()
        Dim result As Entry = Nothing
        ' Three arguments match neither readCell term (4 or 5), so the call is refused and result
        ' stays Nothing.
        Assert.False(plugin.TryEvaluateExpression(New Entry("readCell(""book.xlsx"",1,1)"), New Store(), result))
        Assert.Null(result)
    End Sub
End Class
