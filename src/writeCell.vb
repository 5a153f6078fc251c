' Implements the writeCell function, which writes one value into a cell of an existing Excel
' workbook and saves it. Plugin calls the constructor once per entry of Arguments, so a
' five-argument and a six-argument variant exist. TryEvaluateExpression resolves the file path,
' opens the workbook through the shared Plugin.ExcelApp, picks a worksheet by index or name,
' writes the first argument at the given row and column, and saves. Its result entry is 1 after a
' successful save and 0 otherwise. The Excel application is quit afterwards unless the sixth
' argument is keep.
Imports System.IO

Imports SMath.Manager
Imports SMath.Math
Imports TD = SMath.Math.Numeric.TDouble

Public Class writeCell
    Implements IFunction

    ''' <summary>
    ''' Descriptions for the five-argument variant, keyed by language abbreviation; unknown
    ''' languages fall back to ENG.
    ''' </summary>
    Private ReadOnly _description5 As New Dictionary(Of String, String) From {
        {"ENG", "('value', 'fileName', 'sheetName', 'row', 'column') - Exports data to the Excel cell."},
        {"RUS", "('значение', 'имяФайла', 'имяЛиста', 'строка', 'столбец') - Экспортирует данные в файл Excel."},
        {"UKR", "('значение', 'имяФайла', 'имяЛиста', 'строка', 'столбец') - Экспортирует данные в файл Excel."},
        {"BEL", "('значение', 'имяФайла', 'имяЛиста', 'строка', 'столбец') - Экспортирует данные в файл Excel."}
    }

    Private ReadOnly _description6 As New Dictionary(Of String, String) From {
        {"ENG", "('value', 'fileName', 'sheetName', 'row', 'column', keep) - Exports data to the Excel cell."},
        {"RUS", "('значение', 'имяФайла', 'имяЛиста', 'строка', 'столбец', keep) - Экспортирует данные в файл Excel."},
        {"UKR", "('значение', 'имяФайла', 'имяЛиста', 'строка', 'столбец', keep) - Экспортирует данные в файл Excel."},
        {"BEL", "('значение', 'имяФайла', 'имяЛиста', 'строка', 'столбец', keep) - Экспортирует данные в файл Excel."}
    }

    ''' <summary>
    ''' Error texts by index: 0 missing file, 1 no workbook, 2 no worksheet, 3 invalid cell
    ''' position. Only ENG and RUS exist, so other languages use ENG.
    ''' </summary>
    Private ReadOnly _messages As New Dictionary(Of String, String()) From {
        {"ENG", {"File doesn't exist.", "No data found to read.", "No worksheet found by specified name or id.", "No cell found by specified position."}},
        {"RUS", {"Указанный файл не существует.", "Не найдено данных для чтения.", "Не найдено листа по указанному имени или идентификатору.", "Не найдено ячейки по указанным координатам."}}
    }

    ''' <summary>
    ''' Read by Plugin through reflection; each value becomes the childCount of one registered
    ''' instance.
    ''' </summary>
    Public Shared Arguments As Integer() = {5, 6}

    Private _Info As Term
    Public Sub New(childCount As Integer)
        _Info = New Term("writeCell", TermType.Function, childCount)
    End Sub

    Public Function GetTermInfo(lang As String) As TermInfo Implements IFunction.GetTermInfo
        Dim description As String = If(Me._description5.ContainsKey(lang), Me._description5(lang), Me._description5("ENG"))
        Dim argsInfo As New List(Of ArgumentSections) From {ArgumentSections.Normal, ArgumentSections.Normal, ArgumentSections.Normal, ArgumentSections.Normal, ArgumentSections.Normal}

        ' The six-argument variant swaps in its own description and adds a sixth argument slot.
        If Me._Info.ArgsCount = 6 Then
            description = If(Me._description6.ContainsKey(lang), Me._description6(lang), Me._description6("ENG"))
            argsInfo.Add(ArgumentSections.Normal)
        End If

        Return New TermInfo(Me.Info.Text, Me.Info.Type, description, FunctionSections.Scripts, True, argsInfo.ConvertAll(Function(x) New ArgumentInfo(x, True)).ToArray())
    End Function

    Public Function TryEvaluateExpression(value As Entry, context As Store, ByRef result As Entry) As Boolean Implements IFunction.TryEvaluateExpression
        ' Stays 0 unless the workbook is saved.
        result = New Entry(CStr(0))

        ' The file name argument must evaluate to text. Surrounding quotes are stripped, the text
        ' is decoded and environment variables such as %TEMP% are expanded.
        Dim fileName As String = DirectCast(Computation.NumericCalculation(value.Items(1), context).obj, TD).Text.Trim(""""c)
        fileName = TermsConverter.DecodeText(fileName)
        fileName = Environment.ExpandEnvironmentVariables(fileName)

        Dim language As String = context.SessionProfile.CurrentLanguage.Abbr
        If language Is Nothing OrElse Not Me._messages.ContainsKey(language) Then language = "ENG"
        ' A relative name is resolved against the directory of the current worksheet document; for
        ' example, a.xlsx becomes a.xlsx in that document's folder.
        If Not Path.IsPathRooted(fileName) AndAlso Not String.IsNullOrEmpty(context.FileName) Then
            fileName = Path.Combine(Path.GetDirectoryName(context.FileName), fileName)
        End If

        ' Thrown outside the Try, so a missing file reaches the caller as an exception instead of
        ' returning a 0 result.
        If Not File.Exists(fileName) Then Throw New Exception(Me._messages(language)(0))

        ' Reuses an instance kept from an earlier call with keep; otherwise it starts a new one.
        If Plugin.ExcelApp Is Nothing Then
            Plugin.ExcelApp = New Microsoft.Office.Interop.Excel.Application()
        End If

        Try
            Dim wb As Microsoft.Office.Interop.Excel.Workbook = Plugin.ExcelApp.Workbooks.Open(fileName)

            If wb Is Nothing Then Throw New Exception(Me._messages(language)(1))

            Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
            Dim sheetName As TD = DirectCast(Computation.NumericCalculation(value.Items(2), context).obj, TD)

            ' Text that parses as an integer from 1 to the sheet count selects by index, so "2"
            ' picks the second sheet; any other text is matched exactly against sheet names.
            If sheetName.isText Then
                Dim name As String = sheetName.Text.Trim(""""c)
                name = TermsConverter.DecodeText(name)

                Dim id As Integer = 0
                If Integer.TryParse(name, id) AndAlso id > 0 And id <= wb.Worksheets.Count Then
                    ws = wb.Worksheets(id)
                Else
                    For Each o In wb.Worksheets
                        If o.Name.Equals(name) Then
                            ws = o
                            Exit For
                        End If
                    Next
                End If
            Else
                ' A numeric sheet argument is converted to Integer and used as a 1-based index;
                ' out-of-range values leave ws as Nothing.
                Dim id As Integer = sheetName.ToDouble()
                If id > 0 And id <= wb.Worksheets.Count Then
                    ws = wb.Worksheets(id)
                End If
            End If

            If ws Is Nothing Then Throw New Exception(Me._messages(language)(2))

            ' Row and column are 1-based Excel indices taken from the fourth and fifth arguments.
            Dim y As Integer = Computation.NumericCalculation(value.Items(3), context).obj.ToDouble()
            Dim x As Integer = Computation.NumericCalculation(value.Items(4), context).obj.ToDouble()

            If y < 1 Or x < 1 Then Throw New Exception(Me._messages(language)(3))

            ' Cells takes the row first and the column second.
            Dim rng As Microsoft.Office.Interop.Excel.Range = ws.Cells(y, x)
            ' A failure while evaluating or writing the value is logged, and the call returns
            ' without saving the workbook, so the result stays 0.
            Try
                Dim obj As Numeric.TNumber = Computation.NumericCalculation(value.Items(0), context)
                If TypeOf obj.obj Is TD Then
                    Dim value_ = DirectCast(obj.obj, TD)
                    ' Text values are unquoted and decoded before writing; numbers are written as
                    ' Double.
                    rng.Value = If(value_.isText, TermsConverter.DecodeText(value_.Text.Trim(""""c)), obj.obj.ToDouble())
                Else
                    rng.Value = obj.obj.ToDouble()
                End If
            Catch ex As Exception
                Plugin.LogError(ex.Message)
                Return True
            End Try

            ' Reached only when the write succeeded, and followed by setting the result to 1.
            wb.Save()

            result = New Entry(CStr(1))
        Catch ex As Exception
            Plugin.LogError(ex.Message)
        Finally
            ' Runs on every exit from the Try, including the early Return True. Only a sixth
            ' argument whose text is KEEP, in any case, leaves Excel open in Plugin.ExcelApp for
            ' the next call.
            If value.Items.Length <> 6 OrElse Not value.Items(5).Text().ToUpper().Equals("KEEP") Then
                Plugin.ExcelApp?.Quit()
                Plugin.ExcelApp = Nothing
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reports success without assigning result; the writing is done only in TryEvaluateExpression.
    ''' </summary>
    Public Function NumericEvaluation(value As Term, args() As Numeric.TNumber, ByRef result As Numeric.TNumber) As Boolean Implements IFunction.NumericEvaluation
        Return True
    End Function

    Public ReadOnly Property Info As Term Implements IFunction.Info
        Get
            Return Me._Info
        End Get
    End Property

End Class
