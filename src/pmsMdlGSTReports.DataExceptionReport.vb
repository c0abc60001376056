Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' The data exception report. For each heading of MRV_SPD that is not empty, a row with the
    ''' heading and under it the records that break its rule (code, name, value at fault). The
    ''' records are those of the sale bills in bill_no when EINVCETYPE is True, else of every sale in
    ''' the period. A clean set of bills leaves the grid with no data rows.
    ''' </summary>
    Private Sub MRV_GstValidationReport(dg As DataGridView, FromDate As Date, ToDate As Date, gridorexcel As Boolean, pBar As ProgressBar, ConnectionString As String, wbkname As String, RPTTYPE As Integer, frm2 As Object, EINVCETYPE As Boolean, bill_no As String, dtMn As DataTable)
        ' The filter and its values are built together: each ? in filter takes the next item of
        ' values, since OleDb parameters bind by position. With bill_no "'101', '102'" the filter
        ' is "sale.invno In (?,?)" and the values are "101" and "102", with quotes and spaces
        ' trimmed.
        Dim filter As String
        Dim values As New List(Of Object)
        If EINVCETYPE Then
            Dim bills As String() = bill_no.Split(","c)
            filter = "sale.invno In (" & String.Join(",", bills.Select(Function(b) "?")) & ")"
            values.AddRange(bills.Select(Function(b) CObj(b.Trim().Trim("'"c))))
        Else
            ' Without EINVCETYPE the bills are every sale dated from FromDate to ToDate, both ends
            ' included.
            filter = "sale.invdate Between ? And ?"
            values.Add(FromDate) : values.Add(ToDate)
        End If
        Dim parties As DataTable = MRV_ValidationRows("Select Distinct party.pcode, party.pname, party.bstno, party.address1, party.city, party.phone1, party.statecode, party.pincode From sale Inner Join party On sale.pcode = party.pcode Where " & filter, values)
        ' Both queries take the same values list, each in its own command. Distinct gives each
        ' party or product once, however many bills name it.
        Dim products As DataTable = MRV_ValidationRows("Select Distinct product.pno1, product.pname, product.prodpack, product.unit, [unit].unitname From ((sale Inner Join saledetail On sale.invno = saledetail.invno) Inner Join product On saledetail.pno1 = product.pno1) Left Join [unit] On product.unit = [unit].unitno Where " & filter, values)

        Dim report As New DataTable
        report.Columns.Add("CODE") : report.Columns.Add("NAME") : report.Columns.Add("VALUE")
        For Each entry As DictionaryEntry In MRV_SPD
            ' Headings with empty text are skipped. A key other than 1, 3, 12, 16 or 20 finds
            ' nothing, so it adds no row.
            If entry.Value = "" Then Continue For
            Dim found As New List(Of Object())
            Select Case entry.Key
                Case "1"
                    For Each r As DataRow In parties.Rows
                        ' A blank GSTIN is not reported here; only a non-blank one that
                        ' VerifyGSTNo rejects.
                        If r("bstno").ToString().Trim() <> "" AndAlso Not VerifyGSTNo(r("bstno").ToString().Trim()) Then found.Add({r("pcode"), r("pname"), r("bstno")})
                    Next
                Case "3"
                    For Each r As DataRow In products.Rows
                        ' Heading 3 reports products with no HSN code (prodpack); heading 16
                        ' checks the format of the ones that have one.
                        If r("prodpack").ToString().Trim() = "" Then found.Add({r("pno1"), r("pname"), r("prodpack")})
                    Next
                Case "12"
                    For Each r As DataRow In products.Rows
                        If r("unitname").ToString().Trim() = "" Then found.Add({r("pno1"), r("pname"), r("unit")})
                    Next
                Case "16"
                    For Each r As DataRow In products.Rows
                        Dim hsn As String = r("prodpack").ToString().Trim()
                        ' The code must be all digits and 4, 6 or 8 long: 1234 passes, while 12345
                        ' and 12A4 are reported.
                        If hsn <> "" AndAlso Not Text.RegularExpressions.Regex.IsMatch(hsn, "^([0-9]{4}|[0-9]{6}|[0-9]{8})$") Then found.Add({r("pno1"), r("pname"), hsn})
                    Next
                Case "20"
                    For Each r As DataRow In parties.Rows
                        ' The value lists the party's blank fields, for example "city,pincode".
                        Dim missing As String = String.Join(",", {"address1", "city", "phone1", "statecode", "pincode"}.Where(Function(c) r(c).ToString().Trim() = ""))
                        If missing <> "" Then found.Add({r("pcode"), r("pname"), missing})
                    Next
            End Select
            If found.Count > 0 Then
                ' The heading row carries the heading in CODE only, and it appears only when at
                ' least one record is found. The records under it belong to it until the next
                ' heading row.
                report.Rows.Add(entry.Value)
                For Each record As Object() In found
                    report.Rows.Add(record)
                Next
            End If
        Next
        dg.DataSource = report
    End Sub

    ''' <summary>
    ''' Runs sql on a new connection from pmsConnectionString, adding values as parameters in list
    ''' order; the name "?" plays no part in binding. The connection closes when the Using blocks
    ''' end, also on error.
    ''' </summary>
    Private Function MRV_ValidationRows(sql As String, values As List(Of Object)) As DataTable
        Dim dt As New DataTable
        Using server As New OleDb.OleDbConnection(pmsConnectionString)
            Using sqlCommand As New OleDb.OleDbCommand(sql, server)
                For Each value As Object In values
                    sqlCommand.Parameters.AddWithValue("?", value)
                Next
                Using sqlAdapter As New OleDb.OleDbDataAdapter(sqlCommand)
                    server.Open()
                    sqlAdapter.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function
End Module
