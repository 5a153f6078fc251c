' Does the host's part and no more: loads Plugin, lists the terms it handles, evaluates each line
' of standard input as one call and prints the result, and disposes the plug-in at the end.
' An optional first argument sets the session language.
Module Program
    Sub Main(args As String())
        Dim context As New Store()
        If args.Length > 0 Then context.SessionProfile.CurrentLanguage.Abbr = args(0)

        Dim plugin As New ExcelIOCom.Plugin()
        plugin.Initialize()
        For Each info As TermInfo In plugin.GetTermsHandled(context.SessionProfile)
            Console.WriteLine("{0}({1}) - {2}", info.Text, info.ArgsCount, info.Description)
        Next

        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Dim result As Entry = Nothing
            Try
                Console.WriteLine(If(plugin.TryEvaluateExpression(New Entry(line), context, result), result.Text, "not handled"))
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
            line = Console.ReadLine()
        End While
        plugin.Dispose()
    End Sub
End Module
