' Contract each function class meets so that Plugin can describe its term and evaluate it,
' symbolically or numerically, on its behalf.
Imports SMath.Manager
Imports SMath.Math.Numeric
Imports SMath.Math

Public Interface IFunction
    ReadOnly Property Info As Term
    Function GetTermInfo(lang As String) As TermInfo
    Function TryEvaluateExpression(value As Entry, context As Store, ByRef result As Entry) As Boolean
    Function NumericEvaluation(value As Term, args() As TNumber, ByRef result As TNumber) As Boolean
End Interface
