' Builds e-invoicing grids by filling a fresh DataTable through a column-setup routine and a
' report routine, then binding it to a DataGridView. Each grid sub follows the same order: open a
' connection, read the company row for the financial-year bounds, set up columns, run the report,
' bind, optionally restyle, and close the connection. The two grid subs differ only in which
' column and report routines they call. The shared connection is handed to the report routine, so
' it must stay open until that call returns. A helper does a reverse lookup in a string
' dictionary.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Math
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic.CallType
Imports System.Data.SqlClient
Imports System.Windows.Forms.NativeWindow
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Reverse lookup that returns the key of the first entry whose value equals the given value,
    ''' or an empty string when the dictionary is empty or nothing matches. For {"A":"x", "B":"y"}
    ''' and value "y", index 0 fails, index 1 matches, and "B" is returned. When several entries
    ''' share a value, the one found first in enumeration order wins. A caller cannot tell "no
    ''' match" apart from a match on a key that is itself "". Passing Nothing for di raises an
    ''' exception at the Count check.
    ''' </summary>
    Public Function ReturnkeyDictionary(ByVal value As String, di As Dictionary(Of String, String)) As String
        Dim ty As String = ""
        Dim I As Integer

        If di.Count = 0 Then Return ty
        For I = 0 To di.Count - 1
            If value = di.Values(I) Then
                ty = di.Keys(I)
                Return ty
            End If
        Next
        Return ty
    End Function

    ''' <summary>
    ''' The src argument selects only the Boolean passed to the report call. The filter flags,
    ''' mrflag and prjnm pass through unchanged, and mrflag also chooses whether the fixed layout
    ''' below is applied. Because prjname is ByVal, nothing the sub does to it reaches the caller.
    ''' </summary>
    Public Sub MRV_EINVOICING_MAIN(ByVal dg As DataGridView, ByVal prjname As String, ByVal bill_no As String, ByVal dtMn As DataTable, Optional ByVal src As Integer = 0, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal mrflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        ' A failing statement up to the report call raises its error to the caller, as when the
        ' company table has no rows. From the grid's binding on, a failing statement is skipped: if
        ' the grid has fewer than 13 columns or 3 rows, the layout lines past that point do nothing.
        Dim con As New OleDbConnection
        Call pmsOpenConnection(con)
        Dim dtMain As New DataTable
        Dim dtChild As New DataTable
        Dim dtGrand As New DataTable
        Dim dtCompany As New DataTable
        dtMain = New DataTable
        dtChild = New DataTable
        dtGrand = New DataTable
        dtCompany = New DataTable
        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        ' Only the first company row is read. A DBNull or non-date value in yearfrom or yearto
        ' makes CDate raise before the grid is touched.
        dtCompany = pmsFillTable("Select * from company", con)

        Dim dtSale As New DataTable
        dtSale.Clear()
        dtSale.Columns.Clear()
        dtSale = New DataTable
        ' The column routine runs on this fresh table before the report call receives it. Both
        ' calls work on the same DataTable instance, which is the one later bound to the grid.
        dtSale.TableName = "SaleTable"
        Call MRV_EINVOICINGCOLUMN1(dtSale)
        ' A src of 0 passes True; any other value, including negatives, passes False. The two
        ' calls are otherwise identical.
        If src = 0 Then
            Call MRV_EINVOICINGREPORT(dtSale, CDate(dtCompany.Rows(0)("yearfrom")), CDate(dtCompany.Rows(0)("yearto")), con, bill_no, dtMn, True, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        Else
            Call MRV_EINVOICINGREPORT(dtSale, CDate(dtCompany.Rows(0)("yearfrom")), CDate(dtCompany.Rows(0)("yearto")), con, bill_no, dtMn, False, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        End If

        ' From here to the end of the sub, every failing statement is skipped and execution
        ' continues with the next one.
        On Error Resume Next
        ' The DataSource is cleared first because Rows.Clear throws on a data-bound DataGridView.
        ' Rebinding then lets the grid generate its columns from dtSale's columns.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtSale
        ' The fixed layout assumes at least 13 generated columns and 3 rows. Column 0 keeps its
        ' header text while columns 1 to 12 are blanked. The widths add up to 1350 pixels:
        ' 120+170+105+75+130+120+100+70+70+130+50+125+85.
        If mrflag = True Then
            dg.Columns(1).HeaderText = ""
            dg.Columns(2).HeaderText = ""
            dg.Columns(3).HeaderText = ""
            dg.Columns(4).HeaderText = ""
            dg.Columns(5).HeaderText = ""
            dg.Columns(6).HeaderText = ""
            dg.Columns(7).HeaderText = ""
            dg.Columns(8).HeaderText = ""
            dg.Columns(9).HeaderText = ""
            dg.Columns(10).HeaderText = ""
            dg.Columns(11).HeaderText = ""
            dg.Columns(12).HeaderText = ""
            dg.Columns(0).Width = 120
            dg.Columns(1).Width = 170
            dg.Columns(2).Width = 105
            dg.Columns(3).Width = 75
            dg.Columns(4).Width = 130
            dg.Columns(5).Width = 120
            dg.Columns(6).Width = 100
            dg.Columns(7).Width = 70
            dg.Columns(8).Width = 70
            dg.Columns(9).Width = 130
            dg.Columns(10).Width = 50
            dg.Columns(11).Width = 125
            dg.Columns(12).Width = 85
            ' The column defaults right-align columns 4, 10, 11 and 12 and centre columns 6 and 7.
            ' The remaining columns keep the grid's default alignment.
            dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(9).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(10).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(11).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(12).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            ' A cell's own Style overrides its column's DefaultCellStyle. Rows 0 and 2 therefore
            ' show every cell centred, so cell (0,4) is centred despite column 4 being
            ' right-aligned. Row 1 overrides only cells 0 and 2, and its other cells keep the
            ' column defaults.
            dg.Rows(0).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(10).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(11).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(10).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(11).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            ' Only cell 7 of row 2 wraps its text, and that row alone gets a fixed height of 30
            ' pixels. All other rows keep the grid's row height.
            dg.Rows(2).Cells(7).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If

        ' The connection opened above is closed here once the report call has succeeded, because
        ' On Error Resume Next never leaves the sub early after it.
        con.Close()
        ' Assigning the ByVal parameter changes only the local copy.
        prjname = Nothing

    End Sub
    ''' <summary>
    ''' Same sequence and layout as MRV_EINVOICING_MAIN, but the table is shaped and filled by the
    ''' items column and items report routines. The two subs must be kept in step if the layout
    ''' changes.
    ''' </summary>
    Public Sub MRV_EINVOICINGITEMS_MAIN(ByVal dg As DataGridView, ByVal prjname As String, ByVal bill_no As String, ByVal dtMn As DataTable, Optional ByVal src As Integer = 0, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal mrflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        ' As above: with no company row the error reaches the caller, and with fewer than 13
        ' columns or 3 rows the layout stops partway without any message.
        Dim con As New OleDbConnection
        Call pmsOpenConnection(con)
        Dim dtMain As New DataTable
        Dim dtChild As New DataTable
        Dim dtGrand As New DataTable
        Dim dtCompany As New DataTable
        dtMain = New DataTable
        dtChild = New DataTable
        dtGrand = New DataTable
        dtCompany = New DataTable
        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        dtCompany = pmsFillTable("Select * from company", con)

        Dim dtSale As New DataTable
        dtSale.Clear()
        dtSale.Columns.Clear()
        dtSale = New DataTable
        dtSale.TableName = "SaleTable"
        ' The items column routine must run before the items report routine, which receives the
        ' same table instance.
        Call MRV_EINVOICINGITEMSCOLUMN1(dtSale)
        ' As in the other sub, a src of 0 passes True to the report and every other value passes
        ' False.
        If src = 0 Then
            Call MRV_EINVOICINGITEMSREPORT(dtSale, CDate(dtCompany.Rows(0)("yearfrom")), CDate(dtCompany.Rows(0)("yearto")), con, bill_no, dtMn, True, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        Else
            Call MRV_EINVOICINGITEMSREPORT(dtSale, CDate(dtCompany.Rows(0)("yearfrom")), CDate(dtCompany.Rows(0)("yearto")), con, bill_no, dtMn, False, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        End If

        ' The binding and layout below use the same 13-column, 3-row indexing as the other sub, so
        ' any failing statement is skipped silently.
        On Error Resume Next
        ' Unbinding before Rows.Clear avoids the exception a bound grid raises, and rebinding
        ' regenerates the columns from dtSale.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtSale
        ' Header texts of columns 1 to 12 are blanked. Widths, alignments, the row-2 wrap and the
        ' height match the other sub value for value.
        If mrflag = True Then
            dg.Columns(1).HeaderText = ""
            dg.Columns(2).HeaderText = ""
            dg.Columns(3).HeaderText = ""
            dg.Columns(4).HeaderText = ""
            dg.Columns(5).HeaderText = ""
            dg.Columns(6).HeaderText = ""
            dg.Columns(7).HeaderText = ""
            dg.Columns(8).HeaderText = ""
            dg.Columns(9).HeaderText = ""
            dg.Columns(10).HeaderText = ""
            dg.Columns(11).HeaderText = ""
            dg.Columns(12).HeaderText = ""
            dg.Columns(0).Width = 120
            dg.Columns(1).Width = 170
            dg.Columns(2).Width = 105
            dg.Columns(3).Width = 75
            dg.Columns(4).Width = 130
            dg.Columns(5).Width = 120
            dg.Columns(6).Width = 100
            dg.Columns(7).Width = 70
            dg.Columns(8).Width = 70
            dg.Columns(9).Width = 130
            dg.Columns(10).Width = 50
            dg.Columns(11).Width = 125
            dg.Columns(12).Width = 85
            dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(9).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(10).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(11).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(12).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            ' Row-level cell styles take precedence over the column defaults set just above, so
            ' rows 0 and 2 end up fully centred.
            dg.Rows(0).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(10).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(11).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(10).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(11).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(7).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If

        ' Closing happens only after the report call has returned; any error from that call or
        ' from the company read leaves the sub before this line.
        con.Close()
        prjname = Nothing

    End Sub

End Module
