' Stands in for Excel's interop (Microsoft.Office.Interop.Excel), which needs Excel over COM.
' Open reads a workbook with ExcelDataReader; SaveAs writes one sheet as Excel writes CSV.
Imports ExcelDataReader

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFileFormat
        xlCSV = 6
    End Enum

    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks
    End Class

    Public Class Workbooks
        ''' <summary>
        ''' Reads every sheet of the workbook; a file that is no workbook throws.
        ''' </summary>
        Public Function Open(Filename As String) As Workbook
            Dim book As New Workbook
            Using stream As Stream = File.OpenRead(Filename), reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                Do
                    Dim sheet As New Worksheet
                    While reader.Read()
                        Dim cells(reader.FieldCount - 1) As String
                        For column As Integer = 0 To reader.FieldCount - 1
                            cells(column) = Convert.ToString(reader.GetValue(column))
                        Next
                        sheet.Rows.Add(cells)
                    End While
                    book.Sheets.Add(sheet)
                Loop While reader.NextResult()
            End Using
            Return book
        End Function
    End Class

    Public Class Workbook
        ''' <summary>
        ''' The sheets in workbook order; Item is 1-based, as in Excel.
        ''' </summary>
        Public ReadOnly Property Sheets As New Collection

        Public ReadOnly Property Worksheets As Collection
            Get
                Return Sheets
            End Get
        End Property

        Public Sub Close()
        End Sub
    End Class

    Public Class Worksheet
        Friend ReadOnly Rows As New List(Of String())

        Public Sub SaveAs(Filename As String, Optional FileFormat As Object = Nothing)
            Using writer As New StreamWriter(Filename)
                For Each cells As String() In Rows
                    writer.Write(String.Join(",", cells.Select(AddressOf CsvCell)) & vbCrLf)
                Next
            End Using
        End Sub

        ''' <summary>
        ''' A cell holding a comma, a double quote or a line break goes in double quotes, inner
        ''' quotes doubled; line breaks stay inside the cell.
        ''' </summary>
        Private Shared Function CsvCell(cell As String) As String
            If cell.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return cell
            Return """" & cell.Replace("""", """""") & """"
        End Function
    End Class

End Namespace
