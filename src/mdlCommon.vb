Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports PmsGstValidationDll.pmsMdlGSTReports

Public Module mdlCommon

    ''' <summary>
    ''' Connection string shared by pmsOpenConnection, the one-argument pmsFillTable and
    ''' fnLodeGstApiUser, so it must be set before any of them run.
    ''' </summary>
    Public pmsConnectionString As String

    ''' <summary>
    ''' Bearer token cached across calls, where an empty string means no token yet.
    ''' getGstEInvoicePortalAccessCredential and APIRespoins fill it on demand, and the former
    ''' clears and refreshes it after a failed request.
    ''' </summary>
    Public token As String = ""

    ''' <summary>
    ''' Returns at once for an already open connection, so a shared connection can be passed again
    ''' and again. Otherwise it assigns the module connection string and opens it; assigning
    ''' ConnectionString while the connection is open would throw.
    ''' </summary>
    Public Sub pmsOpenConnection(ByVal asCon As OleDb.OleDbConnection)
        If asCon.State = ConnectionState.Open Then Exit Sub
        asCon.ConnectionString = pmsConnectionString
        asCon.Open()
    End Sub
    ''' <summary>
    ''' Looks tables up through a late-bound ADOX catalog and returns True when a table name matches
    ''' tblName. Under On Error Resume Next, a failed open or a bad connection string just leaves
    ''' the result False.
    ''' </summary>
    Public Function MR_PMSCheckTable(ByRef tblName As String, ByRef constring As String, Optional ByRef ClearIfTableFound As Boolean = True) As Boolean
        On Error Resume Next
        Dim cnADOXCat, rsADOXTable, tblADOXTable
        MR_PMSCheckTable = False

        cnADOXCat = CreateObject("ADOX.Catalog")
        rsADOXTable = CreateObject("ADODB.Connection")
        rsADOXTable.Open(constring)

        cnADOXCat.activeconnection = rsADOXTable
        For Each tblADOXTable In cnADOXCat.tables
            ' Both sides are lower-cased, so "Sales" and "SALES" count as the same table.
            If LCase(tblADOXTable.Name) = LCase(tblName) Then
                MR_PMSCheckTable = True
                rsADOXTable.Close()
                Exit Function
            End If
        Next

        rsADOXTable.Close()
        cnADOXCat = Nothing
        rsADOXTable = Nothing
    End Function

    ''' <summary>
    ''' Writes one sheet of a workbook already open in mExcel, with the branch chosen by SheetName
    ''' when oldnew is False. "Profile" fills the sheet's controls from dtComp and dtMn, "eInvoice"
    ''' and "Items" copy tables from gsthsn starting at row 5, and any other name dumps the grid dg
    ''' from row 1. Only when lastSheet is True does it save to exPath, close Excel and offer to
    ''' open the file, so callers pass lastSheet True only on the final sheet.
    ''' </summary>
    Public Sub MRV_FormBEInvoiceSystemMultiSheet(ByVal dg As DataGridView, Optional ByVal SheetName As String = "Sheet1", Optional ByVal ReportDescription As String = "", Optional ByVal mExcel As Object = Nothing, Optional ByVal lastSheet As Boolean = False, Optional ByVal sheet As Integer = 1, Optional ByVal blankCol As String = "", Optional ByVal exPath As String = "", Optional gstrecord As DataSet = Nothing, Optional oldnew As Boolean = True, Optional ByVal parentfrm As Object = Nothing, Optional ByVal regvarb As Boolean = False, Optional dtMn As DataTable = Nothing, Optional dtComp As DataTable = Nothing)
        Dim dtMultiExcel As New DataTable
        Dim dtComn As New DataTable
        Dim tCol, str, str1, str2, exdata, oldData As String
        Dim voucherNo, EtDt, pty, TheInv As String
        Dim r, Col, tRow, filercolno, GSTinfo As Integer
        Dim gstamt, tamt, Latot, tot_igst, tot_cgst, tot_sgst, unot_igst, unot_cgst, unot_sgst As Double
        gstamt = 0 : tamt = 0 : Latot = 0
        tot_igst = 0 : tot_cgst = 0 : tot_sgst = 0
        unot_igst = 0 : unot_cgst = 0 : unot_sgst = 0
        filercolno = 0 : tCol = 0
        TheInv = "" : voucherNo = "" : EtDt = "" : pty = ""
        Dim mRange As Microsoft.Office.Interop.Excel.Range
        Dim objWorkSheet As Object
        Dim j1, m1, resizecols, LastRow1, LastCol1 As Integer
        Dim str_Exist_Indent, m1_Indent As String
        Dim eInvoiceStatus As String = "Plz Verify These below Bill No's:"
        Dim billNos As String = ""

        Dim counter As Integer
        str_Exist_Indent = ""

        ' A separate Excel instance is started only to read its version, and is quit and released
        ' right away.
        Dim objExcel As Object = CreateObject("Excel.Application")
        Dim xlsRowLimit As Integer

        If objExcel.Version >= 12 Then
            xlsRowLimit = 1000000
        Else
            xlsRowLimit = 65535
        End If
        objExcel.Quit()
        dmReleaseObjects(objExcel)

        Dim o As Object = Reflection.Missing.Value

        ' sheet is a 1-based index into the active workbook of the caller's Excel instance.
        objWorkSheet = mExcel.ActiveWorkbook.Sheets(sheet)

        With objWorkSheet
            ' Slashes are removed because Excel does not allow them in sheet names.
            .name = SheetName.Replace("/", "")
            mRange = .Range("a1", "sf1")
        End With
        Dim arfilcol As New ArrayList()
        If SheetName = "Profile" And oldnew = False Then
            Dim companyStateCode As Object = 0
            Dim companyName As Object = "", companyAddress1 As Object = "", companyAddress2 As Object = "", companyCity As Object = "", companyPincode As Object = "", companyState As Object = "", companyPhone As Object = "", companyEmail As Object = "", companyGstin As Object = ""
            ' Only the first row of dtComp is read. A DBNull field keeps its default (0 for the
            ' state code, "" for the rest), so the sheet's controls get blanks rather than DBNull.
            If Not IsDBNull(dtComp.Rows(0)("bstno")) Then
                companyGstin = dtComp.Rows(0)("bstno")
            End If
            If Not IsDBNull(dtComp.Rows(0)("STCODE")) Then
                companyStateCode = dtComp.Rows(0)("STCODE")
            End If
            If Not IsDBNull(dtComp.Rows(0)("name")) Then
                companyName = dtComp.Rows(0)("name")
            End If
            If Not IsDBNull(dtComp.Rows(0)("address1")) Then
                companyAddress1 = dtComp.Rows(0)("address1")
            End If
            If Not IsDBNull(dtComp.Rows(0)("address2")) Then
                companyAddress2 = dtComp.Rows(0)("address2")
            End If
            If Not IsDBNull(dtComp.Rows(0)("city")) Then
                companyCity = dtComp.Rows(0)("city")
            End If
            If Not IsDBNull(dtComp.Rows(0)("pincode")) Then
                companyPincode = dtComp.Rows(0)("pincode")
            End If
            If Not IsDBNull(dtComp.Rows(0)("StateName")) Then
                companyState = dtComp.Rows(0)("StateName")
            End If
            If Not IsDBNull(dtComp.Rows(0)("Phone1")) Then
                companyPhone = dtComp.Rows(0)("Phone1")
            End If
            If Not IsDBNull(dtComp.Rows(0)("Email")) Then
                companyEmail = dtComp.Rows(0)("Email")
            End If
            ' These names are controls embedded on the Profile sheet, reached through late
            ' binding, so the workbook must carry them.
            objWorkSheet.txtGstin.text = companyGstin
            objWorkSheet.txtAdd1.text = companyAddress1
            objWorkSheet.ddState.text = companyState
            objWorkSheet.TxtEmail.text = companyEmail
            objWorkSheet.txtLegal.text = companyName
            objWorkSheet.txtAdd2.text = companyAddress2
            objWorkSheet.txtPin.text = companyPincode
            objWorkSheet.txtTrade.text = ""
            objWorkSheet.txtLoc.text = companyCity
            objWorkSheet.txtPhone.text = companyPhone
            ' All ten boxes start as "No" so that only the dtMn rows marked "Yes" switch theirs
            ' on.
            objWorkSheet.combobox1.value = "No"
            objWorkSheet.combobox2.value = "No"
            objWorkSheet.combobox3.value = "No"
            objWorkSheet.combobox4.value = "No"
            objWorkSheet.combobox5.value = "No"
            objWorkSheet.combobox6.value = "No"
            objWorkSheet.combobox7.value = "No"
            objWorkSheet.combobox8.value = "No"
            objWorkSheet.combobox9.value = "No"
            objWorkSheet.combobox10.value = "No"

            ' Row i of dtMn maps by position to combobox(i+1), using its second column, and rows
            ' past the tenth have no box. Example: rows 0 and 3 set to "Yes" give combobox1 and
            ' combobox4 "Yes" and the other eight "No".
            For i = 0 To dtMn.Rows.Count - 1
                If dtMn.Rows(i)(1) = "Yes" Then
                    If i = 0 Then
                        objWorkSheet.combobox1.value = "Yes"
                    End If
                    If i = 1 Then
                        objWorkSheet.combobox2.value = "Yes"
                    End If
                    If i = 2 Then
                        objWorkSheet.combobox3.value = "Yes"
                    End If
                    If i = 3 Then
                        objWorkSheet.combobox4.value = "Yes"
                    End If
                    If i = 4 Then
                        objWorkSheet.combobox5.value = "Yes"
                    End If
                    If i = 5 Then
                        objWorkSheet.combobox6.value = "Yes"
                    End If
                    If i = 6 Then
                        objWorkSheet.combobox7.value = "Yes"
                    End If
                    If i = 7 Then
                        objWorkSheet.combobox8.value = "Yes"
                    End If
                    If i = 8 Then
                        objWorkSheet.combobox9.value = "Yes"
                    End If
                    If i = 9 Then
                        objWorkSheet.combobox10.value = "Yes"
                    End If
                End If
            Next
        ElseIf SheetName = "eInvoice" And oldnew = False Then
            ' gsthsn comes from the imported pmsMdlGSTReports module; if it has no table by this
            ' name, the sheet is left as it is.
            If gsthsn.Tables.Contains("eInvoice Detail") Then
                dtMultiExcel.Dispose()
                dtMultiExcel = New DataTable
                dtMultiExcel = gsthsn.Tables("eInvoice Detail")
                If Val(dtMultiExcel.Rows.Count) > 0 Then
                    Dim tocol1 As Integer = 0, resizerows1 As Integer = dtMultiExcel.Rows.Count, dcheck As String = "", dcheck1 As String = ""


                    ' Collects the document numbers whose "Other charges" is negative. dcheck1
                    ' holds the previous flagged number, so consecutive rows of one document add
                    ' it once. Example: flagged rows A, A, B give 'A','B'.
                    For j = 0 To dtMultiExcel.Rows.Count - 1
                        If Val(dtMultiExcel.Rows(j)("Other charges").ToString()) < 0 Then
                            dcheck = dtMultiExcel.Rows(j)("Document Number *").ToString()
                            If dcheck <> dcheck1 Then
                                If billNos = "" Then
                                    billNos = "'" + dtMultiExcel.Rows(j)("Document Number *").ToString() + "'"
                                Else
                                    billNos = billNos + ",'" + dtMultiExcel.Rows(j)("Document Number *").ToString() + "'"
                                End If
                            End If
                            dcheck1 = dtMultiExcel.Rows(j)("Document Number *").ToString()
                        End If
                    Next

                    ' Any negative value stops the sheet before anything is written. The message
                    ' goes back through clsMainM.returnData, and the early exit skips the save
                    ' block below.
                    If billNos <> "" Then
                        eInvoiceStatus = Space(3) + "Plz Verify These below Bill No's:" + vbCrLf + Space(3) + billNos + vbCrLf + Space(3) + "Here (Other Adj+Ex Adj) Produces '-ve' Value," + vbCrLf + Space(3) + "For Column 'Other Charges'." + vbCrLf + Space(3) + "Which Is A Validation Err For E-Invoicing System."
                        clsMainM.returnData = eInvoiceStatus
                        objWorkSheet = Nothing
                        Exit Sub
                    End If
                    ' Each DataTable column is written in one COM call: its values become an
                    ' array, Excel transposes that array into a vertical range, and the range
                    ' lands in rows 5 to 4+n. The column order of the table therefore fixes the
                    ' sheet columns.
                    For Each colm As DataColumn In dtMultiExcel.Columns
                        tocol1 = tocol1 + 1
                        objWorkSheet.cells(5, tocol1).resize(resizerows1, Reflection.Missing.Value).value = mExcel.application.transpose(dtMultiExcel.Rows.OfType(Of DataRow).Select(Function(k) k.Item(colm.ColumnName)).ToArray)
                    Next
                    For i = 0 To dtMultiExcel.Rows.Count - 1
                        ' The tenth dtMn option, the same row that drives combobox10, strips
                        ' hyphens and spaces from column 56. dtMn needs at least ten rows here.
                        If dtMn.Rows(9)(1) = "Yes" Then
                            objWorkSheet.Cells(i + 5, 56).Value = LTrim(RTrim(CStr(objWorkSheet.Cells(i + 5, 56).Value).Replace("-", "").Replace(" ", "")))
                        End If

                    Next
                    Dim lastnum1 As Integer = 0
                    lastnum1 = dtMultiExcel.Rows.Count - 1 + 5
                End If
            End If
        ElseIf SheetName = "Items" And oldnew = False Then
            If gsthsn.Tables.Contains("eInvoiceItems Detail") Then
                dtMultiExcel.Dispose()
                dtMultiExcel = New DataTable
                dtMultiExcel = gsthsn.Tables("eInvoiceItems Detail")
                If Val(dtMultiExcel.Rows.Count) > 0 Then
                    Dim tocol As Integer = 0, resizerows As Integer = dtMultiExcel.Rows.Count
                    For Each colm As DataColumn In dtMultiExcel.Columns
                        tocol = tocol + 1
                        objWorkSheet.cells(5, tocol).resize(resizerows, Reflection.Missing.Value).value = mExcel.application.transpose(dtMultiExcel.Rows.OfType(Of DataRow).Select(Function(k) k.Item(colm.ColumnName)).ToArray)
                    Next
                    Dim str3 As String
                    Dim count2 As Integer
                    count2 = 0
                    For j1 = 0 To dtMultiExcel.Rows.Count - 1
                        ' The unit text is normalised through MRV_EInvoicesearchstr, and the
                        ' result overwrites the copied value in column 11.
                        str3 = MRV_EInvoicesearchstr(dtMultiExcel.Rows(j1)("Unit *").ToString())
                        objWorkSheet.Cells(j1 + 5, 11).Value = str3
                        ' Columns 2 and 3 joined form the invoice key. The line number in column 4
                        ' restarts at 1 whenever the key differs from the previous row's, so rows
                        ' must arrive grouped by key. Example: keys X, X, Y give 1, 2, 1.
                        str1 = objWorkSheet.Cells(j1 + 5, 2).Value & "" & objWorkSheet.Cells(j1 + 5, 3).Value
                        If str1 <> str2 Then
                            count2 = 0
                        Else

                        End If
                        objWorkSheet.Cells(j1 + 5, 4).Value = count2 + 1
                        count2 = count2 + 1
                        str2 = objWorkSheet.Cells(j1 + 5, 2).Value & "" & objWorkSheet.Cells(j1 + 5, 3).Value
                        ' With dtMn row 7 set to "Yes", column 29 is held to 3–20 characters. A 1-
                        ' or 2-character value is padded by repeating its first character ("A"
                        ' becomes "AAA", "AB" becomes "ABA"), and anything over 20 is cut to its
                        ' first 20 characters; an empty cell stays empty.
                        If dtMn.Rows(7)(1) = "Yes" Then
                            Do While Len(CStr(objWorkSheet.Cells(j1 + 5, 29).Value)) < 3 And Len(CStr(objWorkSheet.Cells(j1 + 5, 29).Value)) > 0
                                objWorkSheet.Cells(j1 + 5, 29).Value = CStr(objWorkSheet.Cells(j1 + 5, 29).Value) & Left(objWorkSheet.Cells(j1 + 5, 29).Value, 1)

                            Loop
                            If Len(CStr(objWorkSheet.Cells(j1 + 5, 29).Value)) > 20 Then
                                objWorkSheet.Cells(j1 + 5, 29).Value = Mid(objWorkSheet.Cells(j1 + 5, 29).Value, 1, 20)
                            End If
                        End If
                    Next
                    Dim lastnum As Integer = 0
                    lastnum = dtMultiExcel.Rows.Count - 1 + 5
                End If
            End If
        Else
            ' With blankCol given, the headers come from its comma-separated list instead of the
            ' grid. The cell data and value types are still taken column by column from dg.
            If blankCol <> "" Then
                Dim Col_arr() As String = Split(blankCol, ",")
                For c = 0 To Col_arr.Length - 1
                    objWorkSheet.Cells(1, c + 1).value = Col_arr(c)
                Next
                For Col = 0 To dg.ColumnCount - 1
                    arfilcol.Add(dg.Columns(Col).ValueType.ToString())
                Next
            Else
                For Col = 0 To dg.ColumnCount - 1
                    objWorkSheet.Cells(1, Col + 1).value = dg.Columns(Col).HeaderText
                    Dim gWt As String = ""
                    gWt = dg.Columns(Col).ValueType.ToString()
                    arfilcol.Add(gWt)
                Next
            End If
            ' Data starts at row 2, under the header. Each cell is turned into text by its
            ' column's ValueType: DateTime as dd-MM-yyyy, Int64 with two decimals, everything else
            ' through ToString.
            For tRow = 0 To dg.RowCount - 1
                For Col = 0 To dg.ColumnCount - 1
                    Dim gWdata As String = ""

                    If arfilcol(Col) = "System.String" Then
                        gWdata = dg.Item(Col, tRow).Value.ToString()
                    ElseIf arfilcol(Col) = "System.Int32" Then
                        gWdata = dg.Item(Col, tRow).Value.ToString()
                    ElseIf arfilcol(Col) = "System.DateTime" Then
                        gWdata = Format(CDate(dg.Item(Col, tRow).Value), "dd-MM-yyyy")
                    ElseIf arfilcol(Col) = "System.Int64" Then
                        ' Example: an Int64 of 1234 is written as "1234.00".
                        gWdata = Format((dg.Item(Col, tRow).Value), "#########0.00")
                    Else
                        gWdata = dg.Item(Col, tRow).Value.ToString()
                    End If

                    objWorkSheet.Cells(tRow + 2, Col + 1).Value = gWdata
                Next
            Next
        End If

        If lastSheet = True Then
            mExcel.visible = False  ' Just accelerate close activity
            ' Saves in the macro-enabled Open XML workbook format, then closes the workbook and
            ' quits this Excel instance.
            mExcel.Workbooks(1).SaveAs(exPath, Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbookMacroEnabled, o, o, o, o, Microsoft.Office.Interop.Excel.XlSaveAsAccessMode.xlNoChange, o, o, o, o, o)
            mExcel.Workbooks(1).Close()
            mExcel.Quit()

            ' Both COM references are released after Quit so the Excel process can end.
            dmReleaseObjects(mExcel)
            dmReleaseObjects(objWorkSheet)

            objWorkSheet = Nothing

            Dim dresult, dresult1 As New DialogResult
            ' A positive mdlGSTR.unonamt is reported, with two decimals, before the final prompt.
            If mdlGSTR.unonamt > 0 Then
                Dim dresult2 As New DialogResult
                dresult2 = MessageBox.Show(parentfrm, "Amount:" + Format((mdlGSTR.unonamt), "########0.00") + "/- has been deducted from B2CS for which credit note is not prepaired in multi sheet." + vbCrLf + "Note:-CDNUR sheet of multi sheet contains credit note raised against party of B2CL type.", "Credit Informtion For B2CS", MessageBoxButtons.OK, MessageBoxIcon.Information)
                dresult2 = Nothing
            End If

            dresult = MessageBox.Show(parentfrm, "Form-B Of E-Invoice System Generated Successfully At: " & vbCrLf & Application.StartupPath & "\OPERATION\GSTUPDATE" & " Folder." & vbCrLf & " Do You Want To Open The Multi Sheet?", "GSTR1", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            ' Yes hands exPath to the shell, which opens it with the program registered for that
            ' file type.
            If dresult = System.Windows.Forms.DialogResult.Yes Then
                Process.Start(exPath)  'open excel file(front end)
            End If

            dresult = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Tells the two project types apart by probing the schema. If a query on company.UserId runs,
    ''' the result is "TMS"; any failure, such as a missing column or a closed connection, gives
    ''' "PMS".
    ''' </summary>
    Public Function MR_PMSPROJECTTYPE(ByVal con As OleDb.OleDbConnection) As String
        'this function checks whether Current project is PMS or TMS

        Dim Success As Boolean = True
        Dim g_sqlcmd As New OleDb.OleDbCommand
        g_sqlcmd.Connection = con
        Try
            g_sqlcmd.CommandText = "Select top 1 UserId from company"
            ' ExecuteNonQuery is only used to see whether the statement runs, and its count is
            ' ignored.
            g_sqlcmd.ExecuteNonQuery()
            Success = True
        Catch ex As Exception
            Success = False
        End Try

        If Success = True Then
           Return "TMS"
        Else
            Return "PMS"
        End If

    End Function
    ''' <summary>
    ''' Opens a fresh connection from pmsConnectionString for each call, runs one statement and
    ''' returns the affected row count. On failure it closes the connection and rethrows, and Throw
    ''' keeps the original stack trace.
    ''' </summary>
    Public Function pmsRunQuery(ByVal asQuery As String) As Integer
        Dim rowsaffected As Integer = 0
        Dim asCommand As New OleDb.OleDbCommand
        Dim asCon As New OleDb.OleDbConnection
        Try
            pmsOpenConnection(asCon)
            asCommand.CommandText = asQuery
            asCommand.Connection = asCon


            rowsaffected = asCommand.ExecuteNonQuery()
            asCommand.Dispose()
            asCon.Close()
        Catch ex As Exception
            If asCon.State = ConnectionState.Open Then asCon.Close()
            Throw
        End Try
        Return rowsaffected
    End Function
    ''' <summary>
    ''' An empty Constr falls back to the module connection string. The connection is closed in
    ''' Finally even when Fill throws, while a failure in Open propagates before the Try.
    ''' </summary>
    Public Function pmsFillTable(ByVal Query As String, Optional ByVal Constr As String = "") As DataTable
        If Constr = "" Then Constr = pmsConnectionString

        Dim server As New OleDb.OleDbConnection(Constr)
        server.Open()
        Dim sqlAdapter As New OleDb.OleDbDataAdapter
        Dim sqldatatable As New DataTable
        sqlAdapter = New OleDb.OleDbDataAdapter(Query, server)
        Try
            sqlAdapter.Fill(sqldatatable)
        Finally
            server.Close()
        End Try

        Return sqldatatable
    End Function

    ''' <summary>
    ''' Works on the caller's connection and leaves its state as found: Fill opens a closed
    ''' connection and closes it again, and leaves an open one open.
    ''' </summary>
    Public Function pmsFillTable(ByVal Query As String, ByVal asCon As OleDb.OleDbConnection) As DataTable
        Dim sqlAdapter As New OleDb.OleDbDataAdapter
        Dim sqldatatable As New DataTable
        sqlAdapter = New OleDb.OleDbDataAdapter(Query, asCon)
        sqlAdapter.Fill(sqldatatable)

        Return sqldatatable
    End Function

    ''' <summary>
    ''' Returns True when ustr contains any character of the set. The set is used as a plain list of
    ''' characters, not as a pattern, so the brackets count too. Example: "AB(1)" gives True and
    ''' "AB-1" gives False.
    ''' </summary>
    Public Function MRV_SpecialChars(ByVal ustr As String) As Boolean
        Dim specialCharsRegex = "[~'!@$%^*()+=|{}`:;<>?]"
        If ustr.IndexOfAny(specialCharsRegex.ToCharArray()) = -1 Then
            MRV_SpecialChars = False
        Else
            MRV_SpecialChars = True
        End If
    End Function
    ''' <summary>
    ''' Maps free text to an entry of the fixed unit list. An exact, case-sensitive match wins;
    ''' failing that, the first entry containing ustr is used; failing both, the result is "PIECES".
    ''' Example: "METER" returns "CUBIC METERS", "METERS" returns "METERS", and "kg" or "" return
    ''' "PIECES".
    ''' </summary>
    Public Function MRV_EInvoicesearchstr(ByVal ustr As String)
        Dim unitName As String = "PIECES"
        Dim units() As String = {"BAGS", "BALE", "BUNDLES", "BUCKLES", "BILLION OF UNITS", "BOX", "BOTTLES", "BUNCHES", "CANS", "CUBIC METERS", "CUBIC CENTIMETERS", "CENTIMETERS", "CARTONS", "DOZENS", "DRUMS", "GREAT GROSS", "GRAMMES", "GROSS", "GROSS YARDS", "KILOGRAMS", "KILOLITRE", "KILOMETRE", "MILILITRE", "METERS", "METRIC TON", "NUMBERS", "PACKS", "PIECES", "PAIRS", "QUINTAL", "ROLLS", "SETS", "SQUARE FEET", "SQUARE METERS", "SQUARE YARDS", "TABLETS", "TEN GROSS", "THOUSANDS", "TONNES", "TUBES", "US GALLONS", "UNITS", "YARDS", "OTHERS"}
        unitName = If(Array.Find(Of String)(units, Function(s As String) s = ustr), Array.Find(Of String)(units, Function(s As String) ustr <> "" AndAlso s.Contains(ustr)))
        If unitName = "" Then
            Return "PIECES"
        Else
            Return unitName
        End If
    End Function

    ''' <summary>
    ''' Drops one reference count of a COM object and then forces a garbage collection. Errors, such
    ''' as passing Nothing, are caught and ignored.
    ''' </summary>
    Public Sub dmReleaseObjects(ByVal obj As Object)
        Try
            'marshalling the object
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
        Finally
        End Try
        GC.Collect()
    End Sub

    Private Function SecureApiFallbackUrl(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return value
        If value.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
            Return "https://" & value.Substring("http://".Length)
        End If
        Return value
    End Function

    ''' <summary>
    ''' Builds the auth URL from clsMainM.apiUrl plus the user's fields as path segments. It tries
    ''' that URL, then its https form if the two differ. A reply with Status "1" returns the
    ''' "Result" value, and any other reply that arrives ends the attempts with "". Network or
    ''' parsing errors move on to the next URL, and "" comes back when every URL fails.
    ''' </summary>
    Private Function getGstApiAccessToken(ByVal user As clsApiUser) As String
        If user Is Nothing Then Return ""

        Dim baseUrl As String = clsMainM.apiUrl & "/api/AuthApi/" & user.username & "/" & user.password & "/" & user.operatorCode & "/" & user.RegistrationNo
        Dim urls As New List(Of String)() From {baseUrl}
        Dim altUrl As String = SecureApiFallbackUrl(baseUrl)
        If Not String.Equals(baseUrl, altUrl, StringComparison.OrdinalIgnoreCase) Then urls.Add(altUrl)

        For Each urlValue As String In urls
            Try
                Dim request As Net.HttpWebRequest = CType(Net.WebRequest.Create(urlValue), Net.HttpWebRequest)
                ' The password is in the path: it goes over plain http only to this machine.
                If request.RequestUri.Scheme = Uri.UriSchemeHttp AndAlso Not request.RequestUri.IsLoopback Then Continue For
                request.Method = "GET"
                request.PreAuthenticate = True
                request.ContentType = "application/json"
                request.Timeout = 20000
                request.ReadWriteTimeout = 20000

                Using response As Net.HttpWebResponse = CType(request.GetResponse(), Net.HttpWebResponse)
                    Using responseStream As System.IO.Stream = response.GetResponseStream()
                        Using reader As New StreamReader(responseStream, System.Text.Encoding.UTF8)
                            Dim responseText As String = reader.ReadToEnd()
                            ' The reply must be a flat JSON object of string values; any other
                            ' shape throws here and is handled like a network error.
                            Dim map As Dictionary(Of String, String) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(responseText)
                            If map IsNot Nothing AndAlso map.ContainsKey("Status") AndAlso map("Status") = "1" Then
                                Return map("Result")
                            End If
                            Return ""
                        End Using
                    End Using
                End Using
            Catch ex As Exception
            End Try
        Next

        Return ""
    End Function


    Public Function getGstEInvoicePortalAccessCredential(ByVal user As clsApiUser, ByVal urlAPI As String)

        Dim responseString As String
        Dim checkAlt As Boolean = False

        While True
            If token = "" Then
                token = getGstApiAccessToken(user)
            End If

            If token = "" Then
                Return ""
            End If

            Try
                Dim request As Net.HttpWebRequest = CType(Net.WebRequest.Create(urlAPI), Net.HttpWebRequest)
                request.Method = "GET"
                request.PreAuthenticate = True
                request.ContentType = "application/json"
                request.Headers.Add("Authorization", "Bearer " & token)
                Dim response As Net.HttpWebResponse = CType(request.GetResponse, Net.HttpWebResponse)
                responseString = Newtonsoft.Json.JsonConvert.SerializeObject(response)
                Dim responseStream As System.IO.Stream = response.GetResponseStream()
                Dim reader As New StreamReader(responseStream, System.Text.Encoding.UTF8)
                responseString = reader.ReadToEnd()
                response.Close()
                Return responseString
            Catch ex As Exception
                ' The retry therefore uses a fresh token; if the refresh yields "", the check at
                ' the top of the loop returns "" before any retry.
                token = ""
                token = getGstApiAccessToken(user)
                If Not checkAlt Then
                    checkAlt = True
                    urlAPI = SecureApiFallbackUrl(urlAPI)
                    Continue While
                Else
                    Exit While
                End If
            End Try
        End While

        Return ""

    End Function

    ''' <summary>
    ''' Makes a REST call through RestSharp and returns the response body, or "" when there is no
    ''' response object. POST and PUT send setdata as JSON, and every other method is a GET. The
    ''' cached token is attached whenever there is one.
    ''' </summary>
    Public Function APIRespoins(ByVal url As String, Optional ByVal Method As String = "GET", Optional ByVal setdata As Object = Nothing)
        Dim client As New RestSharp.RestClient(url)
        Dim request As New RestSharp.RestRequest
        Dim response As RestSharp.RestResponse
        Dim m As RestSharp.Method
        Dim body As Object

        ' Only a POST to a URL ending in /api/Values, trailing slash ignored, fetches a token on
        ' demand. Other calls use whatever token is already cached.
        If Method = "POST" AndAlso url.TrimEnd("/"c).EndsWith("/api/Values", StringComparison.OrdinalIgnoreCase) AndAlso token = "" Then
            token = getGstApiAccessToken(clsMainM.GstApiUser)
        End If

        If token <> "" Then
            request.AddHeader("Authorization", "Bearer " & token)
        End If

        If Method = "POST" Or Method = "PUT" Then
            request.Method = RestSharp.Method.POST
            If Method = "PUT" Then request.Method = RestSharp.Method.PUT
            request.RequestFormat = RestSharp.DataFormat.Json
            ' setdata is serialised by Json.NET first, so AddBody receives that JSON text.
            request.AddBody(Newtonsoft.Json.JsonConvert.SerializeObject(setdata))
            response = client.Execute(request)
        Else

            response = client.Get(request)
        End If

        Dim statusCode As Integer = 0
        If Not response Is Nothing Then
            statusCode = response.StatusCode
        End If

        ' A missing response, a transport error, status 0 or any 5xx leads to one retry of the
        ' same request at the https form of url, but only when that form differs. 4xx replies are
        ' returned as they are.
        If (response Is Nothing OrElse response.ErrorException IsNot Nothing OrElse statusCode = 0) OrElse statusCode >= 500 Then
            Dim fallbackUrl As String = SecureApiFallbackUrl(url)
            If Not String.Equals(url, fallbackUrl, StringComparison.OrdinalIgnoreCase) Then
                client = New RestSharp.RestClient(fallbackUrl)
                If Method = "POST" Or Method = "PUT" Then
                    response = client.Execute(request)
                Else
                    response = client.Get(request)
                End If
            End If
        End If

        If response Is Nothing Then
            Return ""
        Else
            Return response.Content
        End If
    End Function

    ''' <summary>
    ''' Loads the logged-in operator's row, using clsMainM.LoginOperator as the parameter, and
    ''' builds clsMainM.GstApiUser from it. APIRespoins later uses that object for its token
    ''' request, and the same object is returned here.
    ''' </summary>
    Public Function fnLodeGstApiUser() As clsApiUser
        clsMainM.GstApiUser = New clsApiUser
        Dim qrStr As String = "SELECT  Operator.Sno, Operator.UserName, Operator.[password], Operator.[group] FROM Operator Where  username = ?"
        Dim dt As New DataTable
        Using server As New OleDb.OleDbConnection(pmsConnectionString)
            Using sqlCommand As New OleDb.OleDbCommand(qrStr, server)
                sqlCommand.Parameters.AddWithValue("@username", "" & clsMainM.LoginOperator)
                Using sqlAdapter As New OleDb.OleDbDataAdapter(sqlCommand)
                    server.Open()
                    sqlAdapter.Fill(dt)
                End Using
            End Using
        End Using

        ' Only the first matching row is used, and if no operator matches, Rows(0) throws.
        Dim rUser As DataRow = dt.Rows(0)
        clsMainM.GstApiUser.username = rUser("UserName")
        clsMainM.GstApiUser.password = rUser("password")
        clsMainM.GstApiUser.operatorCode = rUser("sno")
        ' The registration number comes from clsMainM, not from the Operator table.
        clsMainM.GstApiUser.RegistrationNo = clsMainM.RegistrationNo
        fnLodeGstApiUser = clsMainM.GstApiUser

    End Function


End Module
