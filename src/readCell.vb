' Reads one cell from a workbook for the host's readCell function. It turns the first argument
' into a full file path, picks a worksheet by position or by name, and reads the cell at the given
' row and column, giving back a number or quoted text. The spreadsheet application lives in
' Plugin's shared ExcelApp field. It is created on first need and quit after each call unless the
' call ends with keep. Errors raised inside the Try are logged through Plugin.LogError rather than
' thrown, and the result then stays 0.
Option Explicit On
Imports SMath.Manager
Imports SMath.Math
Imports SMath.Math.Numeric
Imports Excel = Microsoft.Office.Interop.Excel

' Imports data from the Excel cell.
' readCell (file, sheet, row, col) | keep
' See Also: _Plugin_Excel, writeCell
Public Class readCell
    Implements IFunction

    ''' <summary>
    ''' Argument counts the function accepts: four, or five when keep follows.
    ''' </summary>
    Public Shared Arguments As Integer() = {4, 5}

    Public ReadOnly Property Info As Term Implements IFunction.Info

    Public Sub New(childCount As Integer)
        ' childCount becomes the term's argument count, which GetTermInfo reads to choose between
        ' the four- and five-argument signatures.
        Info = New Term("readCell", TermType.Function, childCount)
    End Sub

    Private ReadOnly _description As New Dictionary(Of String, String) From {
      {"ENG", "imports data from the Excel cell."},
      {"RUS", "импортирует данные из файла Excel."},
      {"UKR", "импортирует данные из файла Excel."},
      {"BEL", "импортирует данные из файла Excel."}
    }

    ''' <summary>
    ''' Indexed by position in TryEvaluateExpression: 0 is a missing file, 1 no workbook, 2 no
    ''' sheet, 3 a bad cell position. Languages without an entry here fall back to ENG, even where
    ''' _description has one.
    ''' </summary>
    Private ReadOnly _messages As New Dictionary(Of String, String()) From {
      {"ENG", {"File doesn't exist.",
     "No data found to read.",
     "No worksheet found by specified name or id.",
     "No cell found by specified position."}},
      {"RUS", {"Указанный файл не существует.",
     "Не найдено данных для чтения.",
     "Не найдено листа по указанному имени или идентификатору.",
     "Не найдено ячейки по указанным координатам."}}
    }

#Region "IFunction Members"

    Public Function GetTermInfo(lang As String) As TermInfo Implements IFunction.GetTermInfo
        Return GetTermInfo(Info, lang)
    End Function

    Public Function GetTermInfo(term As Term, lang As String) As TermInfo
        Dim strRet As String = If(_description.ContainsKey(lang),
        _description(lang),
        _description("ENG"))

        ' The first argument is text and the rest are scalars; a fifth scalar is added for keep.
        Dim args = New List(Of ArgumentSections) From {ArgumentSections.String,
        ArgumentSections.ScalarArgument,
        ArgumentSections.ScalarArgument,
        ArgumentSections.ScalarArgument}
        If term.ArgsCount = 5 Then
            strRet = "(file,sheet,row,col,keep) " & strRet
            args.Add(ArgumentSections.ScalarArgument)
        Else
            strRet = "(file,sheet,row,col) " & strRet
        End If

        Return New TermInfo(term.Text,
        term.Type,
        strRet,
        FunctionSections.Regions,
        True,
        args.ConvertAll(Function(x) New ArgumentInfo(x, True)).ToArray())
    End Function


    Public Function TryEvaluateExpression(value As Entry,
    context As SMath.Math.Store,
    ByRef result As Entry) As Boolean Implements IFunction.TryEvaluateExpression

        result = New Entry(0)

        'get file name
        Dim strFilePath As String = DirectCast(Computation.NumericCalculation(value.Items(0), context).obj, TDouble).Text.Trim(""""c)
        ' Quotes are trimmed first, so "book.xlsx" becomes book.xlsx.
        strFilePath = TermsConverter.DecodeText(strFilePath)
        strFilePath = Environment.ExpandEnvironmentVariables(strFilePath)
        ' A relative path is taken from the worksheet's folder: book.xlsx with a worksheet saved
        ' at /w/calc.sm gives /w/book.xlsx. An unsaved worksheet leaves the path relative.
        If Not IO.Path.IsPathRooted(strFilePath) AndAlso Not String.IsNullOrEmpty(context.FileName) Then strFilePath = IO.Path.Combine(IO.Path.GetDirectoryName(context.FileName), strFilePath)


        Dim fCurLang = context.SessionProfile.CurrentLanguage.Abbr
        If fCurLang Is Nothing OrElse Not _messages.ContainsKey(fCurLang) Then fCurLang = "ENG"
        ' This is thrown before the Try, so a missing file reaches the caller instead of the log.
        If Not IO.File.Exists(strFilePath) Then Throw New Exception(_messages(fCurLang)(0))

        If (Plugin.ExcelApp Is Nothing) Then
            Plugin.ExcelApp = New Microsoft.Office.Interop.Excel.Application()
        End If

        Try
            Dim wb As Excel.Workbook = Plugin.ExcelApp.Workbooks.Open(strFilePath)
            If (wb Is Nothing) Then Throw New Exception(_messages(fCurLang)(1))

            'get purposed worksheet
            Dim wsh As Excel.Worksheet = Nothing

            ' Text that parses as a number in range counts as a position. "2" picks the second
            ' sheet, and "1" picks the first sheet even when another sheet is named 1. Other text
            ' is matched against sheet names, case-sensitively.
            Dim sheet As TDouble = DirectCast(Computation.NumericCalculation(value.Items(1), context).obj, TDouble)
            If sheet.isText Then
                Dim str As String = sheet.Text.Trim(""""c)
                str = TermsConverter.DecodeText(str)
                Dim i As Int32
                If Int32.TryParse(str, i) AndAlso i > 0 And i <= wb.Worksheets.Count Then
                    wsh = wb.Worksheets(i)
                Else
                    For Each ws In wb.Worksheets
                        If ws.Name.Equals(str) Then
                            wsh = ws
                            Exit For
                        End If
                    Next
                End If
            Else
                ' A number is rounded to a position; 0 or a value past the last sheet leaves wsh
                ' empty.
                Dim i As Int32 = CInt(sheet.ToDouble)
                If i > 0 And i <= wb.Worksheets.Count Then
                    wsh = wb.Worksheets(i)
                End If
            End If

            If (wsh Is Nothing) Then Throw New Exception(_messages(fCurLang)(2))

            Dim iRow As Integer = CInt(Computation.NumericCalculation(value.Items(2), context).obj.ToDouble)
            Dim iCol As Integer = CInt(Computation.NumericCalculation(value.Items(3), context).obj.ToDouble)

            If iRow < 1 Or iCol < 1 Then Throw New Exception(_messages(fCurLang)(3))

            Dim rng As Excel.Range = wsh.Cells(iRow, iCol)

            ' Numbers are rewritten for the session, so 2.25 with a comma decimal symbol becomes
            ' 2,25. Other values, text included, come back quoted.
            If VarType(rng.Value).Equals(VariantType.Double) Or VarType(rng.Value).Equals(VariantType.Integer) Then
                result = New Entry(Converter.CorrectExpressionString(
                       rng.Value.ToString, GlobalProfile.DecimalSymbolStandard,
                       context.SessionProfile.DecimalSymbol, GlobalProfile.ArgumentsSeparatorStandard,
                       context.SessionProfile.ArgumentsSeparator))
            Else
                result = New Entry(String.Format("""{0}""", rng.Value.ToString))
            End If

        Catch ex As Exception
            Plugin.LogError(ex.Message)
        Finally
            ' The fifth argument's raw text is compared, so the bare word keep in any case keeps
            ' the application open for the next call; a quoted "keep" does not.
            If value.Items.Length <> 5 OrElse Not value.Items(4).Text.ToUpper.Equals("KEEP") Then Plugin.ExcelApp?.Quit() : Plugin.ExcelApp = Nothing
        End Try

        Return True
    End Function


    Public Function NumericEvaluation(value As Term, args As TNumber(), ByRef result As TNumber) As Boolean Implements IFunction.NumericEvaluation
        Return True
    End Function

#End Region 'IFunction Members


End Class
'readCell
