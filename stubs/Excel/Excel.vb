' Stand-in for Microsoft Excel's interop assembly (Microsoft.Office.Interop.Excel) and for Excel itself
' (ProgId "Excel.Application"), which can't be had here: a plain workbook with only what the
' library's code calls. The application holds one workbook whose sheets are made when first asked for;
' a cell holds a value; SaveAs writes each sheet's filled cells and fields to the file as plain text.
Namespace Microsoft.Office.Interop.Excel
    Public Interface Range
    End Interface

    Public Enum XlFileFormat
        xlOpenXMLWorkbookMacroEnabled = 52
    End Enum

    Public Enum XlSaveAsAccessMode
        xlNoChange = 1
    End Enum

    <System.Runtime.InteropServices.ProgId("Excel.Application")>
    Public Class Application
        Public Visible As Boolean
        Private ReadOnly book As New Workbook

        Public ReadOnly Property Version As String
            Get
                Return "16.0"
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return book
            End Get
        End Property

        Public Function Workbooks(index As Integer) As Workbook
            If index <> 1 Then Throw New ArgumentOutOfRangeException(NameOf(index))
            Return book
        End Function

        ''' <summary>Turns a 1-D array into a column: a 2-D array of n rows and one column.</summary>
        Public Function Transpose(values As Object) As Object
            Dim arr As Array = CType(values, Array)
            Dim column(arr.Length - 1, 0) As Object
            Dim i As Integer = 0
            For Each v As Object In arr
                column(i, 0) = v
                i += 1
            Next
            Return column
        End Function

        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbook
        Private ReadOnly sheetList As New List(Of Worksheet)

        Public Function Sheets(index As Integer) As Worksheet
            Do While sheetList.Count < index
                sheetList.Add(New Worksheet With {.Name = "Sheet" & (sheetList.Count + 1)})
            Loop
            Return sheetList(index - 1)
        End Function

        Public Sub SaveAs(Filename As Object, Optional FileFormat As Object = Nothing, Optional Password As Object = Nothing,
                          Optional WriteResPassword As Object = Nothing, Optional ReadOnlyRecommended As Object = Nothing,
                          Optional CreateBackup As Object = Nothing, Optional AccessMode As Object = Nothing,
                          Optional ConflictResolution As Object = Nothing, Optional AddToMru As Object = Nothing,
                          Optional TextCodepage As Object = Nothing, Optional TextVisualLayout As Object = Nothing,
                          Optional Local As Object = Nothing)
            Dim text As New System.Text.StringBuilder
            For Each ws As Worksheet In sheetList
                ws.WriteTo(text)
            Next
            IO.File.WriteAllText(CStr(Filename), text.ToString())
        End Sub

        Public Sub Close()
        End Sub
    End Class

    Public Class Worksheet
        Public Name As String
        ' The Profile sheet's controls.
        Public ReadOnly txtGstin, txtAdd1, ddState, TxtEmail, txtLegal, txtAdd2, txtPin, txtTrade, txtLoc, txtPhone,
            combobox1, combobox2, combobox3, combobox4, combobox5, combobox6, combobox7, combobox8, combobox9, combobox10 As New SheetControl
        ' Filled cells by (row - 1) * 16384 + (column - 1), so they sort by row, then column.
        Friend ReadOnly CellValues As New SortedDictionary(Of Long, Object)

        Public Function Cells(row As Integer, col As Integer) As CellRange
            Return New CellRange(Me, row, col, 1, 1)
        End Function

        ''' <summary>The block between two A1 addresses, e.g. Range("a1", "sf1").</summary>
        Public Function Range(cell1 As String, cell2 As String) As CellRange
            Dim a = ParseAddress(cell1), b = ParseAddress(cell2)
            Return New CellRange(Me, Math.Min(a.Item1, b.Item1), Math.Min(a.Item2, b.Item2),
                                 Math.Abs(b.Item1 - a.Item1) + 1, Math.Abs(b.Item2 - a.Item2) + 1)
        End Function

        Private Shared Function ParseAddress(address As String) As Tuple(Of Integer, Integer)
            Dim col As Integer = 0, i As Integer = 0
            address = address.ToUpperInvariant()
            Do While i < address.Length AndAlso Char.IsLetter(address(i))
                col = col * 26 + (AscW(address(i)) - AscW("A"c) + 1)
                i += 1
            Loop
            Return Tuple.Create(Integer.Parse(address.Substring(i)), col)
        End Function

        Friend Sub WriteTo(text As System.Text.StringBuilder)
            text.AppendLine("[" & Name & "]")
            For Each f As System.Reflection.FieldInfo In GetType(Worksheet).GetFields()
                If f.FieldType Is GetType(SheetControl) Then
                    Dim value As Object = CType(f.GetValue(Me), SheetControl).Value
                    If value IsNot Nothing Then text.AppendLine(f.Name & "=" & value.ToString())
                End If
            Next
            For Each cell In CellValues
                text.AppendLine("R" & (cell.Key \ 16384 + 1) & "C" & (cell.Key Mod 16384 + 1) & "=" & cell.Value.ToString())
            Next
        End Sub
    End Class

    ''' <summary>A block of cells of a sheet.</summary>
    Public Class CellRange
        Implements Range
        Private ReadOnly sheet As Worksheet
        Private ReadOnly row, col, rows, cols As Integer

        Friend Sub New(sheet As Worksheet, row As Integer, col As Integer, rows As Integer, cols As Integer)
            Me.sheet = sheet : Me.row = row : Me.col = col : Me.rows = rows : Me.cols = cols
        End Sub

        ''' <summary>The same top-left cell with n rows (and columns; Missing keeps them).</summary>
        Public Function Resize(Optional rowSize As Object = Nothing, Optional columnSize As Object = Nothing) As CellRange
            Return New CellRange(sheet, row, col, If(IsNumeric(rowSize), CInt(rowSize), rows), If(IsNumeric(columnSize), CInt(columnSize), cols))
        End Function

        ''' <summary>Reads the top-left cell; a 2-D array fills the block from its first element,
        ''' any other value every cell.</summary>
        Public Property Value As Object
            Get
                Dim v As Object = Nothing
                sheet.CellValues.TryGetValue(Key(row, col), v)
                Return v
            End Get
            Set(v As Object)
                Dim arr As Array = TryCast(v, Array)
                For r As Integer = 0 To rows - 1
                    For c As Integer = 0 To cols - 1
                        Dim item As Object = v
                        If arr IsNot Nothing AndAlso arr.Rank = 2 Then
                            If r >= arr.GetLength(0) OrElse c >= arr.GetLength(1) Then Continue For
                            item = arr.GetValue(arr.GetLowerBound(0) + r, arr.GetLowerBound(1) + c)
                        End If
                        If item Is Nothing OrElse TypeOf item Is DBNull Then
                            sheet.CellValues.Remove(Key(row + r, col + c))
                        Else
                            sheet.CellValues(Key(row + r, col + c)) = item
                        End If
                    Next
                Next
            End Set
        End Property

        Private Shared Function Key(r As Integer, c As Integer) As Long
            Return CLng(r - 1) * 16384 + (c - 1)
        End Function
    End Class

    ''' <summary>A text box or combo box on a sheet; Text and Value are its one content.</summary>
    Public Class SheetControl
        Public Property Value As Object
        Public Property Text As Object
            Get
                Return Value
            End Get
            Set(v As Object)
                Value = v
            End Set
        End Property
    End Class
End Namespace
