' Checks invoices before e-invoicing, then runs the e-invoicing header and item steps, and sets up
' the headings of the data-exception report those checks fill. MRV_FormBEInvoiceSystem_20042021
' takes the voucher list from clsMainM.invno and stops if any selected line uses a tax plan marked
' 'Before Discount'. Otherwise it calls MRV_GstValidationReport_Main and continues to
' MRV_EINVOICING_MAIN and MRV_EINVOICINGITEMS_MAIN only if the grid then holds at most one row.
' MRV_GstValidationReport_Main loads the shared MRV_SPD dictionary with section headings before
' handing off to MRV_GstValidationReport. Outcomes reach callers through returnData and the grid,
' not through return values.
Imports PmsGstValidationDll.mdlCommon
Imports PmsGstValidationDll.clsMainM
Imports System.Data.OleDb
Imports System.Collections.Specialized
Imports System.Drawing
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports RestSharp
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Shared DataSet whose tables are cleared at the start of every e-invoicing run.
    ''' </summary>
    Public gsthsn As New DataSet
    ''' <summary>
    ''' Not anchored, so it also matches a 15-character run inside a longer string: 2 digits, 5
    ''' letters or digits, 4 digits, a letter, one of 1-9 or a letter, one of the letters Z D S C F
    ''' N R M, then one letter or digit.
    ''' </summary>
    Public Const GSTIN_REGEX As String = "[0-9]{2}[0-9a-zA-Z]{5}[0-9]{4}[a-zA-Z]{1}[1-9A-Za-z]{1}[ZDSCFNRM]{1}[0-9a-zA-Z]{1}"
    Public Const GSTIN_13th As String = "[1-9A-Za-z]{1}"
    ''' <summary>
    ''' 36 symbols, digits first and then capital letters, so each character's position gives a
    ''' value from 0 to 35.
    ''' </summary>
    Public Const CHECKSUM_CHARS As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
    ''' <summary>
    ''' Anchored at both ends, so the whole text must fit, for example "AB12CD1234": 2 letters, 1-2
    ''' digits, 1-2 letters, 1-4 digits.
    ''' </summary>
    Public Const VCHNUM_REGEX As String = "^[A-Z|a-z]{2}[0-9]{1,2}[A-Z|a-z]{1,2}[0-9]{1,4}$"
    ''' <summary>
    ''' Accepts only digits, 10 to 12 of them; spaces, a leading "+" or dashes fail.
    ''' </summary>
    Public Const PHNUM_REGEX As String = "^[0-9]{10,12}$"
    Public gbool As Boolean = False
    ''' <summary>
    ''' Report headings keyed "1" to "40", rebuilt by MRV_GstValidationReport_Main before each
    ''' report.
    ''' </summary>
    Public MRV_SPD As New ListDictionary
    Public vldhsn As String = ""
    Public HSNVLD As Boolean = False
    ''' <summary>
    ''' Results reach the caller through returnData rather than the return value. The value returned
    ''' is "" on the full path, 0 on the exception paths and Nothing on the message exits. A
    ''' failing statement raises its error to the caller.
    ''' </summary>
    Public Function MRV_FormBEInvoiceSystem_20042021(frm1 As Object, dg As DataGridView, lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal defval As Integer = 1, Optional ByVal prjname As String = "PMS", Optional ByVal invType As String = "Sale")
        ' Clears tables left over from an earlier run, so this run starts with an empty shared
        ' set.
        gsthsn.Tables.Clear()
        ' CreateDirectory also builds any missing parent folder, so OPERATION need not exist
        ' beforehand.
        If Not IO.Directory.Exists(Application.StartupPath & "\OPERATION\GSTUPDATE") Then
            IO.Directory.CreateDirectory(Application.StartupPath & "\OPERATION\GSTUPDATE")
        End If
        ' The name joins the date as ddMMMyy with a 12-hour hhmmss time, colons removed, so a run
        ' at 3:04:05 adds "030405".
        Dim newFile As String = Application.StartupPath & "\OPERATION\GSTUPDATE\" & LTrim(RTrim("FormB_Sheet_" & Format(cdt2, "ddMMMyy") & TimeOfDay.ToString("hh:mm:ss").Replace(":", ""))) & ".xlsm"
        ' Keeps the period as year, month, day text in P_Dt1 and P_Dt2.
        P_Dt1 = Format(FromDate, "yyyy/MM/dd")
        P_Dt2 = Format(ToDate, "yyyy/MM/dd")
        Dim tempres As Object, dtStateSearch As New DataTable, dtDebitNote As New DataTable, dsSates As New DataSet, qrystate As String = ""
        ' Every exit below closes this connection explicitly. An exception raised in between
        ' leaves it open.
        Dim cn As New OleDb.OleDbConnection : pmsOpenConnection(cn)
        Dim StQry As String, vstrdp As String, vColWidth As String, vcolnum As String
        ' Trimmed and upper-cased so " Credit Note" and "credit note" both match the CREDIT NOTE
        ' branch below.
        Dim vchntyp As String = UCase(Trim(invType))
        Dim vplusclm As Boolean = False, vcommfields As Boolean = False, vmindclm As Boolean = False
        Dim vchncenfields As Boolean = False, vQtyfild As Boolean = False, vnetfields As Boolean = False
        Dim bCount As Boolean = False, CID As Boolean = False, celno As Boolean = False, cMobno As Boolean = False, cEmail As Boolean = False, cbarea As Boolean = False
        Dim bFlag As Boolean = False, pCode As Boolean = False, pName As Boolean = False, mPcode As Boolean = False, bl As Boolean = False
        Dim sheetrow As DataRow, tmptable1 As New DataTable
        Dim gstrptFlg As Integer = 0, IsQry As Integer = 0, vchno As String = ""
        Dim AutoFillRow As Boolean = False, AutoFillRow_VldtnSHEET As Boolean = False, AutoFillRow_RefSHEET As Boolean = False
        Dim dontrepoart_message As Boolean = False
        Dim rmrkstate As Boolean = False
        Dim dontrepoart_item_message As Boolean = False
        Dim mratediff As Boolean = False
        Dim frmtable As New DataTable, totable As New DataTable, hsnTable As New DataTable, stn As New DataTable
        ' The left join keeps company rows whose state code has no match in statemaster; for those
        ' rows statename is null.
        stn = pmsFillTable("select Company.name,Company.address1,Company.address2,Company.city,Company.pincode," &
                           "Company.statecode as STCODE,statemaster.statename,Company.Phone1,Company.Email," &
                           "Company.bstno from Company left join statemaster on company.statecode=statemaster.statecode", cn)
        ' Only defval 2 with project "PMS" builds the option table and can set vchno. Every other
        ' combination reaches the empty-vchno exit below.
        If defval = 2 Then
            If prjname = "PMS" Then
                tmptable1.Columns.Add(New DataColumn("SLNO", GetType(Object)))
                tmptable1.Columns.Add(New DataColumn("VALUE", GetType(Object)))
                StQry = "1. Do you have Reverse Charges? [Check For 'Yes' Else 'No']," &
                        "2. Do you have e-commerce GSTIN ? [Check For 'Yes' Else 'No']," &
                        "3. Do you have Bill from and Dispatch from transaction details ? [Check For 'Yes' Else 'No']," &
                        "4. Do you have Bill to and Ship to transaction details ? [Check For 'Yes' Else 'No']," &
                        "5. do you have Supply of Service ? [Check For 'Yes' Else 'No']," &
                        "6. Do you have Bar code details in Items ? [Check For 'Yes' Else 'No']," &
                        "|SL|7. Do you have free quantity in Items ? [Check For 'Yes' Else 'No']," &
                        "|SL|8. Do you wish to enter Batch details of Items ? [Check For 'Yes' Else 'No']," &
                        "9. Do you have Exports Details? [Check For 'Yes' Else 'No']," &
                        "10. Do you have Eway-bill Details? [Check For 'Yes' Else 'No']"
                vstrdp = "Check For 'Yes' Else 'No'"
                vColWidth = "5000"
                vcolnum = "1"
                ' Builds ten SLNO/VALUE rows that follow the numbered questions: rows 7 (free
                ' quantity) and 8 (batch details) answer "Yes", all others "No". The table goes to
                ' both the validation and the e-invoicing calls as their option table.
                For I = 1 To 10
                    sheetrow = tmptable1.NewRow
                    tmptable1.Rows.Add(sheetrow)
                    sheetrow(0) = I
                    If (I = 7) Or (I = 8) Then
                        sheetrow(1) = "Yes"
                    Else
                        sheetrow(1) = "No"
                    End If
                Next
                ' With no preselected invoice, vchno stays empty and the run ends at the check
                ' below. Otherwise the invoice text is used as-is.
                If clsMainM.invno = "" Then
                    StQry = "Select Invno,Invdate,party.pname as [Party],party.CITY,csno from sale left join party on sale.pcode=party.pcode where party.bstno <>'' and sale.invdate between #" & Format(FromDate, "MM/dd/yyyy") & "# and #" & Format(ToDate, "MM/dd/yyyy") & "# order by invdate,val(csno)"
                    vstrdp = "Select Bill"
                    vColWidth = "100,90,210,90"
                    vcolnum = "1,1,1,1"
                Else
                    vchno = clsMainM.invno
                End If
            End If
        End If
        ' The message is shown and the function returns Nothing; returnData is left unchanged.
        If vchno = "" Then
            MsgBox("No Transaction Found, For Current Date Period. Exiting!!") : cn.Close() : Exit Function
        Else
        End If

        Dim tsTable As New DataTable, vchnoind As Integer = 0, TsCount As Integer = 0, Tslist As String = ""
        Dim taxnamelist As String = ""
        ' clsMainM.invno goes straight into an SQL IN list, so it must be a single number or a
        ' comma-separated list. Notes read the Credit or Debit tables, whose number and date
        ' columns are named creditno and creditdate. Everything else reads sale.
        If (vchntyp = "CREDIT") Or (vchntyp = "CREDIT NOTE") Then
            StQry = "SElect distinct taxplan.taxname from (Credit left join Creditdetail on Credit.creditno=Creditdetail.creditno) left join taxplan on Creditdetail.taxtype=taxplan.taxname where Credit.creditno in (" & clsMainM.invno & ") and  taxplan.afterbefore=2 and Credit.creditdate between #" & Format(FromDate, "MM/dd/yyyy") & "# and #" & Format(ToDate, "MM/dd/yyyy") & "#"
        ElseIf (vchntyp = "DEBIT") Or (vchntyp = "DEBIT NOTE") Then
            StQry = "SElect distinct taxplan.taxname from (Debit left join Debitdetail on Debit.creditno=Debitdetail.creditno) left join taxplan on Debitdetail.taxtype=taxplan.taxname where Debit.creditno in (" & clsMainM.invno & ") and  taxplan.afterbefore=2 and Debit.creditdate between #" & Format(FromDate, "MM/dd/yyyy") & "# and #" & Format(ToDate, "MM/dd/yyyy") & "#"
        Else
            ' The condition on taxplan.afterbefore also discards detail lines that have no
            ' matching tax plan, so the left join acts as an inner join.
            StQry = "SElect distinct taxplan.taxname from (sale left join saledetail on sale.invno=saledetail.invno) left join taxplan on saledetail.taxper=taxplan.taxname where sale.invno in (" & clsMainM.invno & ") and  taxplan.afterbefore=2 and sale.invdate between #" & Format(FromDate, "MM/dd/yyyy") & "# and #" & Format(ToDate, "MM/dd/yyyy") & "#"
        End If
        tsTable = pmsFillTable(StQry, cn)
        ' Any tax plan found blocks the run. Its names are quoted and comma-joined, so plans A and
        ' B give "'A','B'", and the text goes back through returnData.
        If tsTable.Rows.Count > 0 Then
            For vchnoind = 0 To tsTable.Rows.Count - 1
                If Tslist = "" Then
                    Tslist = "'" & tsTable.Rows(vchnoind)("taxname").ToString & "'"
                Else
                    Tslist = Tslist & ",'" & tsTable.Rows(vchnoind)("taxname").ToString & "'"
                End If
            Next
            taxnamelist = Space(3) & "Plz Verify These below Taxes:" & vbNewLine &
                      Space(3) & Tslist & vbNewLine & Space(3) & "'Before Discount' is used in all These Taxplans." & vbNewLine &
                      Space(3) & "Which Is Not Valid In E-Invoicing System."
            returnData = taxnamelist
            cn.Close()
            Exit Function
        End If

        If prjname = "PMS" Then
            tempres = Nothing
            ' Runs the validation in foreground mode with the GSTIN checks on and the e-invoice
            ' flag set, passing the chosen voucher and the option table.
            tempres = MRV_GstValidationReport_Main(dg, lbl, True, FromDate, ToDate, New Date, New Date, False, False, Nothing, "", "GST_VALIDATION", 1, frm1, True, vchno, tmptable1, invType)
            If tempres = "EXITPMS" Then
                cn.Close() : Return 0
            End If
            ' More than one grid row is taken to mean exceptions were listed. frm1 is late bound,
            ' so a form without SplitContainer1 raises a missing-member error here. Panel2 is
            ' hidden so the exception grid fills the form.
            If dg.RowCount > 1 Then
                frm1.SplitContainer1.Panel2.Visible = False
                frm1.SplitContainer1.Panel1.Dock = DockStyle.Fill
                returnData = "Exception Found In Data!! " & vbNewLine & " Please Resolve That and Try again" : cn.Close() : Return 0
            End If
        End If


        ' dg is passed ByVal, so this new unattached grid receives the e-invoicing output while
        ' the caller's grid keeps the validation result.
        If defval = 2 Then
            dg = New DataGridView
        End If
        ' Header pass first, then item pass; both get the same voucher, option table and column
        ' flags.
        MRV_EINVOICING_MAIN(dg, prjname, vchno, tmptable1, 1, vchncenfields, vQtyfild, vnetfields, bCount, CID, celno, cMobno, cEmail, vmindclm, False, "PMS")
        MRV_EINVOICINGITEMS_MAIN(dg, prjname, vchno, tmptable1, 1, vchncenfields, vQtyfild, vnetfields, bCount, CID, celno, cMobno, cEmail, vmindclm, False, "PMS")
        ' "Ok" is set only when the e-invoicing passes leave at most one row. On other outcomes
        ' returnData keeps whatever it held before.
        If dg.RowCount <= 1 Then
            returnData = "Ok"
        Else
        End If
        If defval = 2 Then

        Else

        End If
        ' Detaches the grid from its data before the connection is closed.
        dg.DataSource = Nothing
        cn.Close()
        StQry = Nothing : vstrdp = Nothing : vColWidth = Nothing : vcolnum = Nothing : prjname = Nothing : bCount = False
        vchncenfields = False : CID = False : celno = False : cMobno = False : cEmail = False
        vQtyfild = False
        vplusclm = False : vcommfields = False : vmindclm = False : vnetfields = False : newFile = Nothing
        Return ""
    End Function
    ''' <summary>
    ''' Sets the report title and the MRV_SPD headings, then hands off to MRV_GstValidationReport.
    ''' Findings land in dg; the function has no Return, so its result is Nothing. lbl is required
    ''' despite being optional: a Nothing label fails at the title line.
    ''' </summary>
    Public Function MRV_GstValidationReport_Main(Optional ByVal dg As DataGridView = Nothing,
    Optional ByVal lbl As Label = Nothing,
    Optional ByVal gstinout As Boolean = False,
    Optional ByVal cdt1 As Date = Nothing, Optional ByVal cdt2 As Date = Nothing,
    Optional ByVal opdt1 As Date = Nothing, Optional ByVal opdt2 As Date = Nothing,
    Optional ByVal bgworkr As Boolean = False,
    Optional ByVal gridorexcel As Boolean = False,
    Optional ByVal pBar As ProgressBar = Nothing,
    Optional ByVal ConnectionString As String = "",
    Optional ByVal wbkname As String = "GST_VALIDATION",
    Optional ByVal RPTTYPE As Integer = 1,
    Optional ByVal frm2 As Object = Nothing,
    Optional ByVal EINVCETYPE As Boolean = False,
    Optional ByVal bill_no As String = "",
    Optional ByVal dtMn As DataTable = Nothing, Optional ByVal invType As String = "Sale")
        ' cn is always opened. cn2 is opened only when no connection string is supplied. Both are
        ' closed at the end; closing one that was never opened does nothing.
        Dim cn As New OleDb.OleDbConnection
        Dim cn2 As New OleDb.OleDbConnection
        If ConnectionString = "" Then
            pmsOpenConnection(cn2)
        Else

        End If
        pmsOpenConnection(cn)
        Dim effect As Boolean = False
        Dim lcHeader As String = "", lcName As String = "", stat As String = "", qtyauto As String = "", txble As String = "", cgst As String = "",
             sgst As String = "", Igst As String = "", ngst As String = "", cess As String = "", gstper As String = "",
              gstrat As String = "", hsnc As String = "", battamt As String = "", stcode As String = "", ctax As String = "", stax As String = "",
               itax As String = "", ntax As String = "", cess1 As String = "", exattr As String = "", rog As String = "", invatt As String = "",
                invnum As String = "", invdat As String = "", itcode As String = "", itname As String = "", ALowaval As String = "",
                 efcno As String = "", efcdat As String = "", ebankacno As String = "", ebankcode As String = "", erate As String = "", eccno As String = "", ecgr As String = "", ecgramt As String = "",
                  dtqty As String = "", ecod As String = "", escn8 As String = "", sno As String = ""
        Dim rptdt1 As Date = Nothing, rptdt2 As Date = Nothing
        Dim PCount As Integer = 0, pvalue As Integer = 0
        ' Only the foreground path runs MRV_ValidationOfTaxTable on cn and keeps its result in
        ' effect. A background run skips it.
        If Not bgworkr Then

            Dim NewFontCN As New Drawing.Font("Consolas", 13, FontStyle.Regular)
            Dim NewFontCB As New Drawing.Font("Consolas", 13, FontStyle.Bold)
            effect = MRV_ValidationOfTaxTable(cdt1, cdt2, cn, frm2, invType)
            NewFontCN.Dispose() : NewFontCB.Dispose()
            rptdt1 = cdt1 : rptdt2 = cdt2
            ' With gstinout False no heading gets text, so every MRV_SPD entry is "".
            If gstinout = False Then

            Else
                rptdt1 = cdt1 : rptdt2 = cdt2


                ' Each heading's leading number matches the MRV_SPD key it is stored under: 1, 3,
                ' 12, 16 and 20.
                lcHeader = "1. LIST OF PARTY HAVING WRONG GST NO"
                stat = "3. LIST OF PRODUCT WHICH HSN CODE IS NOT DEFINED"
                qtyauto = "12. LIST OF PRODUCT WHOSE UNIT QUANTITY CODE(UQC) IS NOT DEFINED"
                cgst = "16. LIST OF PRODUCT HAVING WRONG HSN(HARMONIZED SYSTEM NOMENCLATURE)"
                ngst = "20. LIST OF PARTY WHOSE ADDRESS OR CITY OR PHONE OR STATE OR PINCODE IS NOT DEFINED"
                pcount = 22 : pvalue = pcount + 1


            End If
        Else
            ' Background runs always set the same five headings, whatever gstinout holds.
            rptdt1 = cdt1 : rptdt2 = cdt2


            lcHeader = "1. LIST OF PARTY HAVING WRONG GST NO"
            stat = "3. LIST OF PRODUCT WHICH HSN CODE IS NOT DEFINED"
            qtyauto = "12. LIST OF PRODUCT WHOSE UNIT QUANTITY CODE(UQC) IS NOT DEFINED"
            cgst = "16. LIST OF PRODUCT HAVING WRONG HSN(HARMONIZED SYSTEM NOMENCLATURE)"
            ngst = "20. LIST OF PARTY WHOSE ADDRESS OR CITY OR PHONE OR STATE OR PINCODE IS NOT DEFINED"

            pcount = 22 : pvalue = pcount + 1
        End If

        ' ListDictionary.Add throws on a key that already exists, so the shared dictionary is
        ' emptied before keys "1" to "40" go back in. It keeps the order in which they were added.
        MRV_SPD.Clear()
        MRV_SPD.Add("1", lcHeader) 'party discription
        MRV_SPD.Add("2", lcName) 'dupliacte
        MRV_SPD.Add("3", stat) 'state
        MRV_SPD.Add("4", gstper) 'Gstper
        MRV_SPD.Add("5", gstrat) 'Gstrat
        MRV_SPD.Add("6", itcode) 'ITEM CODE
        MRV_SPD.Add("7", efcno) 'EXPORT FORM-CUSTOM-NO
        MRV_SPD.Add("8", efcdat) 'EXPORT FORM-CUSTOM-DATE
        MRV_SPD.Add("9", ebankacno) 'GSTR1 BANK ACC NO
        MRV_SPD.Add("10", ebankcode) 'etxnrule
        MRV_SPD.Add("11", erate) 'erate
        MRV_SPD.Add("12", qtyauto) 'uom
        MRV_SPD.Add("13", txble) 'txble
        MRV_SPD.Add("14", eccno) 'eccno
        MRV_SPD.Add("15", ecgr) 'ecgr
        MRV_SPD.Add("16", cgst) 'cgst
        MRV_SPD.Add("17", sgst) 'sgst
        MRV_SPD.Add("18", Igst) 'igst
        MRV_SPD.Add("19", cess) 'cess
        MRV_SPD.Add("20", ngst) 'ngst
        MRV_SPD.Add("21", exattr) 'exattr
        MRV_SPD.Add("22", rog) 'rog
        MRV_SPD.Add("23", invatt) 'invatt
        MRV_SPD.Add("24", invnum) 'invnum
        MRV_SPD.Add("25", invdat) 'invdat
        MRV_SPD.Add("26", itname) 'itname
        MRV_SPD.Add("27", ALowaval) 'ALowaval
        MRV_SPD.Add("28", dtqty) 'DTQTY
        MRV_SPD.Add("29", ecod) 'ecord
        MRV_SPD.Add("30", escn8) 'ESCN8
        MRV_SPD.Add("31", ecgramt) 'ecgramt
        MRV_SPD.Add("32", sno) 'serail_no
        MRV_SPD.Add("33", hsnc) 'hsnc
        MRV_SPD.Add("34", battamt) 'battamt
        MRV_SPD.Add("35", stcode) 'stcode
        MRV_SPD.Add("36", ctax) 'ctax
        MRV_SPD.Add("37", stax) 'stax
        MRV_SPD.Add("38", itax) 'itax
        MRV_SPD.Add("39", ntax) 'ntax
        MRV_SPD.Add("40", cess1) 'cess1
        ' Shows the period as dd/MM/yyyy in square brackets after "DATA EXCEPTION REPORT".
        lbl.Text = "DATA EXCEPTION REPORT" & "[" &
                   Format(rptdt1, "dd/MM/yyyy") & " TO " & Format(rptdt2, "dd/MM/yyyy") & "]"
        ' dg, the period, the output mode, the progress bar and the connection string go straight
        ' through; cn and cn2 are not passed.
        MRV_GstValidationReport(dg, rptdt1, rptdt2, gridorexcel, pBar, ConnectionString, wbkname,
                                    RPTTYPE, frm2, EINVCETYPE, bill_no, dtMn)
        cn.Close() : cn2.Close()
    End Function

End Module
