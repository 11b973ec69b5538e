' Stand-in for Excel (Microsoft.Office.Interop.Excel): workbooks are loaded and saved by EPPlus, and a
' change of cell values or a double-click raises the events that Excel raises.
Imports System.IO
Imports System.Runtime.InteropServices
Imports OfficeOpenXml

Namespace Microsoft.Office.Interop.Excel
    <ProgId("Excel.Application")>
    Public Class Application
        ''' <summary>The instance created last, as Excel registers itself as the running one.</summary>
        Public Shared Property Running As Application
        Public Property Visible As Boolean
        Public Property ActiveCell As Range
        Public ReadOnly Property Workbooks As Workbooks
        Public Event SheetChange(Sh As Object, Target As Range)
        ''' <summary>
        ''' Declared but never raised here; Excel raises it after each recalculation.
        ''' </summary>
        Public Event SheetCalculate(Sh As Object)
        Public Event SheetBeforeDoubleClick(Sh As Object, Target As Range, ByRef Cancel As Boolean)

        Public Sub New()
            Workbooks = New Workbooks(Me)
            Running = Me
        End Sub

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                ' The last opened workbook; with none open this throws, where Excel gives Nothing.
                Return Workbooks(Workbooks.Count)
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return ActiveWorkbook.Windows(1)
            End Get
        End Property

        Friend Sub Changed(target As Range)
            RaiseEvent SheetChange(target.Worksheet, target)
        End Sub

        ''' <summary>A user's double-click on the active cell.</summary>
        Public Sub DoubleClick()
            Dim cancel As Boolean
            ' Cancel is not read after the handlers run, so nothing follows the event here, where
            ' Excel starts editing the cell unless a handler sets Cancel.
            RaiseEvent SheetBeforeDoubleClick(ActiveCell.Worksheet, ActiveCell, cancel)
        End Sub
    End Class

    ''' <summary>1-based, as Excel's collections are.</summary>
    Public Class ExcelCollection(Of T)
        Friend ReadOnly List As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As T
            Get
                Return List(Index - 1)
            End Get
        End Property
    End Class

    Public Class Workbooks
        Inherits ExcelCollection(Of Workbook)
        Private ReadOnly app As Application

        Friend Sub New(app As Application)
            Me.app = app
        End Sub

        ''' <summary>
        ''' ReadOnly and IgnoreReadOnlyRecommended are ignored, where Excel honours them.
        ''' </summary>
        Public Function Open(Filename As String, Optional [ReadOnly] As Object = Nothing, Optional IgnoreReadOnlyRecommended As Object = Nothing) As Workbook
            Dim book As New Workbook(app, Filename)
            List.Add(book)
            Return book
        End Function
    End Class

    Public Interface _Workbook
        ReadOnly Property Windows As ExcelCollection(Of Window)
    End Interface

    Public Class Workbook
        Implements _Workbook
        Friend ReadOnly App As Application
        Private ReadOnly package As ExcelPackage
        Public ReadOnly Property Name As String
        Public ReadOnly Property ActiveSheet As Object
        Public ReadOnly Property Windows As New ExcelCollection(Of Window) Implements _Workbook.Windows

        Friend Sub New(app As Application, file As String)
            Me.App = app
            package = New ExcelPackage(New FileInfo(file))
            Name = Path.GetFileName(file)
            Windows.List.Add(New Window With {.Caption = Name})
            ' ActiveSheet is always the first worksheet, where Excel opens on the sheet that was
            ' active when the file was saved.
            ActiveSheet = New Worksheet(Me, package.Workbook.Worksheets.First())
        End Sub

        Public Sub Save()
            package.Save()
        End Sub

        ''' <summary>
        ''' Unsaved changes are dropped without a prompt, where Excel asks the user before closing a
        ''' changed workbook.
        ''' </summary>
        Public Sub Close()
            App.Workbooks.List.Remove(Me)
            package.Dispose()
        End Sub
    End Class

    Public Class Window
        Public Property Caption As Object
        Public Property SplitColumn As Integer
        Public Property SplitRow As Integer
        Public Property FreezePanes As Boolean
    End Class

    Public Class Worksheet
        Friend ReadOnly Workbook As Workbook
        Friend ReadOnly Sheet As ExcelWorksheet

        Friend Sub New(workbook As Workbook, sheet As ExcelWorksheet)
            Me.Workbook = workbook
            Me.Sheet = sheet
        End Sub

        Public ReadOnly Property Range(Cell1 As Object) As Range
            Get
                Return New Range(Me, CStr(Cell1))
            End Get
        End Property

        Public ReadOnly Property UsedRange As Range
            Get
                Return New Range(Me, Sheet.Dimension.Address)
            End Get
        End Property
    End Class

    ''' <summary>One area ("B2", "A1:Z6", "A:A") or several, comma-separated ("F2,H4").</summary>
    Public Class Range
        Public ReadOnly Property Worksheet As Worksheet
        Private ReadOnly address As String
        Private ReadOnly countsRows As Boolean

        Friend Sub New(worksheet As Worksheet, address As String, Optional countsRows As Boolean = False)
            Me.Worksheet = worksheet
            Me.address = address
            Me.countsRows = countsRows
        End Sub

        Private ReadOnly Property First As ExcelAddress
            Get
                Return New ExcelAddress(address.Split(","c)(0))
            End Get
        End Property

        Private Function Cell(row As Integer, column As Integer) As ExcelRange
            Return Worksheet.Sheet.Cells(row, column)
        End Function

        Public ReadOnly Property Row As Integer
            Get
                Return First.Start.Row
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return First.Start.Column
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Worksheet, address, True)
            End Get
        End Property

        ''' <summary>The cells of all areas, or the rows where the range came from Rows.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return If(countsRows, First.Rows, Areas.List.Sum(Function(a) a.First.Rows * a.First.Columns))
            End Get
        End Property

        Public ReadOnly Property Areas As ExcelCollection(Of Range)
            Get
                Dim all As New ExcelCollection(Of Range)
                all.List.AddRange(address.Split(","c).Select(Function(a) New Range(Worksheet, a)))
                Return all
            End Get
        End Property

        Public ReadOnly Property Text As String
            Get
                Return Cell(Row, Column).Text
            End Get
        End Property

        Public Property Value As Object
            Get
                Return Value2
            End Get
            Set(value As Object)
                Value2 = value
            End Set
        End Property

        ''' <summary>
        ''' One cell gives its value, more a 1-based 2-D array of the first area. An array is written
        ''' cell by cell into the first area, another value into every cell; then SheetChange is raised.
        ''' </summary>
        Public Property Value2 As Object
            Get
                Dim a = First
                If a.Rows = 1 AndAlso a.Columns = 1 Then Return Cell(a.Start.Row, a.Start.Column).Value
                Dim values = Array.CreateInstance(GetType(Object), {a.Rows, a.Columns}, {1, 1})
                For Each c In Worksheet.Sheet.Cells(a.Address)
                    values.SetValue(c.Value, c.Start.Row - a.Start.Row + 1, c.Start.Column - a.Start.Column + 1)
                Next
                Return values
            End Get
            Set(value As Object)
                Dim values = TryCast(value, Array)
                If values Is Nothing Then
                    Worksheet.Sheet.Cells(address).Value = value
                Else
                    Dim a = First
                    For r = 0 To a.Rows - 1
                        For c = 0 To a.Columns - 1
                            Cell(a.Start.Row + r, a.Start.Column + c).Value = values.GetValue(values.GetLowerBound(0) + r, values.GetLowerBound(1) + c)
                        Next
                    Next
                End If
                Worksheet.Workbook.App.Changed(Me)
            End Set
        End Property

        ''' <summary>Makes this the active cell.</summary>
        Public Function Activate() As Object
            Worksheet.Workbook.App.ActiveCell = Me
            Return True
        End Function
    End Class
End Namespace
