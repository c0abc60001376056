Imports PmsGstValidationDll.mdlCommon

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Builds the e-invoice detail table for a list of sale invoices. When pflag is set, it also
    ''' copies that table into dtMain under a summary row. It reads the tax accounts (parties with
    ''' accounttype 20, with their plan percent and structure gsttype) and turns each one into
    ''' summed column expressions named pcode_pname and pcode_ON_AMT_pname. It groups these into
    ''' CGST, SGST, IGST, cess, additional cess and taxable-amount totals. Those expressions are
    ''' spliced into a three-level Access query that yields one row per invoice. The result is added
    ''' to the shared DataSet gsthsn as "eInvoice Detail" before dtMain is filled, so gsthsn must
    ''' not already hold a table of that name, or Tables.Add throws.
    ''' </summary>
    Private Sub MRV_EINVOICINGREPORT(dtMain As DataTable, FromDate As Date, ToDate As Date, asCon As OleDbConnection, bill_no As String, dtMn As DataTable, Optional useCusParty As Boolean = True, Optional ExNilAll As Boolean = False, Optional ExNilHsn As Boolean = False, Optional ExAll As Boolean = False, Optional ExHsn As Boolean = False, Optional NilAll As Boolean = False, Optional NilHsn As Boolean = False, Optional NonGstAll As Boolean = False, Optional NonGstHsn As Boolean = False, Optional NonOpt As Boolean = False, Optional pflag As Boolean = False, Optional prjnm As String = "PMS")

        Dim dtexcel As New DataTable
        Dim drexcel As DataRow
        Dim partyStart As Integer, partyType As Integer, partyCount As Integer, invoiceCount As Integer, recipientCount As Integer
        Dim i As Integer
        Dim taxSql As String, eInvSql As String
        Dim PPARTYSTR As String, PSTATESTR As String, PPLACESTR As String, PPARTYCODE As String, PSTATECODE As String, PPLACECODE As String, mEmpty_GSTIN_Invoices As String
        Dim Whr1 As String, Whr2 As String, vtypecondition As String, vtypev As String, casewhentaxIgst As String, casewhentaxigsteinv As String, casewhentaxAssVal As String, casewhentax As String
        Dim cgstCol As String, sgstCol As String, igstCol As String, cessCol As String, adlCessCol As String
        Dim onAmtSel As String, Onamtsql As String, taxSel As String, onAmtCol As String, pname As String
        Dim cgstSel As String, sgstSel As String, igstSel As String, cessSel As String, igstCondition As String, adlCessSel As String
        Dim pcode As Long
        Dim Cgstsql As String, Sgstsql As String, Igstsql As String, Cesssql As String, Cessnonadvaloremsql As String
        Dim ck As New DataTable
        Dim dbInvAmt As Double = 0.0
        Dim dbAssVal As Double = 0.0
        Dim dblTotCessAmt As Double = 0.0
        Dim drr As DataRow()
        Dim dtp As New DataTable
        Dim dtp1 As New DataTable
        Dim dtp2 As New DataTable
        Dim dtp3 As New DataTable

        'tables with the tax plans, tax structures and parties
        dtp = pmsFillTable("Select * from taxplan", asCon)
        dtp1 = pmsFillTable("select * from taxplanstructure", asCon)
        dtp2 = pmsFillTable("select * from Party", asCon)
        'table to get the company's details like name, address, state code, city etc
        Dim dbComp2 As DataTable = pmsFillTable("select Company.name,Company.address1,Company.address2,Company.city,Company.pincode,Company.statecode as STCODE,statemaster.statename from Company left join statemaster on company.statecode=statemaster.statecode", asCon)
        ' The company values are Objects. STCCode is later inserted into the query unquoted, while
        ' the other six become ready-made quoted SQL literals.
        Dim STCCode As Object = 0
        Dim CBnm As Object = ""
        Dim CAddr1 As Object = ""
        Dim CAddr2 As Object = ""
        Dim CCity As Object = ""
        Dim CPcode As Object = ""
        Dim CStateName As Object = ""

        ' Only the first Company row is read. An empty Company table makes Rows(0) throw before
        ' any query is built.
        STCCode = dbComp2.Rows(0).Item("STCODE")
        ' Each text becomes an Access string literal. Appending "" turns DBNull into an empty
        ' string, and embedded single quotes are doubled, so A'B becomes 'A''B'.
        CBnm = "'" & Replace(dbComp2.Rows(0).Item("name") & "", "'", "''") & "'"
        CAddr1 = "'" & Replace(dbComp2.Rows(0).Item("address1") & "", "'", "''") & "'"
        CAddr2 = "'" & Replace(dbComp2.Rows(0).Item("address2") & "", "'", "''") & "'"
        CCity = "'" & Replace(dbComp2.Rows(0).Item("city") & "", "'", "''") & "'"
        CPcode = "'" & Replace(dbComp2.Rows(0).Item("pincode") & "", "'", "''") & "'"
        CStateName = "'" & Replace(dbComp2.Rows(0).Item("StateName") & "", "'", "''") & "'"

        'setting from and to date value in local variable
        FromDate = P_Dt1
        ' The dates passed in are replaced by P_Dt1 and P_Dt2, so the invdate range in the query
        ' always comes from those two values.
        ToDate = P_Dt2

        partyStart = 1
        PPARTYSTR = ""
        PSTATESTR = ""

        partyCount = 0
        partyType = 0

        PPLACESTR = ""
        PPARTYCODE = ""
        PSTATECODE = ""
        PPLACECODE = ""
        mEmpty_GSTIN_Invoices = ""

        ' prjnm is upper-cased here, so "pms", "tms" and "hms" match in any letter case.
        If useCusParty Then
            If UCase(prjnm) = "PMS" Or UCase(prjnm) = "TMS" Then
                partyStart = 1
            ElseIf UCase(prjnm) = "HMS" Then
                partyType = 7
            End If
        End If

        Whr1 = "" : Whr2 = "" : vtypecondition = "" : vtypev = "" : casewhentaxIgst = "" : casewhentaxigsteinv = "" : casewhentaxAssVal = "" : casewhentax = ""

        ' Later flags override earlier ones. With ExNilAll and NonGstAll both true, Whr1 ends as "
        ' or product.gstProdCategory=4 ". Any Hsn flag or NonOpt set after an All flag clears all
        ' eight strings.
        If ExNilAll = True Then Whr1 = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        If ExNilHsn = True Then
            Whr1 = "" : Whr2 = "" : vtypecondition = "" : vtypev = "" : casewhentaxIgst = "" : casewhentaxigsteinv = "" : casewhentaxAssVal = "" : casewhentax = ""
        End If
        If ExAll = True Then Whr1 = " or product.gstProdCategory=3 "

        If ExHsn = True Then
            Whr1 = "" : Whr2 = "" : vtypecondition = "" : vtypev = "" : casewhentaxIgst = "" : casewhentaxigsteinv = "" : casewhentaxAssVal = "" : casewhentax = ""
        End If
        If NilAll = True Then Whr1 = " or product.gstProdCategory=2 "

        If NilHsn = True Then
            Whr1 = "" : Whr2 = "" : vtypecondition = "" : vtypev = "" : casewhentaxIgst = "" : casewhentaxigsteinv = "" : casewhentaxAssVal = "" : casewhentax = ""
        End If
        If NonGstAll = True Then Whr1 = " or product.gstProdCategory=4 "
        If NonGstHsn = True Then
            Whr1 = "" : Whr2 = "" : vtypecondition = "" : vtypev = "" : casewhentaxIgst = "" : casewhentaxigsteinv = "" : casewhentaxAssVal = "" : casewhentax = ""
        End If
        If NonOpt = True Then ' optional for empty as par requirement
            Whr1 = "" : Whr2 = "" : vtypecondition = "" : vtypev = "" : casewhentaxIgst = "" : casewhentaxigsteinv = "" : casewhentaxAssVal = "" : casewhentax = ""
        End If

        ' This test is exact and case-sensitive, so only prjnm "PMS" builds eInvSql.
        If prjnm = "PMS" Then
            ' These are the default output column names. They are kept for any gsttype that has no
            ' row in taxplanstructure.
            cgstCol = "[CGST]"
            sgstCol = "[SGST]"
            igstCol = "[IGST]"
            cessCol = "[CESS]"
            adlCessCol = "[ADL CESS]"

            'below is the query to know number of accounts for which GST percent is greater than 0, used to decide the amount condition
            Dim cgstCount As Long = 0
            Dim sgstCount As Long = 0
            ' The left joins keep accounts without a plan or structure, so percent and gsttype can
            ' be null. DISTINCT gives one row per account, percent and structure combination.
            taxSql = "select pname,pcode,percent,gsttype from(" &
                 "select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20)" & " order by pcode"

            dtp3 = pmsFillTable(taxSql, asCon)
            If dtp3.Rows.Count > 0 Then
                ' DataTable.Select skips rows whose percent or gsttype is null, so only accounts
                ' with a known type and a rate above zero are counted.
                drr = dtp3.Select("gsttype=2 and percent>0")
                cgstCount = drr.Length
                drr = dtp3.Select("gsttype=0 and percent>0")
                sgstCount = drr.Length

                'Preparing the string for tax amount condition i.e. iif(,,) in query
                For i = 0 To dtp3.Rows.Count - 1
                    ' Dots become @ and spaces are removed to form the tax column name. Account
                    ' 101 named "C.G.S.T 9" is read as [101_C@G@S@T9], and its taxable base as
                    ' [101_ON_AMT_C@G@S@T9].
                    pname = dtp3.Rows(i).Item(0).ToString
                    pname = pname.Replace(".", "@").Replace(" ", "")
                    pcode = CLng(Val(dtp3.Rows(i).Item(1).ToString))
                    ' An account with null gsttype joins no per-type total, but it still adds its
                    ' taxable amount below.
                    If IsDBNull(dtp3.Rows(i).Item("gsttype")) = False Then
                        'SGST
                        If dtp3.Rows(i).Item("gsttype") = 0 Then
                            ' sgstSel and the other selectors start as Nothing, which VB's =
                            ' treats as equal to "", so the first account takes this branch. Each
                            ' term wraps SUM in iif(... is null,0,...) so that a missing sum
                            ' counts as 0. Two SGST accounts give "iif(..101..)+iif(..102..)".
                            If sgstSel = "" Then
                                sgstSel = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            Else
                                sgstSel = sgstSel & "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            End If
                        End If
                        'CGST
                        If dtp3.Rows(i).Item("gsttype") = 2 Then
                            If cgstSel = "" Then
                                cgstSel = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            Else
                                cgstSel = cgstSel & "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            End If
                        End If
                        'IGST
                        If dtp3.Rows(i).Item("gsttype") = 1 Then
                            If igstSel = "" Then
                                igstSel = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            Else
                                igstSel = igstSel & "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            End If
                            ' The condition is an OR of "IGST sum > 0" tests, one per IGST
                            ' account. The query marks [Igst On Intra] as Yes only for a buyer in
                            ' the company's state (STCCode) whose line has such a positive IGST
                            ' sum.
                            If igstCondition = "" Then
                                igstCondition = "val(iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "])))>0"
                            Else
                                igstCondition = igstCondition & " or val(iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "])))>0"
                            End If
                        End If
                        'Cess
                        If dtp3.Rows(i).Item("gsttype") = 4 Then
                            If cessSel = "" Then
                                cessSel = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            Else
                                cessSel = cessSel & "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            End If
                        End If
                        'Additional cess
                        If dtp3.Rows(i).Item("gsttype") = 3 Then
                            If adlCessSel = "" Then
                                adlCessSel = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            Else
                                adlCessSel = adlCessSel & "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                            End If
                        End If
                    End If

                    ' The taxable-amount rule follows. A pcode_ON_AMT_ column is summed for CGST
                    ' (2) and IGST (1) accounts, for accounts with null gsttype, and for SGST (0)
                    ' accounts with percent 0. Every account's column is summed when no positive
                    ' CGST account exists but a positive SGST one does. With CGST 101 at 9% and
                    ' SGST 102 at 9%, only 101's base is summed, because cgstCount is 1.
                    onAmtCol = "[ON AMT(T)]"
                    'condition checking for amount to be used in query
                    If onAmtSel = "" Then
                        taxSel = "iif(SUM([" & pcode & "_" & pname & "])is null,0,SUM([" & pcode & "_" & pname & "]))"
                        If IsDBNull(dtp3.Rows(i).Item("gsttype")) = False Then
                            If dtp3.Rows(i).Item("gsttype") = 2 Or dtp3.Rows(i).Item("gsttype") = 1 Or (cgstCount = 0 And sgstCount >= 1) Then
                                'query for amount
                                onAmtSel = "iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                            Else
                                If Val(dtp3.Rows(i).Item("gsttype").ToString) = 0 And Val(dtp3.Rows(i).Item("percent").ToString) = 0 Then
                                    'query for amount
                                    onAmtSel = "iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                                End If
                            End If
                        Else
                            'query for amount
                            onAmtSel = "iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                        End If
                    Else
                        taxSel = taxSel & "+iif(SUM([" & pcode & "_" & pname & "])is null,0,SUM([" & pcode & "_" & pname & "]))"
                        If IsDBNull(dtp3.Rows(i).Item("gsttype")) = False Then
                            If dtp3.Rows(i).Item("gsttype") = 2 Or dtp3.Rows(i).Item("gsttype") = 1 Or (cgstCount = 0 And sgstCount >= 1) Then
                                onAmtSel = onAmtSel & "+iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                            Else
                                If Val(dtp3.Rows(i).Item("gsttype").ToString) = 0 And Val(dtp3.Rows(i).Item("percent").ToString) = 0 Then
                                    onAmtSel = onAmtSel & "+iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                                End If
                            End If
                        Else
                            onAmtSel = onAmtSel & "+iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                        End If
                    End If
                Next

                ' The structure names replace the default output column names, with dots changed
                ' to @. If several structures share a gsttype, the last row read sets the name.
                taxSql = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
                dtp3 = pmsFillTable(taxSql, asCon)
                If dtp3.Rows.Count > 0 Then
                    For i = 0 To dtp3.Rows.Count - 1
                        If IsDBNull(dtp3.Rows(i).Item("gsttype")) = False Then
                            If dtp3.Rows(i).Item("gsttype") = 0 Then
                                sgstCol = "[" & dtp3.Rows(i).Item("StructureName").ToString.Replace(".", "@") & "]"
                            End If
                            If dtp3.Rows(i).Item("gsttype") = 2 Then
                                cgstCol = "[" & dtp3.Rows(i).Item("StructureName").ToString.Replace(".", "@") & "]"
                            End If
                            If dtp3.Rows(i).Item("gsttype") = 1 Then
                                igstCol = "[" & dtp3.Rows(i).Item("StructureName").ToString.Replace(".", "@") & "]"
                            End If
                            If dtp3.Rows(i).Item("gsttype") = 4 Then
                                cessCol = "[" & dtp3.Rows(i).Item("StructureName").ToString.Replace(".", "@") & "]"
                            End If
                            If dtp3.Rows(i).Item("gsttype") = 3 Then
                                adlCessCol = "[" & dtp3.Rows(i).Item("StructureName").ToString.Replace(".", "@") & "]"
                            End If
                        End If
                    Next
                End If

                ' A tax type with no account becomes a literal "0 AS [name]" column, and its
                ' outer-level sum becomes the text "0". Otherwise the terms are bracketed and
                ' aliased, for example "(iif(..)+iif(..)) AS [CGST]", and the next level re-sums
                ' that alias with SUM([CGST]).
                If cgstSel = "" Then
                    cgstSel = "0 AS " & cgstCol
                    Cgstsql = 0
                Else
                    cgstSel = "(" & cgstSel & ") AS " & cgstCol
                    Cgstsql = "SUM(" & cgstCol & ")"
                End If

                If sgstSel = "" Then
                    sgstSel = "0 AS " & sgstCol
                    Sgstsql = 0
                Else
                    sgstSel = "(" & sgstSel & ") AS " & sgstCol
                    Sgstsql = "SUM(" & sgstCol & ")"
                End If

                If igstSel = "" Then
                    igstSel = "0 AS " & igstCol
                    Igstsql = 0
                Else
                    igstSel = "(" & igstSel & ") AS " & igstCol
                    Igstsql = "SUM(" & igstCol & ")"
                End If

                If cessSel = "" Then
                    cessSel = "0 AS " & cessCol
                    Cesssql = 0
                Else
                    cessSel = "(" & cessSel & ") AS " & cessCol
                    Cesssql = "SUM(" & cessCol & ")"
                End If

                If adlCessSel = "" Then
                    adlCessSel = "0 AS " & adlCessCol
                    Cessnonadvaloremsql = 0
                Else
                    adlCessSel = "(" & adlCessSel & ") AS " & adlCessCol
                    Cessnonadvaloremsql = "SUM(" & adlCessCol & ")"
                End If

                ' The taxable-amount terms are always aliased as [ON AMT(T)] and re-summed at the
                ' next level, and no empty-case substitute is applied.
                onAmtSel = "(" & onAmtSel & ") AS " & onAmtCol
                Onamtsql = "SUM(" & onAmtCol & ")"
                'with no IGST account, IGST on intra-state supply is never used
                If igstCondition = "" Then igstCondition = "1=0"
            End If

            ' mrsql3 returns one row per sale line (invoice, product, batch, position) with
            ' per-type tax sums, buyer, dispatch, shipping and transport fields. It joins
            ' Sale_TaxAc to SALEDETAIL on invoice, product, batch and position, treating a null
            ' position as 0. mrsql4 totals plan percents per tax name, gsttype and afterbefore,
            ' using TAXINQTY for gsttype 3. It is joined on the line's TAXPER, so one line yields
            ' a row per gsttype. The outer level sums those rows into one row per invoice.
            eInvSql = ""
            ' Rows need a non-empty buyer GSTIN, an invdate within the #MM/dd/yyyy# range, a
            ' positive quantity and an invno in bill_no, which is inserted as written and must be
            ' a valid comma-separated IN list. Each gsttype row fills one amount column, and
            ' taxable value comes only from SGST and IGST rows. Shipping fields fall back to the
            ' party address when SUPDELIVERYISSAME is 1, or when it is null or 0 and all delivery
            ' fields are empty. Discount is used only when afterbefore is 2.
            eInvSql = "Select [Supply Type code *],[Reverse Charge],[e-Comm GSTIN],[Igst On Intra], [Document Type *],[Invoice Number] as [Document Number *],Format([Invoice date],'dd/MM/yyyy') as [Document Date (DD/MM/YYYY) *],[Buyer GSTIN *] ,[Buyer Legal Name *],'' as [Buyer Trade Name ],[Buyer POS *],[Buyer Addr1 *],[Buyer Addr2],[Buyer Location *],[Buyer Pin Code],[Buyer State *],[Buyer Phone Number],[Buyer Email Id],[Dispatch Name],[Dispatch Addr1],[Dispatch Addr2],[Dispatch Location], [Dispatch Pin Code],[Dispatch State],[Shipping GSTIN],[Shipping Legal Name],[Shipping Trade Name],[Shipping Addr1],[Shipping Addr2],[Shipping Location],[Shipping Pin Code],[Shipping State],SUM([Taxable Value5]) AS [Total Taxable value *],SUM([State/UT Tax5]) AS [Sgst Amt],SUM([Central Tax5]) AS [Cgst Amt],SUM([Integrated Tax5]) AS [Igst Amt],(SUM([Cess Amount5])+sum([Cess Non Adval Amount5])) AS [Cess Amt], SUM([State Cess Amt5]) AS [State Cess Amt],[Discount],[Other charges],[Round off], [Total Invoice value *],'' as [Shipping Bill No],'' as [Shipping Bill Dt],'' as [Port],'No' as [Supplier Refund],'' as [Foreign Currency],'' as [Country Code],0 as [Export Duty Amount],[Trans ID],[Trans Name],[Trans Mode],[Distance],[Trans Doc No],[Trans Doc Date],[Vehicle No],[Vehicle Type],seriesname,csno , invdate from( Select [Supply Type code *],[Reverse Charge],[e-Comm GSTIN],[Igst On Intra], [Document Type *],[Buyer POS *],[Buyer Addr1 *],[Buyer Addr2],[Buyer Location *],[Buyer Pin Code],[Buyer Email Id],[Buyer Phone Number],[Buyer State *],[Dispatch Name],[Dispatch Addr1],[Dispatch Addr2],[Dispatch Location], [Dispatch Pin Code],[Dispatch State],[Shipping GSTIN],[Shipping Legal Name],[Shipping Trade Name],[Shipping Addr1],[Shipping Addr2],[Shipping Location],[Shipping Pin Code],[Shipping State],iif(afterbefore=2,sale.prodwisediscount,0) as[Discount],[Other charges],[Round off],bstno as [Buyer GSTIN *] ,PartyName as [Buyer Legal Name *],invno as [Invoice Number],Format(invdate,'dd/MM/yyyy') as [Invoice date], gross as [Total Invoice value *],STATECODE & ' - ' & StateName as [Place Of Supply],iif(mrsql4.GSTTYPE=0,2,mrsql4.GSTTYPE) as [Ratetype],mrsql4.taxwprcnt as [Rate5], iif(mrsql4.GSTTYPE=0 or mrsql4.GSTTYPE=1," & Onamtsql & ",0) as [Taxable Value5],iif(mrsql4.GSTTYPE=1," & Igstsql & ",0) as [Integrated Tax5], iif(mrsql4.GSTTYPE=2," & Cgstsql & ",0) as [Central Tax5], iif(mrsql4.GSTTYPE=0," & Sgstsql & ",0) as [State/UT Tax5], iif(mrsql4.GSTTYPE=4," & Cesssql & ",0) as [Cess Amount5],iif(mrsql4.GSTTYPE=3," & Cessnonadvaloremsql & ",0) AS [Cess Non Adval Amount5], 0 as [State Cess Amt5],[Trans ID],[Trans Name],[Trans Mode],[Distance],[Trans Doc No],[Trans Doc Date],[Vehicle No],[Vehicle Type],seriesname,csno , invdate from(  Select distinct 'B2B' AS [Supply Type code *],'No' AS [Reverse Charge],'' AS [e-Comm GSTIN],iif((Party.STATECODE = '" & STCCode & "') AND (" & igstCondition & "),'Yes','No') as [Igst On Intra],  " &
                " 'Tax Invoice' as [Document Type *],iif(sale.STATECODESUPPLY is null or sale.STATECODESUPPLY ='',StateMaster.StateName,state2.StateName) as [Buyer POS *],party.address1 as [Buyer Addr1 *],party.address2 as [Buyer Addr2],party.city as [Buyer Location *],party.pincode as [Buyer Pin Code],party.email as [Buyer Email Id],party.phone1 as [Buyer Phone Number],StateMaster.StateName as [Buyer State *]," & CBnm & " as [Dispatch Name]," & CAddr1 & " as [Dispatch Addr1]," & CAddr2 & " as [Dispatch Addr2]," & CCity & " as [Dispatch Location]," & CPcode & " as [Dispatch Pin Code]," & CStateName & " as [Dispatch State], " &
                " party.bstno as [Shipping GSTIN],party.pname as [Shipping Legal Name],'' as [Shipping Trade Name], " &
                " IIf(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.address1,sale.ADDRESSOFDELIVERY) as [Shipping Addr1], " &
                " iif(sale.SUPDELIVERYISSAME = 1 Or ((sale.SUPDELIVERYISSAME Is NULL Or sale.SUPDELIVERYISSAME=0) And ((sale.ADDRESSOFDELIVERY Is NULL Or sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.address2,'') as [Shipping Addr2], " &
                " iif(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.City,sale.PLACEOFDELIVERY) as [Shipping Location], " &
                " iif(sale.SUPDELIVERYISSAME = 1 Or ((sale.SUPDELIVERYISSAME Is NULL Or sale.SUPDELIVERYISSAME=0) And ((sale.ADDRESSOFDELIVERY Is NULL Or sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.pincode,SALE.Deliverypincode) as [Shipping Pin Code],  " &
                " iif(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),StateMaster.StateName,state1.StateName) as [Shipping State], " &
                " sale.prodwisediscount,(sale.frieght+sale.Otheradj) as [Other charges],sale.roundedoff as [Round off],'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,SALEDETAIL.TAXPER , " &
                " sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno,saledetail.quantity," & onAmtSel & "," & cgstSel & "," & sgstSel & "," & igstSel & "," & cessSel & "," & adlCessSel & ",TransportMaster.transId AS [Trans ID],sale.transport as [Trans Name],IIF(sale.TransModeNo=1,'Road',IIF(sale.TransModeNo=2,'Rail',IIF(sale.TransModeNo=3,'Air',IIF(sale.TransModeNo=4,'Ship','')))) AS [Trans Mode],sale.PartyDistanceInKM as [Distance],sale.lrno as [Trans Doc No],sale.lrdate as [Trans Doc Date],sale.VehicleNo as [Vehicle No],iif(sale.lrno is null or sale.lrno='','','Regular') as [Vehicle Type] from (((((((" &
                " sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                " left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos))) " &
                " left join product on Saledetail.pno1=product.pno1)LEFT JOIN TransportMaster on ltrim(rtrim(sale.Transport))=ltrim(rtrim(TransportMaster.Transportname)))LEFT JOIN statemaster as state1 on sale.DELIVERYSTATE=state1.statecode)LEFT JOIN statemaster as state2 on sale.STATECODESUPPLY=state2.statecode where party.bstno <>'' and sale.invdate between #" & Format(FromDate, "MM/dd/yyyy") & "# and #" & Format(ToDate, "MM/dd/yyyy") & "# and saledetail.quantity > 0  and sale.invno in (" & bill_no & ") " &
                " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, sale.gross,product.pno1, " &
                " Product.pname ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " &
                " saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,sale.PLACEOFSUPPLY,party.PLACEOFSUPPLY,party.address1,party.address2,party.city,party.pincode,party.email,party.phone1,sale.prodwisediscount,sale.frieght,sale.Otheradj,sale.roundedoff,TransportMaster.transId,sale.transport,sale.TransModeNo,sale.PartyDistanceInKM ,sale.lrno ,sale.lrdate,sale.VehicleNo,sale.SUPDELIVERYISSAME,sale.ADDRESSOFDELIVERY,sale.PLACEOFDELIVERY,state1.StateName,state2.StateName,sale.STATECODESUPPLY,sale.DELIVERYSTATE,sale.Deliverypincode ) as mrsql3 " &
                " left join (select taxname,afterbefore,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt,GSTTYPE from ( " &
                " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2 or taxplanstructure.GSTTYPE=4),taxplan.percent,iif(taxplanstructure.GSTTYPE=3,taxplan.TAXINQTY,taxplan.percent)) as txpercnt  ,party.pname as tx, " &
                " taxplanstructure.GSTTYPE,taxplan.afterbefore from ( taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " &
                " group by taxname,GSTTYPE,afterbefore) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by [Supply Type code *],[Reverse Charge],[e-Comm GSTIN],[Igst On Intra], [Document Type *],[Buyer POS *],[Buyer Addr1 *],[Buyer Addr2],[Buyer Location *],[Buyer Pin Code],[Buyer Email Id],[Buyer Phone Number],[Buyer State *],[Dispatch Name],[Dispatch Addr1],[Dispatch Addr2],[Dispatch Location], " &
                "[Dispatch Pin Code],[Dispatch State],[Shipping GSTIN],[Shipping Legal Name],[Shipping Trade Name],[Shipping Addr1],[Shipping Addr2],[Shipping Location],[Shipping Pin Code],[Shipping State],afterbefore,sale.prodwisediscount,[Other charges],[Round off],bstno ,  PartyName,invdate,invno, STATECODE,SEZTYPE,  StateName, gross,mrsql4.taxwprcnt,mrsql4.GSTTYPE,seriesname,csno,[Trans ID],[Trans Name],[Trans Mode],[Distance],[Trans Doc No],[Trans Doc Date],[Vehicle No],[Vehicle Type] order by invdate,seriesname,csno,mrsql4.taxwprcnt) " &
                "GROUP BY [Supply Type code *],[Reverse Charge],[e-Comm GSTIN],[Igst On Intra], [Document Type *],[Buyer POS *],[Buyer Addr1 *],[Buyer Addr2],[Buyer Location *],[Buyer Pin Code],[Buyer Email Id],[Buyer Phone Number],[Buyer State *],[Dispatch Name],[Dispatch Addr1],[Dispatch Addr2],[Dispatch Location], " &
                "[Dispatch Pin Code],[Dispatch State],[Shipping GSTIN],[Shipping Legal Name],[Shipping Trade Name],[Shipping Addr1],[Shipping Addr2],[Shipping Location],[Shipping Pin Code],[Shipping State],[Discount],[Other charges],[Round off],[Buyer GSTIN *] ,[Buyer Legal Name *],[Invoice Number],[Invoice date], [Total Invoice value *],seriesname,csno ,invdate,[Trans ID],[Trans Name],[Trans Mode],[Distance],[Trans Doc No],[Trans Doc Date],[Vehicle No],[Vehicle Type] order by invdate,seriesname,csno "
        End If

        'fill data to the e-invoice table
        dtexcel.Clear()
        dtexcel.Columns.Clear()
        dtexcel.Dispose()
        dtexcel = New DataTable
        ' The table returned by pmsFillTable replaces the fresh one, so column order follows the
        ' outer SELECT list.
        dtexcel = pmsFillTable(eInvSql, asCon)

        'remove seriesname, csno and invdate which are used only for ordering
        dtexcel.Columns.RemoveAt(dtexcel.Columns.Count - 1)
        dtexcel.Columns.RemoveAt(dtexcel.Columns.Count - 1)
        dtexcel.Columns.RemoveAt(dtexcel.Columns.Count - 1)

        ' DBNull in String columns becomes "" and in Double columns becomes 0, so exported cells
        ' are blank or zero. Columns of other types, such as dates, keep DBNull.
        For Each dr As DataRow In dtexcel.Rows
            For Each dc As DataColumn In dtexcel.Columns
                If dc.DataType Is GetType(String) AndAlso IsDBNull(dr(dc)) Then
                    dr(dc) = String.Empty
                ElseIf dc.DataType Is GetType(Double) AndAlso IsDBNull(dr(dc)) Then
                    dr(dc) = 0
                End If
            Next
        Next

        ' This name is the key used to fetch the table back from gsthsn below.
        dtexcel.TableName = "eInvoice Detail"
        'add the table into DataSet gsthsn
        gsthsn.Tables.Add(dtexcel)

        ' The rows are copied by position. dtMain must be empty on entry and have at least as many
        ' columns as the detail table, so that detail row n lands at dtMain row n+3.
        If pflag = True Then
            'rows 0 to 2 come before the data, which starts at row 3
            For ctr1 As Integer = 0 To 2
                ' Rows 0 to 2 are blank placeholders. Only row 1 is filled later, with the summary
                ' totals.
                drexcel = dtMain.NewRow
                dtMain.Rows.Add(drexcel)
            Next

            dtexcel.Dispose()
            dtexcel = New DataTable
            If gsthsn.Tables.Contains("eInvoice Detail") = True Then
                dtexcel = gsthsn.Tables("eInvoice Detail")
                For ctr2 As Integer = 0 To dtexcel.Rows.Count - 1
                    For ctr3 As Integer = 0 To dtexcel.Columns.Count - 1
                        ' A new dtMain row is added at the first column of each detail row. Row 0
                        ' of the detail therefore goes to dtMain row 3, row 1 to row 4, and so on.
                        If ctr3 = 0 Then
                            drexcel = dtMain.NewRow
                            dtMain.Rows.Add(drexcel)
                        End If
                        dtMain.Rows(ctr2 + 3).Item(ctr3) = dtexcel.Rows(ctr2).Item(ctr3)

                        ' In positions 4, 11 and 12, a value that is not a String is rewritten as
                        ' text with two decimals, so 1234.5 becomes "1234.50" and 0.456 becomes
                        ' "0.46".
                        If (ctr3 = 4 Or ctr3 = 11 Or ctr3 = 12) And dtexcel.Columns(ctr3).DataType IsNot GetType(String) Then
                            dtMain.Rows(ctr2 + 3).Item(ctr3) = Format(Val(dtMain.Rows(ctr2 + 3).Item(ctr3).ToString), "########0.00")
                        End If
                    Next
                Next
            End If
            'dtexcel Group by used for count of distinct rows
            ck = dtexcel.DefaultView.ToTable(True, "Buyer GSTIN *")
            ' ToTable(True, ...) keeps only distinct values, so a buyer with three invoices counts
            ' once.
            recipientCount = ck.Rows.Count
            ck.Dispose()
            ck = New DataTable

            ' Each distinct document number counts once, even if it appears on more than one row.
            ck = dtexcel.DefaultView.ToTable(True, "Document Number *")
            invoiceCount = ck.Rows.Count
            ck.Dispose()
            ck = New DataTable

            ' Invoice values are summed over distinct number and value pairs, so each invoice's
            ' value is added once however many rows carry it. Sum over no rows returns DBNull,
            ' whose text is "", and Val("") gives 0.
            ck = dtexcel.DefaultView.ToTable(True, "Document Number *", "Total Invoice value *")
            dbInvAmt = Val(ck.Compute("sum([Total Invoice value *])", "").ToString)
            ' Taxable value and cess are summed over every detail row, unlike the invoice total.
            dbAssVal = Val(dtexcel.Compute("sum([Total Taxable value *])", "").ToString)
            dblTotCessAmt = Val(dtexcel.Compute("sum([Cess Amt])", "").ToString)

            ' The summary goes into row 1 at positions 0, 2, 4, 11 and 12. For example, 3 buyers
            ' and 5 invoices worth 10500 give 3, 5 and "10500.00".
            dtMain.Rows(1).Item(0) = recipientCount
            dtMain.Rows(1).Item(2) = invoiceCount
            dtMain.Rows(1).Item(4) = Format(dbInvAmt, "########0.00")
            dtMain.Rows(1).Item(11) = Format(dbAssVal, "########0.00")
            dtMain.Rows(1).Item(12) = Format(dblTotCessAmt, "########0.00")
        End If

    End Sub

End Module
