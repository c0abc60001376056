Imports PmsGstValidationDll.JK_ModCommonForAll
Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Builds the line items of the listed bills as a table named "eInvoiceItems Detail" and adds
    ''' it to gsthsn; with pflag it also copies them into dtMain under three summary rows. The
    ''' period comes from P_Dt1 and P_Dt2, which replace the FromDate and ToDate passed in. bill_no
    ''' is placed as it stands inside an In list, so it must already be a comma-separated list of
    ''' SQL values such as '101','102'. The query is built only when prjnm is "PMS", and dtMain
    ''' receives rows only with pflag.
    ''' </summary>
    Private Sub MRV_EINVOICINGITEMSREPORT(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDb.OleDbConnection, bill_no As String, ByVal dtMn As DataTable, Optional ByVal useCusParty As Boolean = True, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional pflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        Dim dtParams As New DataTable, dtHead As New DataTable, dtBody As New DataTable, dtRowMain As DataRow
        Dim lc As Integer, ic As Integer, icl As Integer, ic2 As Integer, ic1 As Integer, icz As Integer
        Dim tsqTax As String, tsq As String, prdptrvat As String, prdptr As String, acList As String, ar2p As String, aq2p As String, ar1p As String, aq1p As String
        Dim ExNilAll1 As String, ExNilHsn1 As String, ExAll1 As String, ExHsn1 As String, NilAll1 As String, NilHsn1 As String, NonGstAll1 As String, NonGstHsn1 As String
        Dim cgstCol As String, sgstCol As String, igstCol As String, cessCol As String, adlCessCol As String
        Dim CMSOnAmt As String, onACamt As String, totsin As String, onAmtCol As String, pnm As String
        Dim CMSCGSTr As String, CMSSGSTr As String, CMSIGSTr As String, CMSCessr As String, CMSIGSTCond As String, CMSCessNonAdvalr As String
        Dim pcd As Long
        Dim CGSTin As String, SGSTin As String, IGSTin As String, CESSin As String, CESSinst As String
        Dim Batch_ColumnE_Invoice As String = ""
        Dim stkgroup As String = ""
        Dim Batch_Column As String = ""
        Dim Batch_ColumnBG As String = ""
        Dim Batch_ColumnsubBG As String = ""
        Dim dtDoc As New DataTable
        Dim ledID As Double = 0, tinvamt As Double = 0, tamt As Double = 0, igstv As Double = 0, cgstv As Double = 0, sgstv As Double = 0, cessv As Double = 0
        Dim drRows As DataRow()
        Dim dtMSTChk As New DataTable
        Dim slcd As String = "", qherror As String = ""

        Dim dtTaxplan As New DataTable, dtTaxplanstr As New DataTable, dtParty As New DataTable, dtCompany As New DataTable, dtStateCode As New DataTable, dtStkVaT As New DataTable

        dtTaxplan = pmsFillTable("Select * from taxplan", asCon)
        dtTaxplanstr = pmsFillTable("Select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("Select * from Party", asCon)
        dtCompany = pmsFillTable("Select Company.name,Company.address1,Company.address2,Company.city,Company.pincode,Company.statecode As STCODE,statemaster.statename from Company left join statemaster On company.statecode=statemaster.statecode", asCon)

        Dim DBStateCode As Object = 0
        Dim CName As Object = ""
        Dim CAddress1 As Object = ""
        Dim CAddress2 As Object = ""
        Dim CCity As Object = ""
        Dim CPincode As Object = ""
        Dim CState As Object = ""

        DBStateCode = dtCompany.Rows(0)("STCODE")

        CName = "'" & dtCompany.Rows(0)("name") & "'"
        CAddress1 = "'" & dtCompany.Rows(0)("address1") & "'"
        CAddress2 = "'" & dtCompany.Rows(0)("address2") & "'"
        CCity = "'" & dtCompany.Rows(0)("city") & "'"
        CPincode = "'" & dtCompany.Rows(0)("pincode") & "'"
        CState = "'" & dtCompany.Rows(0)("StateName") & "'"

        Dim fromb As String = ""

        ' CDate parses the yyyy/MM/dd text kept in JK_ModCommonForAll. An empty P_Dt1 or P_Dt2
        ' makes CDate raise, so both must be set before the call.
        FromDate = CDate(P_Dt1)
        ToDate = CDate(P_Dt2)
        lc = 1
        prdptr = ""
        prdptrvat = ""
        icl = 0
        ic = 0
        acList = ""
        ar1p = ""
        aq1p = ""
        ar2p = ""
        aq2p = ""
        If useCusParty Then
            If UCase(prjnm) = "PMS" Or UCase(prjnm) = "TMS" Then
                lc = 1
            ElseIf UCase(prjnm) = "HMS" Then
                ic = 7
            End If

        End If

        Dim dtCon As New DataTable, dtHsn As New DataTable, dtItem As New DataTable, dtExp As New DataTable, dtNil As New DataTable

        ExNilAll1 = ""
        ExNilHsn1 = ""
        ExAll1 = ""
        ExHsn1 = ""
        NilAll1 = ""
        NilHsn1 = ""
        NonGstAll1 = ""
        NonGstHsn1 = ""


        If ExNilAll = True Then
            ExNilAll1 = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExNilHsn = True Then
            ExNilAll1 = ""
            ExNilHsn1 = ""
            ExAll1 = ""
            ExHsn1 = ""
            NilAll1 = ""
            NilHsn1 = ""
            NonGstAll1 = ""
            NonGstHsn1 = ""
        End If
        If ExAll = True Then
            ExNilAll1 = " or product.gstProdCategory=3 "
        End If
        If ExHsn = True Then
            ExNilAll1 = ""
            ExNilHsn1 = ""
            ExAll1 = ""
            ExHsn1 = ""
            NilAll1 = ""
            NilHsn1 = ""
            NonGstAll1 = ""
            NonGstHsn1 = ""
        End If
        If NilAll = True Then
            ExNilAll1 = " or product.gstProdCategory=2 "
        End If

        If NilHsn = True Then
            ExNilAll1 = ""
            ExNilHsn1 = ""
            ExAll1 = ""
            ExHsn1 = ""
            NilAll1 = ""
            NilHsn1 = ""
            NonGstAll1 = ""
            NonGstHsn1 = ""
        End If
        If NonGstAll = True Then
            ExNilAll1 = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn = True Then
            ExNilAll1 = ""
            ExNilHsn1 = ""
            ExAll1 = ""
            ExHsn1 = ""
            NilAll1 = ""
            NilHsn1 = ""
            NonGstAll1 = ""
            NonGstHsn1 = ""

        End If
        If NonOpt = True Then
            ExNilAll1 = ""
            ExNilHsn1 = ""
            ExAll1 = ""
            ExHsn1 = ""
            NilAll1 = ""
            NilHsn1 = ""
            NonGstAll1 = ""
            NonGstHsn1 = ""
        End If

        ' The PMS block first turns every tax party into SQL sum expressions grouped by GST type,
        ' then names the output columns, then builds a four-level nested query from them.
        If prjnm = "PMS" Then

            cgstCol = "[CGST]"
            sgstCol = "[SGST]"
            igstCol = "[IGST]"
            cessCol = "[CESS]"
            adlCessCol = "[ADL CESS]"
            Dim tcgst As Long = 0, tsgst As Long = 0

            ' Returns one row for each tax party (accounttype 20) and each distinct pair of plan
            ' percent and GST type it has, ordered by pcode.
            tsqTax = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode"
            dtStkVaT = pmsFillTable(tsqTax, asCon)
            If dtStkVaT.Rows.Count > 0 Then
                ' tcgst counts CGST rows (gsttype 2) and tsgst counts SGST rows (gsttype 0) with a
                ' positive percent. They decide below which on-amount columns go into the taxable
                ' value. Rows with a null gsttype or percent match neither Select.
                drRows = dtStkVaT.Select("gsttype=2 and percent>0")
                tcgst = drRows.Length
                drRows = dtStkVaT.Select("gsttype=0 and percent>0")
                tsgst = drRows.Length
                icz = 0
                Do Until icz > dtStkVaT.Rows.Count - 1
                    pnm = dtStkVaT.Rows(icz)("pname").ToString
                    ' The party's column in the sale data is named pcode_name, with dots in the
                    ' name turned into @ and spaces removed. Party 5 named "C.G.S.T" gives
                    ' [5_C@G@S@T], and its on-amount column is [5_ON_AMT_C@G@S@T].
                    pnm = pnm.Replace(".", "@").Replace(" ", "")
                    pcd = CLng(Val(dtStkVaT.Rows(icz)("pcode").ToString))
                    If Not IsDBNull(dtStkVaT.Rows(icz)("gsttype")) Then
                        ' Each party adds a null-safe sum of its column to the expression of its
                        ' GST type: 0 for SGST, 2 for CGST, 1 for IGST, 4 for cess and 3 for
                        ' additional cess. A party with a null type adds to none of them.
                        If dtStkVaT.Rows(icz)("gsttype") = 0 Then
                            ' CMSSGSTr and its siblings start as Nothing, which VB compares equal
                            ' to "". The first party of a type therefore starts the expression,
                            ' and the later ones are joined to it with +.
                            If CMSSGSTr = "" Then
                                CMSSGSTr = "iif(SUM([" & pcd & "_" & pnm & "]) is null,0,SUM([" & pcd & "_" & pnm & "]))"
                            Else
                                CMSSGSTr = CMSSGSTr & "+iif(SUM([" & pcd & "_" & pnm & "]) is null,0,SUM([" & pcd & "_" & pnm & "]))"
                            End If
                        End If
                        If dtStkVaT.Rows(icz)("gsttype") = 2 Then
                            If CMSCGSTr = "" Then
                                CMSCGSTr = "iif(SUM([" & pcd & "_" & pnm & "]) is null,0,SUM([" & pcd & "_" & pnm & "]))"
                            Else
                                CMSCGSTr = CMSCGSTr & "+iif(SUM([" & pcd & "_" & pnm & "]) is null,0,SUM([" & pcd & "_" & pnm & "]))"
                            End If
                        End If
                        If dtStkVaT.Rows(icz)("gsttype") = 1 Then
                            If CMSIGSTr = "" Then
                                CMSIGSTr = "iif(SUM([" & pcd & "_" & pnm & "]) is null,0,SUM([" & pcd & "_" & pnm & "]))"
                            Else
                                CMSIGSTr = CMSIGSTr & "+iif(SUM([" & pcd & "_" & pnm & "]) is null,0,SUM([" & pcd & "_" & pnm & "]))"
                            End If
                            If CMSIGSTCond = "" Then
                                CMSIGSTCond = "val(iif(SUM([" & pcd & "_" & pnm & "]) is null,0,SUM([" & pcd & "_" & pnm & "])))>0"
                            Else
                                CMSIGSTCond = CMSIGSTCond & " or val(iif(SUM([" & pcd & "_" & pnm & "]) is null,0,SUM([" & pcd & "_" & pnm & "])))>0"
                            End If
                        End If
                        If dtStkVaT.Rows(icz)("gsttype") = 4 Then
                            If CMSCessr = "" Then
                                CMSCessr = "iif(SUM([" & pcd & "_" & pnm & "]) is null,0,SUM([" & pcd & "_" & pnm & "]))"
                            Else
                                CMSCessr = CMSCessr & "+iif(SUM([" & pcd & "_" & pnm & "]) is null,0,SUM([" & pcd & "_" & pnm & "]))"
                            End If
                        End If
                        If dtStkVaT.Rows(icz)("gsttype") = 3 Then
                            If CMSCessNonAdvalr = "" Then
                                CMSCessNonAdvalr = "iif(SUM([" & pcd & "_" & pnm & "]) is null,0,SUM([" & pcd & "_" & pnm & "]))"
                            Else
                                CMSCessNonAdvalr = CMSCessNonAdvalr & "+iif(SUM([" & pcd & "_" & pnm & "]) is null,0,SUM([" & pcd & "_" & pnm & "]))"
                            End If
                        End If
                    End If
                    ' The on-amount expression is built for every party in the same pass, whether
                    ' or not the type block above added anything.
                    onAmtCol = "[ON AMT(T)]"
                    ' While CMSOnAmt is still empty, the first qualifying party starts it. A party
                    ' that does not qualify leaves it empty for the next one.
                    If CMSOnAmt = "" Then
                        totsin = "iif(SUM([" & pcd & "_" & pnm & "])is null,0,SUM([" & pcd & "_" & pnm & "]))"
                        If Not IsDBNull(dtStkVaT.Rows(icz)("gsttype")) Then
                            ' A party's on-amount joins the taxable value when it is CGST or IGST,
                            ' when there is no positive CGST row but at least one positive SGST
                            ' row, when it is SGST with a zero percent, or when its type is null.
                            ' With party 5 as CGST at 9% and party 6 as SGST at 9%, only
                            ' [5_ON_AMT_...] is summed, so the amount on which both halves are
                            ' charged is taken once.
                            If dtStkVaT.Rows(icz)("gsttype") = 2 Or dtStkVaT.Rows(icz)("gsttype") = 1 Or (tcgst = 0 And tsgst >= 1) Then
                                CMSOnAmt = "iif(SUM([" & pcd & "_ON_AMT_" & pnm & "]) is null,0,SUM([" & pcd & "_ON_AMT_" & pnm & "]))"
                            ElseIf Val(dtStkVaT.Rows(icz)("gsttype").ToString) = 0 And Val(dtStkVaT.Rows(icz)("percent").ToString) = 0 Then
                                CMSOnAmt = "iif(SUM([" & pcd & "_ON_AMT_" & pnm & "]) is null,0,SUM([" & pcd & "_ON_AMT_" & pnm & "]))"
                            End If
                        Else
                            CMSOnAmt = "iif(SUM([" & pcd & "_ON_AMT_" & pnm & "]) is null,0,SUM([" & pcd & "_ON_AMT_" & pnm & "]))"
                        End If
                    Else
                        totsin = totsin & "+iif(SUM([" & pcd & "_" & pnm & "])is null,0,SUM([" & pcd & "_" & pnm & "]))"
                        If Not IsDBNull(dtStkVaT.Rows(icz)("gsttype")) Then
                            If dtStkVaT.Rows(icz)("gsttype") = 2 Or dtStkVaT.Rows(icz)("gsttype") = 1 Or (tcgst = 0 And tsgst >= 1) Then
                                CMSOnAmt = CMSOnAmt & "+iif(SUM([" & pcd & "_ON_AMT_" & pnm & "]) is null,0,SUM([" & pcd & "_ON_AMT_" & pnm & "]))"
                            ElseIf Val(dtStkVaT.Rows(icz)("gsttype").ToString) = 0 And Val(dtStkVaT.Rows(icz)("percent").ToString) = 0 Then
                                CMSOnAmt = CMSOnAmt & "+iif(SUM([" & pcd & "_ON_AMT_" & pnm & "]) is null,0,SUM([" & pcd & "_ON_AMT_" & pnm & "]))"
                            End If
                        Else
                            CMSOnAmt = CMSOnAmt & "+iif(SUM([" & pcd & "_ON_AMT_" & pnm & "]) is null,0,SUM([" & pcd & "_ON_AMT_" & pnm & "]))"
                        End If
                    End If
                    icz = icz + 1
                Loop

                ' The output column for each GST type takes the StructureName from
                ' taxplanstructure, with dots turned into @. If several structures share a type,
                ' the last one read wins. A type with no structure keeps its default, such as
                ' [CGST].
                tsqTax = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
                dtStkVaT = pmsFillTable(tsqTax, asCon)
                If dtStkVaT.Rows.Count > 0 Then
                    icz = 0
                    Do Until icz > dtStkVaT.Rows.Count - 1
                        If Not IsDBNull(dtStkVaT.Rows(icz)("gsttype")) Then
                            If dtStkVaT.Rows(icz)("gsttype") = 0 Then
                                ' Spaces in the name are kept here, since the name is wrapped in
                                ' brackets.
                                sgstCol = "[" & dtStkVaT.Rows(icz)("StructureName").ToString.Replace(".", "@") & "]"
                            End If
                            If dtStkVaT.Rows(icz)("gsttype") = 2 Then
                                cgstCol = "[" & dtStkVaT.Rows(icz)("StructureName").ToString.Replace(".", "@") & "]"
                            End If
                            If dtStkVaT.Rows(icz)("gsttype") = 1 Then
                                igstCol = "[" & dtStkVaT.Rows(icz)("StructureName").ToString.Replace(".", "@") & "]"
                            End If
                            If dtStkVaT.Rows(icz)("gsttype") = 4 Then
                                cessCol = "[" & dtStkVaT.Rows(icz)("StructureName").ToString.Replace(".", "@") & "]"
                            End If
                            If dtStkVaT.Rows(icz)("gsttype") = 3 Then
                                adlCessCol = "[" & dtStkVaT.Rows(icz)("StructureName").ToString.Replace(".", "@") & "]"
                            End If
                        End If
                        icz = icz + 1
                    Loop
                End If

                ' A type with no party becomes the constant 0, and its outer sum becomes the text
                ' 0. Otherwise the joined terms are aliased to the column, and CGSTin becomes, for
                ' example, SUM([CGST]), which the query sums again per line and tax type.
                If CMSCGSTr = "" Then
                    CMSCGSTr = "0 AS " & cgstCol
                    CGSTin = "0"
                Else
                    CMSCGSTr = "(" & CMSCGSTr & ") AS " & cgstCol
                    CGSTin = "SUM(" & cgstCol & ")"
                End If
                If CMSSGSTr = "" Then
                    CMSSGSTr = "0 AS " & sgstCol
                    SGSTin = "0"
                Else
                    CMSSGSTr = "(" & CMSSGSTr & ") AS " & sgstCol
                    SGSTin = "SUM(" & sgstCol & ")"
                End If
                If CMSIGSTr = "" Then
                    CMSIGSTr = "0 AS " & igstCol
                    IGSTin = "0"
                Else
                    CMSIGSTr = "(" & CMSIGSTr & ") AS " & igstCol
                    IGSTin = "SUM(" & igstCol & ")"
                End If
                If CMSCessr = "" Then
                    CMSCessr = "0 AS " & cessCol
                    CESSin = "0"
                Else
                    CMSCessr = "(" & CMSCessr & ") AS " & cessCol
                    CESSin = "SUM(" & cessCol & ")"
                End If
                If CMSCessNonAdvalr = "" Then
                    CMSCessNonAdvalr = "0 AS " & adlCessCol
                    CESSinst = "0"
                Else
                    CMSCessNonAdvalr = "(" & CMSCessNonAdvalr & ") AS " & adlCessCol
                    CESSinst = "SUM(" & adlCessCol & ")"
                End If
                ' onACamt sums the aliased on-amount column in the second level of the query,
                ' where it becomes the taxable value.
                CMSOnAmt = "(" & CMSOnAmt & ") AS " & onAmtCol
                onACamt = "SUM(" & onAmtCol & ")"
            End If

            ' Batch columns are turned on only when row 7, column 1 of dtMn is exactly "Yes". The
            ' five strings change together because each query level selects and groups by the
            ' batch columns that the level below hands up. The outer level shows them as Batch
            ' Name and Batch Expiry Dt, with an empty Warranty Dt.
            If dtMn.Rows(7)(1) = "Yes" Then
                Batch_Column = ",Stock.batchno,stock.expdate"
                Batch_ColumnBG = ",Stock.batchno,expdate"
                Batch_ColumnsubBG = ",batchno,expdate"
                Batch_ColumnE_Invoice = ",batchno as [Batch Name],Format(expdate,'dd/MM/yyyy')  as [Batch Expiry Dt],'' as [Warranty Dt] "
                stkgroup = ",batchno,expdate "
            Else
                Batch_Column = ""
                Batch_ColumnBG = ""
                Batch_ColumnsubBG = ""
                Batch_ColumnE_Invoice = ""
                stkgroup = ""
            End If
            ' Innermost level (mrsql3): one row per sale line of the listed bills in the period
            ' whose quantity is above 0 and whose buyer's GSTIN is not blank, with the per-party
            ' tax sums built above. mrsql4 groups the tax plans that have applicablefor 1 by name,
            ' GST type, afterbefore and cess kind, adding up their percents (TAXINQTY for type 3).
            ' Its cessperorqty is 1 for a type 4 plan with a percent, 2 for a type 3 plan charged
            ' only by quantity, and 0 otherwise. The two are joined on the line's taxper and the
            ' plan's taxname.
            tsq = ""

            ' Second level: per line and GST type, the tax sum goes into the column of its type,
            ' and the taxable value goes only into type 0 and 1 rows; type 0 is relabelled
            ' Ratetype 2. The third level groups by Ratetype, so CGST 9 and SGST 9 give Rate 18
            ' with a single taxable value. The outer level sums these into one row per item. With
            ' afterbefore 2, an amount of 1000 and a discount of 100 show as Gross 1000 and
            ' Discount 100; otherwise they show as Gross 900 and Discount 0.
            tsq = "Select [Document Type *],[Document Number *], [Document Date (DD/MM/YYYY) *],[SlNo *],[Product Description], [Is_Service *],[HSN code *],[Bar code],[Quantity *],[Free Quantity],[Unit *],[Unit Price *],  [Gross Amount *],[Discount],[Pre Tax Value],SUM([Taxable value4 *]) AS [Taxable value *],sum([Rate4]) as [Rate],SUM([Sgst Amt(Rs)4]) AS [Sgst Amt(Rs)],SUM([Cgst Amt (Rs)4]) AS [Cgst Amt (Rs)],SUM([Igst Amt (Rs)4]) AS [Igst Amt (Rs)],sum([Cess Rate (%)4]) as [Cess Rate (%)],SUM([Cess Amt Adval (Rs)4]) AS [Cess Amt Adval (Rs)],sum([Cess Non Adval Amt (Rs)4]) as [Cess Non Adval Amt (Rs)],sum([State Cess Rate (%)4]) as [State Cess Rate (%)],sum([State Cess Adval Amt (Rs)4]) as [State Cess Adval Amt (Rs)], SUM([State Cess Non-Adval Amt (Rs)4]) AS [State Cess Non-Adval Amt (Rs)],[Other charges],[Item Total *] " & Batch_ColumnE_Invoice &
                " ,seriesname,csno , invdate from(  Select [Document Type *],[Document Number *], [Document Date (DD/MM/YYYY) *],[SlNo *],[Product Description], [Is_Service *],[HSN code *],[Bar code],([Quantity5 *]) as [Quantity *],([Free Quantity5]) as [Free Quantity],[Unit *],[Unit Price *],  [Gross Amount *],([Discount5]) as [Discount],0 AS [Pre Tax Value],SUM([Taxable Value5]) AS [Taxable value4 *],iif([Ratetype]=2 OR [Ratetype]=1,sum([Rate5]),0) as [Rate4],SUM([State/UT Tax5]) AS [Sgst Amt(Rs)4],SUM([Central Tax5]) AS [Cgst Amt (Rs)4],SUM([Integrated Tax5]) AS [Igst Amt (Rs)4],iif([Ratetype]=4,sum([Rate5]),0) as [Cess Rate (%)4],iif([Ratetype]=3,sum([Rate5]),0) as [Cess Non Adval Rate4],iif([cessperorqty]=1,SUM([Cess Amount5]),0) AS [Cess Amt Adval (Rs)4],iif([cessperorqty]=2,SUM([Cess Non Adval Amount5]),0) AS [Cess Non Adval Amt (Rs)4],0 as [State Cess Rate (%)4], iif([cessperorqty]=3,SUM([State Cess Amt5]),0) AS [State Cess Adval Amt (Rs)4], iif([cessperorqty]=4,SUM([State Cess Amt5]),0) AS [State Cess Non-Adval Amt (Rs)4],([Other charges5]) as [Other charges],([Item Total5 *]) as [Item Total *] " & Batch_ColumnsubBG &
                ",[Ratetype],[cessperorqty],seriesname,csno , invdate from( Select [Document Type *],[Document Number *], [Document Date (DD/MM/YYYY) *],[SlNo *],[Product Description], [Is_Service *],[HSN code *],[Bar code],sum(saledetail.quantity) as [Quantity5 *],sum(saledetail.freequantity) as [Free Quantity5],[Unit *],[Unit Price *],  iif(afterbefore=2,sum(saledetail.amount),sum(saledetail.amount-saledetail.discount)) as [Gross Amount *],iif(afterbefore=2,sum(saledetail.discount),0) as [Discount5] ,0 as [Other charges5],sum(saledetail.netamount) as [Item Total5 *],iif(mrsql4.GSTTYPE=0,2,mrsql4.GSTTYPE) as [Ratetype],mrsql4.taxwprcnt as [Rate5], iif(mrsql4.GSTTYPE=0 or mrsql4.GSTTYPE=1," & onACamt &
                ",0) as [Taxable Value5],iif(mrsql4.GSTTYPE=1," & IGSTin &
                ",0) as [Integrated Tax5], iif(mrsql4.GSTTYPE=2," & CGSTin &
                ",0) as [Central Tax5], iif(mrsql4.GSTTYPE=0," & SGSTin &
                ",0) as [State/UT Tax5], iif(mrsql4.GSTTYPE=4," & CESSin &
                ",0) as [Cess Amount5],iif(mrsql4.GSTTYPE=3," & CESSinst &
                ",0) AS [Cess Non Adval Amount5], 0 as [State Cess Amt5] " & Batch_ColumnBG &
                ",[cessperorqty],seriesname,csno , invdate from(  Select distinct 'Tax Invoice' as [Document Type *],sale.invno as [Document Number *], Format(sale.invdate,'dd/MM/yyyy') as [Document Date (DD/MM/YYYY) *],0 as [SlNo *],product.pname as [Product Description],iif(Product.producttype='' or Product.producttype='G','No','Yes') as [Is_Service *],IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as [HSN code *],product.pno as [Bar code],saledetail.quantity,saledetail.freequantity ,unit.unitname as [Unit *],saledetail.rate as [Unit Price *],  saledetail.amount ,saledetail.discount ,sale.otheradj,saledetail.netamount ,sale.roundedoff as [Round off],Stock.batchno,stock.expdate,'S' as doctype,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,StateMaster.StateName, sale.gross,product.pno1 as ProductCode,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno," &
                CMSOnAmt & "," & CMSCGSTr & "," & CMSSGSTr & "," & CMSIGSTr & "," & CMSCessr & "," & CMSCessNonAdvalr &
                " from (((((( sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos)))  left join product on Saledetail.pno1=product.pno1)left join stock on (saledetail.pno1=stock.pno1 and saledetail.batchno=stock.batchno))left join [unit] on product.unit=[unit].unitno where party.bstno <>'' and sale.invdate between #" &
                Format(FromDate, "MM/dd/yyyy") & "# and #" & Format(ToDate, "MM/dd/yyyy") &
                "#  AND saledetail.quantity > 0 and sale.invno in (" & bill_no &
                ")  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, sale.gross,product.pno1,  Product.pname,Product.producttype,product.prodpack,product.pno ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno,  saledetail.quantity,saledetail.freequantity,unit.unitname,saledetail.amount,saledetail.netamount,saledetail.discount,saledetail.rate ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,sale.PLACEOFSUPPLY,party.PLACEOFSUPPLY,party.address1,party.address2,party.city,party.pincode,party.email,party.phone1,sale.otheradj,sale.roundedoff ,Stock.batchno,stock.expdate ) as mrsql3  left join (select taxname,afterbefore,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt,GSTTYPE,[cessperorqty] from (  select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2 or taxplanstructure.GSTTYPE=4),taxplan.percent,iif(taxplanstructure.GSTTYPE=3,taxplan.TAXINQTY,taxplan.percent)) as txpercnt,iif(taxplanstructure.GSTTYPE=4 and taxplan.percent<>0,1,iif(taxplanstructure.GSTTYPE=3 and taxplan.percent=0 and taxplan.TAXINQTY<>0,2,0)) as [cessperorqty]  ,party.pname as tx,  taxplanstructure.GSTTYPE,taxplan.afterbefore from ( taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,GSTTYPE,afterbefore,[cessperorqty]) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by [Document Type *],[Document Number *], [Document Date (DD/MM/YYYY) *],[SlNo *],[Product Description], [Is_Service *],[HSN code *],[Bar code],[Unit *],[Unit Price *],mrsql4.taxwprcnt,mrsql4.GSTTYPE,[cessperorqty] , invdate,afterbefore " & Batch_ColumnBG &
                ",seriesname,csno order by invdate,seriesname,csno,mrsql4.taxwprcnt)  GROUP BY [Document Type *],[Document Number *], [Document Date (DD/MM/YYYY) *],[SlNo *],[Product Description], [Is_Service *],[HSN code *],[Bar code],[Unit *],[Unit Price *],[Quantity5 *],[Free Quantity5],[Discount5],[Other charges5],[Item Total5 *],[Gross Amount *],[Ratetype],seriesname,csno , invdate,[cessperorqty] " & Batch_ColumnsubBG &
                " order by invdate,seriesname,csno,sum([Rate5]))  GROUP BY  [Document Type *],[Document Number *], [Document Date (DD/MM/YYYY) *],[SlNo *],[Product Description], [Is_Service *],[HSN code *],[Bar code],[Quantity *], [Free Quantity],[Unit *],[Unit Price *],  [Gross Amount *],[Discount],[Pre Tax Value],[Other charges],[Item Total *],seriesname,csno , invdate " & stkgroup &
                " order by invdate,seriesname,csno,sum([Rate4])"

        End If

        dtItem.Clear()
        dtItem.Columns.Clear()
        dtItem.Dispose()
        dtItem = New DataTable
        ' dtItem is replaced by the query's result, so its columns follow the query's select
        ' order.
        dtItem = pmsFillTable(tsq, asCon)

        ' The last three columns are seriesname, csno and invdate, which are selected only because
        ' the outer order by needs them. Removing them leaves the e-invoice columns, with the
        ' batch columns last when they are on.
        dtItem.Columns.RemoveAt(dtItem.Columns.Count - 1)
        dtItem.Columns.RemoveAt(dtItem.Columns.Count - 1)
        dtItem.Columns.RemoveAt(dtItem.Columns.Count - 1)

        ' DBNull becomes "" in String columns and 0 in Double columns; columns of any other type
        ' keep their nulls.
        For Each Tmrow As DataRow In dtItem.Rows
            For Each Tmcol As DataColumn In dtItem.Columns
                If Tmcol.DataType = GetType(String) AndAlso IsDBNull(Tmrow(Tmcol)) Then
                    Tmrow(Tmcol) = String.Empty
                ElseIf Tmcol.DataType = GetType(Double) AndAlso IsDBNull(Tmrow(Tmcol)) Then
                    Tmrow(Tmcol) = 0
                End If
            Next
        Next

        ' gsthsn takes the table under this name. Tables.Add raises if gsthsn already holds a
        ' table of that name, so an earlier one must be removed before the next call.
        dtItem.TableName = "eInvoiceItems Detail"
        gsthsn.Tables.Add(dtItem)


        ' With pflag, dtMain becomes the grid's view: the summary rows first, then the items,
        ' written by column position.
        If pflag = True Then

            ' Rows 0 to 2 come before the items, which start at row 3.
            For ir As Integer = 0 To 2
                ' These rows stay blank except row 1, which is filled after the items.
                dtRowMain = dtMain.NewRow
                dtMain.Rows.Add(dtRowMain)
            Next

            dtItem.Dispose()
            dtItem = New DataTable

            ' This reads back the table just added to gsthsn, so dtItem is again the trimmed,
            ' null-replaced result.
            If gsthsn.Tables.Contains("eInvoiceItems Detail") Then
                dtItem = gsthsn.Tables("eInvoiceItems Detail")

                For ir As Integer = 0 To dtItem.Rows.Count - 1
                    For jc As Integer = 0 To dtItem.Columns.Count - 1

                        ' Column 0 adds a new dtMain row for each item, so item ir lands in row ir
                        ' + 3. Values are copied by column position, so dtMain, as built by
                        ' MRV_EINVOICINGITEMSCOLUMN1, needs at least as many columns, in the same
                        ' order.
                        If jc = 0 Then
                            dtRowMain = dtMain.NewRow
                            dtMain.Rows.Add(dtRowMain)
                        End If
                        dtMain.Rows(ir + 3)(jc) = dtItem.Rows(ir)(jc)
                        ' Column 4 is the product description, a String, so the format touches
                        ' only columns 11 and 12, Unit Price and Gross Amount. For example, 1234.5
                        ' becomes "1234.50" and 0 becomes "0.00", with no thousands separator.
                        If (jc = 4 Or jc = 11 Or jc = 12) And dtItem.Columns(jc).DataType IsNot GetType(String) Then
                            dtMain.Rows(ir + 3)(jc) = Format(Val(dtMain.Rows(ir + 3)(jc).ToString), "########0.00")
                        End If

                    Next
                Next
            End If

            ' The items hold no buyer or invoice value: those come from the bills' e-invoice table.
            dtDoc = gsthsn.Tables("eInvoice Detail").DefaultView.ToTable(True, "Buyer GSTIN *")
            ' ic1 counts the distinct buyer GSTINs in "eInvoice Detail". That table must already
            ' be in gsthsn, because the indexer returns Nothing for a missing name and the call on
            ' it then raises.
            ic1 = dtDoc.Rows.Count
            dtDoc.Dispose()
            dtDoc = New DataTable
            ' ic2 counts the distinct document numbers among the items.
            dtDoc = dtItem.DefaultView.ToTable(True, "Document Number *")
            ic2 = dtDoc.Rows.Count
            dtDoc.Dispose()
            dtDoc = New DataTable
            ' Taking distinct pairs of bill number and invoice value stops a bill with several
            ' rows from being counted more than once. Bills 101 at 1180 and 102 at 590 give
            ' 1770.00.
            dtDoc = gsthsn.Tables("eInvoice Detail").DefaultView.ToTable(True, "Document Number *", "Total Invoice value *")

            tinvamt = Val(dtDoc.Compute("sum([Total Invoice value *])", "").ToString)
            ' Compute on a table with no rows gives DBNull, which Val turns into 0, so an empty
            ' result shows 0.00.
            tamt = Val(dtItem.Compute("sum([Taxable value *])", "").ToString)
            cessv = Val(dtItem.Compute("sum([Cess Amt Adval (Rs)])", "").ToString)

            ' Cells 0 and 2 of row 1 are the ones the grid layout in MRV_EINVOICINGITEMS_MAIN
            ' centres in that row. Cells 4, 11 and 12 fall in its right-aligned columns.
            dtMain.Rows(1)(0) = ic1
            dtMain.Rows(1)(2) = ic2
            dtMain.Rows(1)(4) = Format(tinvamt, "########0.00")
            dtMain.Rows(1)(11) = Format(tamt, "########0.00")
            dtMain.Rows(1)(12) = Format(cessv, "########0.00")

        End If

    End Sub


End Module
