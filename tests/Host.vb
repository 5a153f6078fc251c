' Plugin keeps its functions and the spreadsheet application in Shared fields.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Calls the plug-in as the host does, on workbooks made for each test.
''' </summary>
Friend Module Host
    Private ReadOnly _plugin As Plugin = Start()

    Private Function Start() As Plugin
        Dim p As New Plugin()
        p.Initialize()
        Return p
    End Function

    ''' <summary>
    ''' Evaluates one call with a fresh log and gives the result's text.
    ''' </summary>
    Function Eval(text As String, Optional context As Store = Nothing) As String
        File.Delete(Plugin.LogFile)
        Dim result As Entry = Nothing
        Assert.True(_plugin.TryEvaluateExpression(New Entry(text), If(context, New Store()), result))
        Return result.Text
    End Function

    Function Logged() As String
        Return File.ReadAllText(Plugin.LogFile)
    End Function

    Function InLanguage(abbr As String) As Store
        Dim context As New Store()
        context.SessionProfile.CurrentLanguage.Abbr = abbr
        Return context
    End Function

    ''' <summary>
    ''' A workbook book.xlsx in a folder of its own, with the sheets Data, Notes and 1.
    ''' Data: 2.25 at (1,1), hello at (1,2), 20 at (2,1), 30 at (3,1).
    ''' </summary>
    Function NewBook() As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName(), "book.xlsx")
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        Using wb As New XLWorkbook()
            Dim data As IXLWorksheet = wb.AddWorksheet("Data")
            data.Cell(1, 1).Value = 2.25
            data.Cell(1, 2).Value = "hello"
            data.Cell(2, 1).Value = 20
            data.Cell(3, 1).Value = 30
            wb.AddWorksheet("Notes").Cell(1, 1).Value = "notes"
            wb.AddWorksheet("1").Cell(1, 1).Value = "sheet named 1"
            wb.SaveAs(path)
        End Using
        Return path
    End Function

    Function CellOf(path As String, row As Integer, column As Integer) As XLCellValue
        Using wb As New XLWorkbook(path)
            Return wb.Worksheet("Data").Cell(row, column).Value
        End Using
    End Function
End Module
