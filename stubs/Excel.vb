' Stand-in for Excel's interop: Excel is a whole program that is not on this machine, and its
' interop needs COM. Only what ReportView1's export calls; ClosedXML writes the .xlsx file.
Imports ClosedXML.Excel

Namespace Global.Microsoft.Office.Interop.Excel

    Public Class Application
        Public ReadOnly Workbooks As New Workbooks()

        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        ''' <summary>A new workbook holds one sheet, Sheet1.</summary>
        Public Function Add(template As Object) As Workbook
            Return New Workbook()
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly book As New XLWorkbook()

        Public Sub New()
            book.AddWorksheet("Sheet1")
        End Sub

        ''' <summary>The sheet is found whatever the case of its name, as Excel does.</summary>
        Public ReadOnly Property Sheets(name As String) As Worksheet
            Get
                Return New Worksheet(book.Worksheet(name))
            End Get
        End Property

        Public Sub SaveAs(fileName As String)
            book.SaveAs(fileName)
        End Sub

        Public Sub Close(Optional saveChanges As Object = Nothing)
            book.Dispose()
        End Sub
    End Class

    Public Class Worksheet
        Private ReadOnly sheet As IXLWorksheet

        Friend Sub New(sheet As IXLWorksheet)
            Me.sheet = sheet
        End Sub

        Public ReadOnly Property Cells(row As Integer, column As Integer) As Range
            Get
                Return New Range(sheet.Cell(row, column))
            End Get
        End Property
    End Class

    Public Class Range
        Private ReadOnly cell As IXLCell

        Friend Sub New(cell As IXLCell)
            Me.cell = cell
        End Sub

        ''' <summary>Numbers and dates keep their types; DBNull leaves the cell empty.</summary>
        Public WriteOnly Property Value As Object
            Set(value As Object)
                If Not IsDBNull(value) Then cell.Value = XLCellValue.FromObject(value)
            End Set
        End Property
    End Class

End Namespace
