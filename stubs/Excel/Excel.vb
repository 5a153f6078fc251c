' Stand-in for Excel's interop assembly (Microsoft.Office.Interop.Excel): neither Excel nor COM
' is on these machines. It holds only the members that ExcelIOCom calls and hands the work to
' ClosedXML, so that real .xlsx files are read and written.

''' <summary>
''' Keeps the workbooks it opened until Quit. Like Excel, it serves no call after Quit.
''' </summary>
Public Class Application
    Private _workbooks As New Workbooks()

    Public ReadOnly Property Workbooks As Workbooks
        Get
            If _workbooks Is Nothing Then Throw New InvalidOperationException("The application has quit.")
            Return _workbooks
        End Get
    End Property

    ''' <summary>
    ''' Closes every open workbook without saving it.
    ''' </summary>
    Public Sub Quit()
        For Each wb As Workbook In Workbooks.Open_.Values
            wb.Book.Dispose()
        Next
        _workbooks = Nothing
    End Sub
End Class

Public Class Workbooks
    Friend ReadOnly Open_ As New Dictionary(Of String, Workbook)

    ''' <summary>
    ''' Gives the workbook already open for that path, else opens it.
    ''' </summary>
    Public Function Open(path As String) As Workbook
        Dim key As String = IO.Path.GetFullPath(path)
        If Not Open_.ContainsKey(key) Then Open_(key) = New Workbook(New XLWorkbook(key))
        Return Open_(key)
    End Function
End Class

Public Class Workbook
    Friend ReadOnly Book As XLWorkbook
    Public ReadOnly Property Worksheets As New Sheets()

    Friend Sub New(book As XLWorkbook)
        Me.Book = book
        Worksheets.AddRange(book.Worksheets.Select(Function(s) New Worksheet(s)))
    End Sub

    Public Sub Save()
        Book.Save()
    End Sub
End Class

''' <summary>
''' The worksheets of a workbook, indexed from 1.
''' </summary>
Public Class Sheets
    Inherits List(Of Worksheet)

    Default Public Shadows ReadOnly Property Item(index As Integer) As Worksheet
        Get
            Return MyBase.Item(index - 1)
        End Get
    End Property
End Class

Public Class Worksheet
    Private ReadOnly _sheet As IXLWorksheet

    Friend Sub New(sheet As IXLWorksheet)
        _sheet = sheet
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return _sheet.Name
        End Get
    End Property

    Public ReadOnly Property Cells(row As Integer, column As Integer) As Range
        Get
            Return New Range(_sheet.Cell(row, column))
        End Get
    End Property
End Class

Public Class Range
    Private ReadOnly _cell As IXLCell

    Friend Sub New(cell As IXLCell)
        _cell = cell
    End Sub

    ''' <summary>
    ''' A blank cell gives Nothing, a number a Double, anything else its text. A String is
    ''' stored as text, anything else as a number.
    ''' </summary>
    Public Property Value As Object
        Get
            If _cell.Value.IsBlank Then Return Nothing
            If _cell.Value.IsNumber Then Return _cell.Value.GetNumber()
            Return _cell.Value.ToString()
        End Get
        Set(value As Object)
            If TypeOf value Is String Then _cell.Value = CStr(value) Else _cell.Value = CDbl(value)
        End Set
    End Property
End Class
