' Stand-in for the host program's SDK (namespaces SMath.Manager, SMath.Math, SMath.Math.Numeric).
' The host is a whole program and is not rebuilt: this holds only the members that ExcelIOCom
' calls, so that the example and the tests can load the plug-in and hand it calls.

Namespace Manager

    Public Enum TermType
        [Function]
    End Enum

    Public Enum ArgumentSections
        Normal
        [String]
        ScalarArgument
    End Enum

    Public Enum FunctionSections
        Scripts
        Regions
    End Enum

    ''' <summary>
    ''' A name with its type and argument count; terms are equal when all three are.
    ''' </summary>
    Public Class Term
        Public ReadOnly Property Text As String
        Public ReadOnly Property Type As TermType
        Public ReadOnly Property ArgsCount As Integer

        Public Sub New(text As String, type As TermType, argsCount As Integer)
            Me.Text = text
            Me.Type = type
            Me.ArgsCount = argsCount
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As Term = TryCast(obj, Term)
            Return other IsNot Nothing AndAlso other.Text = Text AndAlso other.Type = Type AndAlso other.ArgsCount = ArgsCount
        End Function
    End Class

    Public Class ArgumentInfo
        Public Sub New(section As ArgumentSections, shown As Boolean)
        End Sub
    End Class

    Public Class TermInfo
        Public ReadOnly Property Text As String
        Public ReadOnly Property Description As String
        Public ReadOnly Property ArgsCount As Integer

        Public Sub New(text As String, type As TermType, description As String, section As FunctionSections, shown As Boolean, args As ArgumentInfo())
            Me.Text = text
            Me.Description = description
            ArgsCount = args.Length
        End Sub
    End Class

    ''' <summary>
    ''' The text of an expression. A call such as readCell("book.xlsx","Data",2,3) also holds
    ''' its arguments, each with its raw text, as Items.
    ''' </summary>
    Public Class Entry
        Public ReadOnly Property Text As String
        Public ReadOnly Property Items As Entry() = {}

        Public Sub New(text As String)
            Me.Text = text
            Dim open As Integer = text.IndexOf("("c)
            If open <= 0 OrElse Not Char.IsLetter(text(0)) OrElse Not text.EndsWith(")") Then Return

            Dim args As New List(Of Entry)
            Dim start As Integer = open + 1, depth As Integer = 0, quoted As Boolean = False
            For i As Integer = start To text.Length - 1
                Dim c As Char = text(i)
                If c = """"c Then quoted = Not quoted
                If quoted Then Continue For
                If c = "("c Then depth += 1
                If c = ")"c Then depth -= 1
                If (c = ","c AndAlso depth = 0) OrElse depth < 0 Then
                    args.Add(New Entry(text.Substring(start, i - start).Trim()))
                    start = i + 1
                End If
            Next
            Items = args.ToArray()
        End Sub

        Public Function ToTerm() As Term
            Return New Term(Text.Split("("c)(0).Trim(), TermType.Function, Items.Length)
        End Function
    End Class

    Public Class Language
        Public Abbr As String = "ENG"
    End Class

    Public Class SessionProfile
        Public CurrentLanguage As New Language()
        Public DecimalSymbol As Char = GlobalProfile.DecimalSymbolStandard
        Public ArgumentsSeparator As Char = GlobalProfile.ArgumentsSeparatorStandard
    End Class

    Public Class GlobalProfile
        Public Const DecimalSymbolStandard As Char = "."c
        Public Const ArgumentsSeparatorStandard As Char = ","c
    End Class

    Public Class Converter
        ''' <summary>
        ''' Turns the standard decimal symbol and arguments separator into the given ones.
        ''' </summary>
        Public Shared Function CorrectExpressionString(expression As String, decimalFrom As Char, decimalTo As Char, separatorFrom As Char, separatorTo As Char) As String
            Return String.Concat(expression.Select(Function(c) If(c = decimalFrom, decimalTo, If(c = separatorFrom, separatorTo, c))))
        End Function
    End Class

    Public Class TermsConverter
        ''' <summary>
        ''' This host keeps text as it is typed, so there is nothing to decode.
        ''' </summary>
        Public Shared Function DecodeText(text As String) As String
            Return text
        End Function
    End Class

    Public Interface IPluginLowLevelEvaluationFast
        Sub Initialize()
        Function GetTermsHandled(sessionProfile As SessionProfile) As TermInfo()
        Function TryEvaluateExpression(value As Entry, context As Store, ByRef result As Entry) As Boolean
        Sub Dispose()
    End Interface

End Namespace

Namespace Math

    ''' <summary>
    ''' A worksheet's context: its file name (Nothing while unsaved) and session profile.
    ''' </summary>
    Public Class Store
        Public FileName As String
        Public SessionProfile As New SessionProfile()
    End Class

    Public Class Computation
        ''' <summary>
        ''' Evaluates a number literal, or a quoted text literal, which keeps its quotes.
        ''' </summary>
        Public Shared Function NumericCalculation(expression As Entry, context As Store) As TNumber
            Dim text As String = expression.Text.Trim()
            If text.Length > 1 AndAlso text.StartsWith("""") AndAlso text.EndsWith("""") Then
                Return New TNumber(New TDouble(text))
            End If
            Return New TNumber(New TDouble(Double.Parse(text, CultureInfo.InvariantCulture)))
        End Function
    End Class

End Namespace

Namespace Math.Numeric

    Public Class TDouble
        Public ReadOnly Property Text As String
        Public ReadOnly Property isText As Boolean
        Private ReadOnly _value As Double

        Public Sub New(value As Double)
            _value = value
            Text = value.ToString(CultureInfo.InvariantCulture)
        End Sub

        Public Sub New(text As String)
            Me.Text = text
            isText = True
        End Sub

        Public Function ToDouble() As Double
            If isText Then Throw New InvalidCastException(Text & " is not a number.")
            Return _value
        End Function
    End Class

    Public Class TNumber
        Public ReadOnly obj As TDouble

        Public Sub New(obj As TDouble)
            Me.obj = obj
        End Sub
    End Class

    Public Interface IPluginMathNumericEvaluation
        Function NumericEvaluation(value As Term, args As TNumber(), ByRef result As TNumber) As Boolean
    End Interface

End Namespace
