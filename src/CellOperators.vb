Option Explicit On
Imports SMath.Manager
Imports SMath.Math
Imports SMath.Math.Numeric
Imports Excel = Microsoft.Office.Interop.Excel

' Exports data to the Excel cell.
' writeCell (value, file, sheet, row, column) | keep
' See Also: _Plugin_Excel, readCell
<Computable("writeCell", 5, 6)> _
Public Class writeCell
    Implements IComputable

    ''' <summary>
    ''' Short help text shown for the function, keyed by language abbreviation; GetTermInfo falls
    ''' back to the ENG entry when the current language has no key.
    ''' </summary>
    Private ReadOnly _description As New Dictionary(Of String, String) From {
      {"ENG", "exports data to the Excel cell."},
      {"RUS", "экспортирует данные в файл Excel."},
      {"UKR", "экспортирует данные в файл Excel."},
      {"BEL", "экспортирует данные в файл Excel."}
    }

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

#Region "IComputable Members"

    Public Function GetTermInfo(term As Term, lang As String) As TermInfo Implements IComputable.GetTermInfo
        Dim strRet As String = If(_description.ContainsKey(lang),
        _description(lang),
        _description("ENG"))

        ' Five scalar arguments in order: value, file, sheet, row and column. The optional sixth,
        ' keep, is added below only when the call actually has six.
        Dim args = New List(Of ArgumentSections) From {ArgumentSections.ScalarArgument,
        ArgumentSections.ScalarArgument,
        ArgumentSections.ScalarArgument,
        ArgumentSections.ScalarArgument,
        ArgumentSections.ScalarArgument}
        ' The attribute allows 5 or 6 arguments, so the signature text and argument list are built
        ' to match the arity of this particular call.
        If term.ArgsCount = 6 Then
            strRet = "(value,file,sheet,row,column,keep) " & strRet
            args.Add(ArgumentSections.ScalarArgument)
        Else
            strRet = "(value,file,sheet,row,column) " & strRet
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
    ByRef result As Entry) As Boolean Implements IComputable.TryEvaluateExpression

        ' Starts at 0 so that every thrown and logged failure below leaves 0 as the visible
        ' result.
        result = New Entry(0)

        'get file name
        Dim strFilePath As String = DirectCast(Computation.NumericCalculation(value.Items(1), context).obj, TDouble).Text.Trim(""""c)
        ' The file argument is decoded first, then environment variables are expanded, so a value
        ' like "%TEMP%\book.xlsx" resolves to the real folder.
        strFilePath = TermsConverter.DecodeText(strFilePath)
        strFilePath = Environment.ExpandEnvironmentVariables(strFilePath)
        Dim fCurLang = context.SessionProfile.CurrentLanguage.Abbr
        If fCurLang Is Nothing OrElse Not _messages.ContainsKey(fCurLang) Then fCurLang = "ENG"

        ' A relative name is resolved against the folder of the current worksheet file. For
        ' example, "book.xlsx" with a worksheet at D:\work\calc.sm becomes D:\work\book.xlsx.
        ' Unsaved worksheets have no FileName and keep the path as given.
        If Not IO.Path.IsPathRooted(strFilePath) AndAlso Not String.IsNullOrEmpty(context.FileName) Then strFilePath = IO.Path.Combine(IO.Path.GetDirectoryName(context.FileName), strFilePath)
        ' Unlike readCell, the language is chosen before the path is resolved. A missing file
        ' still throws outside the Try block.
        If Not IO.File.Exists(strFilePath) Then Throw New Exception(_messages(fCurLang)(0))

        ' A single Excel instance is kept on Plugin and created lazily. It survives between calls
        ' only when the previous call passed keep.
        If (Plugin.ExcelApp Is Nothing) Then
            Plugin.ExcelApp = New Microsoft.Office.Interop.Excel.Application()
        End If

        Try

            Dim wb As Excel.Workbook = Plugin.ExcelApp.Workbooks.Open(strFilePath)
            If (wb Is Nothing) Then Throw New Exception(_messages(fCurLang)(1))

            'get purposed worksheet
            Dim wsh As Excel.Worksheet = Nothing
            Dim sheet As TDouble = DirectCast(Computation.NumericCalculation(value.Items(2), context).obj, TDouble)
            If sheet.isText Then
                Dim str As String = sheet.Text.Trim(""""c)
                str = TermsConverter.DecodeText(str)
                Dim i As Int32
                ' Text that parses as a valid 1-based index selects by position: "2" in a
                ' three-sheet book gives the second sheet. Any other text, including "0" or "5",
                ' is matched against sheet names with a case-sensitive comparison.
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
                ' Numeric sheet ids are rounded by CInt, which rounds ties to even: 1.6 gives 2
                ' and 2.5 gives 2. An out-of-range id leaves wsh Nothing and raises message 2.
                Dim i As Int32 = CInt(sheet.ToDouble)
                If i > 0 And i <= wb.Worksheets.Count Then
                    wsh = wb.Worksheets(i)
                End If
            End If

            If (wsh Is Nothing) Then Throw New Exception(_messages(fCurLang)(2))

            ' Row and column are rounded the same way, so 3.5 becomes 4 and 4.5 becomes 4.
            Dim iRow As Integer = CInt(Computation.NumericCalculation(value.Items(3), context).obj.ToDouble)
            Dim iCol As Integer = CInt(Computation.NumericCalculation(value.Items(4), context).obj.ToDouble)

            ' Only the lower bound is checked here. Any error raised by Cells for other positions
            ' falls to the outer Catch.
            If iRow < 1 Or iCol < 1 Then Throw New Exception(_messages(fCurLang)(3))

            Dim rng As Excel.Range = wsh.Cells(iRow, iCol)

            ' A failure while evaluating or writing the value is logged, and the call returns
            ' without saving the workbook, so the result stays 0.
            Try

                Dim tv As TNumber = Computation.NumericCalculation(value.Items(0), context)

                If TypeOf tv.obj Is TDouble Then
                    Dim td As TDouble = DirectCast(tv.obj, TDouble)
                    ' Text is stored decoded and without its quotes, and numbers are stored as
                    ' Double.
                    rng.Value = If(td.isText, TermsConverter.DecodeText(td.Text.Trim(""""c)), CObj(tv.obj.ToDouble))
                Else
                    ' Non-TDouble values are written through their Double conversion.
                    rng.Value = tv.obj.ToDouble
                End If

            Catch ex As Exception
                Plugin.LogError(ex.Message)
                ' The Finally block still runs on this Return, so Excel is quit unless keep was
                ' given.
                Return True
            End Try


            ' Saving happens only after the value was written successfully. A save error is caught
            ' below and leaves the result at 0.
            wb.Save()

            ' 1 tells the worksheet that the save finished. Failures before this line leave 0.
            result = New Entry(1)

        Catch ex As Exception
            Plugin.LogError(ex.Message)
        Finally
            ' Same keep rule as in readCell, with keep as the sixth argument.
            If value.Items.Length <> 6 OrElse Not value.Items(5).Text.ToUpper.Equals("KEEP") Then Plugin.ExcelApp?.Quit() : Plugin.ExcelApp = Nothing
        End Try

        ' Every path that gets past the file check returns True. Success or failure is conveyed
        ' through result being 1 or 0.
        Return True

    End Function


    Public Function NumericEvaluation(value As Term, args As TNumber(), ByRef result As TNumber) As Boolean Implements IComputable.NumericEvaluation
        Return True
    End Function

#End Region 'IComputable Members


End Class
'writeCell
