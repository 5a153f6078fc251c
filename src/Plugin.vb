' Finds every class in the assembly that implements IFunction and routes the host's evaluation
' calls to the matching one. Initialize must run first. It fills the shared function list by
' reflection and logs environment details and each loaded function. GetTermsHandled,
' TryEvaluateExpression and NumericEvaluation then look up the function through _find and delegate
' to it. One shared Excel application is kept in ExcelApp for function classes to reuse. Dispose
' quits it and deletes the log file.
Imports System.IO
Imports System.Reflection

Imports Microsoft.Win32

Imports SMath.Math
Imports SMath.Manager

Public Class Plugin
    Implements IPluginLowLevelEvaluationFast
    Implements SMath.Math.Numeric.IPluginMathNumericEvaluation

    ''' <summary>
    ''' Built on the first GetTermsHandled call and reused afterwards, so descriptions stay in the
    ''' language active at that first call.
    ''' </summary>
    Shared _terms As TermInfo()
    Shared _functions As List(Of IFunction)

    Public Shared ReadOnly ExecAssembly As Assembly = Assembly.GetExecutingAssembly()
    Public Shared ReadOnly AssemblyDirectory As String = Path.GetDirectoryName(New Uri(Plugin.ExecAssembly.CodeBase).LocalPath)
    Public Shared ReadOnly AssemblyFileName As String = Path.GetFileName(Plugin.ExecAssembly.CodeBase)
    ''' <summary>
    ''' The log sits beside the assembly with the same name and a .log extension.
    ''' </summary>
    Public Shared ReadOnly LogFile As String = Path.Combine(Plugin.AssemblyDirectory, Path.ChangeExtension(Plugin.AssemblyFileName, ".log"))

    ''' <summary>
    ''' Each entry gets a timestamp and a newline. Write failures are swallowed, so logging never
    ''' interrupts evaluation.
    ''' </summary>
    Private Shared Sub Log(format As String, ParamArray list As Object())
        Dim msg As String = String.Format(format, list)
        msg = String.Format("{0:dd.MM.yyyy HH:mm:ss} {1}{2}", DateTime.Now, msg, Environment.NewLine)
        Try
            File.AppendAllText(Plugin.LogFile, msg, System.Text.Encoding.UTF8)
        Catch
        End Try
    End Sub
    Public Shared Sub LogInfo(format As String, ParamArray list As Object())
        Plugin.Log("[INFO ] " + format, list)
    End Sub
    Public Shared Sub LogError(format As String, ParamArray list As Object())
        Plugin.Log("[ERROR] " + format, list)
    End Sub

    Public Function GetTermsHandled(sessionProfile As SessionProfile) As TermInfo() Implements IPluginLowLevelEvaluationFast.GetTermsHandled
        ' Returns the cached array instead of rebuilding it from _functions.
        If _terms IsNot Nothing Then
            Return _terms
        End If

        _terms = _functions.ConvertAll(Function(f) f.GetTermInfo(sessionProfile.CurrentLanguage.Abbr)).ToArray()
        Return _terms
    End Function

    ''' <summary>
    ''' Returns the first registered function whose Info equals the term, or Nothing if none
    ''' matches; it reads the shared list filled by Initialize.
    ''' </summary>
    Private _find As Func(Of Term, IFunction) = Function(t) _functions.Find(Function(f) f.Info.Equals(t))

    Public Shared ExcelApp As Microsoft.Office.Interop.Excel.Application

    Public Sub Initialize() Implements IPluginLowLevelEvaluationFast.Initialize
        _functions = New List(Of IFunction)()

        ' A pointer size of 8 bytes means the process runs as 64-bit.
        Dim is64bit As Boolean = (Runtime.InteropServices.Marshal.SizeOf(GetType(IntPtr)) = 8)
        Dim ver As Version = Plugin.ExecAssembly.GetName().Version
        ' The build number counts days from a fixed base date and the revision counts two-second
        ' steps. For example, Build 10 and Revision 30 give the base date plus 10 days and 60
        ' seconds.
        Dim verDate As DateTime = New DateTime(2000, 1, 1).AddDays(ver.Build).AddSeconds(2 * ver.Revision)
        Array.ForEach({New With {.Text = String.Format("OS: {0}", Environment.OSVersion)},
         New With {.Text = String.Format(".Net: {0}", Environment.Version)},
         New With {.Text = If(is64bit, "64", "32") + "-bit"},
         New With {.Text = String.Format("{0}, version {1}, {2}", Plugin.AssemblyTitle, ver, verDate)}},
        Sub(line) Plugin.LogInfo(String.Format("[Plugin.Initialize()] {0}", line.Text)))

        Try
            ' Only concrete classes assignable to IFunction are instantiated; the interface itself
            ' is excluded by IsClass.
            For Each tp As Type In Array.FindAll(Plugin.ExecAssembly.GetTypes(), Function(t) t.IsClass And GetType(IFunction).IsAssignableFrom(t))
                Dim fi As FieldInfo = tp.GetField("Arguments", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.GetField)
                ' One instance is created per integer in the type's public static Arguments field,
                ' passing that integer to the constructor; writeCell's {5, 6} yields two
                ' instances. A class without that field contributes none.
                Array.ForEach(If(fi Is Nothing, New Integer() {}, CType(fi.GetValue(Nothing), Integer())), Sub(arg) _functions.Add(CType(Activator.CreateInstance(tp, arg), IFunction)))
            Next

            ' Logs every loaded function with its English name, argument count and description.
            _functions.ConvertAll(Function(f) f.GetTermInfo("ENG")) _
              .ConvertAll(Function(x) New With {.Text = x.Text, .ArgsCount = x.ArgsCount, .Description = x.Description}) _
              .ForEach(Sub(item) Plugin.LogInfo(String.Format("[Plugin.Initialize()] {0}({1}) - {2}", item.Text, item.ArgsCount, item.Description)))

        Catch ex As Exception
            Plugin.LogError(String.Format("[Plugin.Initialize()] {0}", ex.Message))
        End Try
        ' Runs even after a caught exception, reporting however many functions were added before
        ' the failure.
        Plugin.LogInfo(String.Format("[Plugin.Initialize()] Successfully. {0} function(s) loaded.", _functions.Count))
    End Sub

    ''' <summary>
    ''' Returning False tells the host that no registered function matches this term.
    ''' </summary>
    Public Function TryEvaluateExpression(value As Entry, context As Store, ByRef result As Entry) As Boolean Implements IPluginLowLevelEvaluationFast.TryEvaluateExpression
        result = Nothing
        Dim function_ As IFunction = _find(value.ToTerm())

        If function_ Is Nothing Then
            Return False
        End If

        Return function_.TryEvaluateExpression(value, context, result)
    End Function

    Public Function NumericEvaluation(value As Term, args() As Numeric.TNumber, ByRef result As Numeric.TNumber) _
    As Boolean Implements Numeric.IPluginMathNumericEvaluation.NumericEvaluation

        Dim function_ As IFunction = _find(value)

        If function_ Is Nothing Then
            Return False
        End If

        Return function_.NumericEvaluation(value, args, result)

    End Function

    ''' <summary>
    ''' Quits a kept Excel instance, for example one left open by writeCell's keep option. Any
    ''' failure here, including the log deletion, is ignored.
    ''' </summary>
    Public Sub Dispose() Implements IPluginLowLevelEvaluationFast.Dispose
        Try
            If ExcelApp IsNot Nothing Then
                ExcelApp.Quit()
                ExcelApp = Nothing
            End If
            If System.IO.File.Exists(Plugin.LogFile) Then
                File.Delete(Plugin.LogFile)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Falls back to the assembly file name without extension when the title attribute is missing
    ''' or empty.
    ''' </summary>
    Public Shared ReadOnly Property AssemblyTitle() As String
        Get
            Dim attributes As Object() = ExecAssembly.GetCustomAttributes(False)
            Dim titleAttribute As AssemblyTitleAttribute = CType(Array.Find(attributes, Function(x) TypeOf (x) Is AssemblyTitleAttribute), AssemblyTitleAttribute)

            If titleAttribute IsNot Nothing AndAlso titleAttribute.Title <> "" Then
                Return titleAttribute.Title
            End If

            Return System.IO.Path.GetFileNameWithoutExtension(AssemblyFileName)
        End Get
    End Property

End Class ' Plugin
