' Checks whether a GST outward-supply report, built from per-account tax columns, agrees with the
' raw line-item totals for sales, credit notes or debit notes. It reads the tax accounts and their
' GST types, joins SUM expressions over columns named after each account into central, state,
' integrated, cess and taxable-base terms, and names them after the tax structures. Those terms go
' into a per-invoice, per-rate query whose Total Value column is summed. A second query sums
' amount less discount plus tax from the detail table over the same period and product filter. The
' function returns True when the report total is at most 50 below that detail total.
Imports System.Data.OleDb
Imports PmsGstValidationDll.Pms.Dll
Imports PmsGstValidationDll.PmsModels
Imports PmsGstValidationDll.PmsModels.GSTR1

Partial Module pmsMdlGSTReports


    ''' <summary>
    ''' Returns False when either query yields no Total Value column or the report total falls short
    ''' by more than 50. frm3 is never read, and FromDate and ToDate are overwritten below. invType
    ''' is matched case-insensitively against SALE, CREDIT, CREDIT NOTE, DEBIT and DEBIT NOTE.
    ''' </summary>
    Private Function MRV_ValidationOfTaxTable(ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OLEDB.OLEDBConnection, Optional ByVal frm3 As Object = Nothing, Optional ByVal invType As String = "Sale") As Boolean
        ' Any runtime error moves on to the next statement, so a failed query or bad conversion
        ' does not throw. The null and column checks near the end decide the outcome instead.
        On Error Resume Next
        Dim xTable = New DataTable
        Dim xTableDetail = New DataTable
        Dim xTableAdditionalInfo = New DataTable
        Dim ledpos, repqty, qty, ih As Integer
        Dim sSql, asSql, prodtot, hsnno, batch, mfgname, doctype, statecode, invno As String
        Dim CAmntField, SAmntField, IAmntField, CSAMNT As String
        Dim afield, grstotal, taxsel, ONAMNT As String
        Dim pname As String
        Dim cgstSel, sgstSel, igstSel, cessSel As String
        Dim pcode, cgstCount, sgstCount As Long
        Dim Cgstsql, Sgstsql, Igstsql, Cesssql As String
        Dim xTableInfo = New DataTable
        Dim xTableTransInfo = New DataTable
        Dim totalvalue As Double = 0
        Dim grossless As Double = 0
        Dim grosscr As Double = 0
        Dim taxablevalue As Double = 0
        Dim igstvalue As Double = 0
        Dim cgstvalue As Double = 0
        Dim sgstvalue As Double = 0
        Dim cessvalue As Double = 0
        Dim drow As DataRow()
        Dim taxplanDt = New DataTable
        Dim taxStructDt = New DataTable
        Dim partyDt = New DataTable
        Dim companyDt = New DataTable
        Dim xdt = New DataTable
        Dim bDt = New DataTable
        ' These four tables are filled once per call from the caller's connection.
        taxplanDt = pmsFillTable("Select * from taxplan", asCon)
        taxStructDt = pmsFillTable("select * from taxplanstructure", asCon)
        partyDt = pmsFillTable("select * from Party", asCon)
        companyDt = pmsFillTable("select * from Company", asCon)
        Dim sWhere As String = ""
        ' The period always comes from the shared P_Dt1/P_Dt2 values, whatever dates were passed
        ' in, so both totals compared at the end cover that same period.
        FromDate = CDate(JK_ModCommonForAll.P_Dt1)
        ToDate = CDate(JK_ModCommonForAll.P_Dt2)
        grossless = 0
        grosscr = 0
        ledpos = 1
        hsnno = ""
        prodtot = ""
        qty = 0
        repqty = 0
        batch = ""
        statecode = ""
        invno = ""
        mfgname = ""
        doctype = ""
        CAmntField = "[CGST]"
        SAmntField = "[SGST]"
        IAmntField = "[IGST]"
        CSAMNT = "[CESS]"
        cgstCount = 0
        sgstCount = 0
        ' Lists the accounts of type 20 with their tax percent and GST type, one row per distinct
        ' combination, ordered by pcode. Accounts with no tax plan or structure keep null percent
        ' or gsttype through the left joins.
        sSql = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode"
        bDt = pmsFillTable(sSql, asCon)
        If bDt.Rows.Count > 0 Then
            ' Both counts must be known before the loop, because the loop uses them to decide
            ' which accounts add their on-amount column to the taxable base.
            drow = bDt.Select("gsttype=2 and percent>0")
            cgstCount = drow.Length
            drow = bDt.Select("gsttype=0 and percent>0")
            sgstCount = drow.Length

            ' Each account row adds terms to up to two expressions: its tax column goes into the
            ' sum for its GST type, and its ON_AMT column may go into afield, the taxable-base
            ' sum.
            For ih = 0 To bDt.Rows.Count - 1 Step 1
                pname = bDt.Rows(ih).Item("pname").ToString
                ' Column names are the pcode, an underscore and the party name with dots turned
                ' into '@' and spaces removed, because Access field names cannot contain a period.
                ' For example, pcode 105 with name "Output CGST 2.5" gives [105_OutputCGST2@5] and
                ' [105_ON_AMT_OutputCGST2@5].
                pname = pname.Replace(".", "@").Replace(" ", "")
                ' A non-numeric pcode becomes 0 through Val.
                pcode = CLng(Val(bDt.Rows(ih).Item("pcode").ToString))
                If IsDBNull(bDt.Rows(ih).Item("gsttype")) = False Then
                    ' Buckets by gsttype: 0 goes to sgstSel (State/UT), 2 to cgstSel (Central), 1 to
                    ' igstSel (Integrated) and 4 to cessSel (Cess). A null SUM is replaced with 0 so
                    ' that one empty column does not make the whole added-up expression null.
                    If bDt.Rows(ih).Item("gsttype") = 0 Then
                        If sgstSel = "" Then
                            sgstSel = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        Else
                            sgstSel = sgstSel + "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        End If
                    End If
                    If bDt.Rows(ih).Item("gsttype") = 2 Then
                        If cgstSel = "" Then
                            cgstSel = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        Else
                            cgstSel = cgstSel + "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        End If
                    End If
                    If bDt.Rows(ih).Item("gsttype") = 1 Then
                        If igstSel = "" Then
                            igstSel = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        Else
                            igstSel = igstSel + "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        End If
                    End If
                    If bDt.Rows(ih).Item("gsttype") = 4 Then
                        If cessSel = "" Then
                            cessSel = "iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        Else
                            cessSel = cessSel + "+iif(SUM([" & pcode & "_" & pname & "]) is null,0,SUM([" & pcode & "_" & pname & "]))"
                        End If
                    End If
                End If
                ' Alias given to the taxable-base sum in the inner query; the outer query sums it
                ' again as grstotal.
                ONAMNT = "[ON AMT(T)]"
                ' afield stays empty until the first row that qualifies for an ON_AMT term, so
                ' this branch starts the expression and the Else branch extends it with '+'.
                If afield = "" Then
                    taxsel = "iif(SUM([" & pcode & "_" & pname & "])is null,0,SUM([" & pcode & "_" & pname & "]))"
                    If IsDBNull(bDt.Rows(ih).Item("gsttype")) = False Then
                        ' The on-amount is taken from central (2) and integrated (1) accounts. A
                        ' state account (0) with a rate is skipped while central accounts with a
                        ' rate exist, so a CGST 9% / SGST 9% pair adds its base through the CGST
                        ' column only. When cgstCount is 0 and sgstCount is at least 1, every
                        ' typed row qualifies here.
                        If (bDt.Rows(ih).Item("gsttype") = 2 Or bDt.Rows(ih).Item("gsttype") = 1 Or (cgstCount = 0 And sgstCount >= 1)) Then
                            afield = "iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                        Else
                            ' A state-type account with percent 0 still adds its base. A cess
                            ' account (4) falls through and adds nothing, unless the condition
                            ' above already took it.
                            If (Val(bDt.Rows(ih).Item("gsttype").ToString) = 0 And Val(bDt.Rows(ih).Item("percent").ToString) = 0) Then
                                afield = "iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                            End If
                        End If
                    Else
                        ' Accounts without a GST type always add their on-amount column.
                        afield = "iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                    End If
                Else
                    taxsel = taxsel + "+iif(SUM([" & pcode & "_" & pname & "])is null,0,SUM([" & pcode & "_" & pname & "]))"
                    If IsDBNull(bDt.Rows(ih).Item("gsttype")) = False Then
                        If (bDt.Rows(ih).Item("gsttype") = 2 Or bDt.Rows(ih).Item("gsttype") = 1 Or (cgstCount = 0 And sgstCount >= 1)) Then
                            afield = afield + "+iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                        Else
                            If (Val(bDt.Rows(ih).Item("gsttype").ToString) = 0 And Val(bDt.Rows(ih).Item("percent").ToString) = 0) Then
                                afield = afield + "+iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                            End If
                        End If
                    Else
                        afield = afield + "+iif(SUM([" & pcode & "_ON_AMT_" & pname & "]) is null,0,SUM([" & pcode & "_ON_AMT_" & pname & "]))"
                    End If

                End If
            Next
            ' StructureName, bracketed and with dots written '@', replaces the default
            ' [CGST]/[SGST]/[IGST]/[CESS] alias for each gsttype. If several structures share a
            ' gsttype, the last row read wins.
            sSql = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
            ' StructureName, bracketed and with dots written '@', replaces the default alias in
            ' the same way as the party names above.
            bDt = pmsFillTable(sSql, asCon)
            If bDt.Rows.Count > 0 Then
                For ih = 0 To bDt.Rows.Count - 1 Step 1
                    If IsDBNull(bDt.Rows(ih).Item("gsttype")) = False Then
                        If bDt.Rows(ih).Item("gsttype") = 0 Then
                            SAmntField = "[" & bDt.Rows(ih).Item("StructureName").ToString().Replace(".", "@") & "]"
                        End If
                        If bDt.Rows(ih).Item("gsttype") = 2 Then
                            CAmntField = "[" & bDt.Rows(ih).Item("StructureName").ToString().Replace(".", "@") & "]"
                        End If
                        If bDt.Rows(ih).Item("gsttype") = 1 Then
                            IAmntField = "[" & bDt.Rows(ih).Item("StructureName").ToString().Replace(".", "@") & "]"
                        End If
                        If bDt.Rows(ih).Item("gsttype") = 4 Then
                            CSAMNT = "[" & bDt.Rows(ih).Item("StructureName").ToString().Replace(".", "@") & "]"
                        End If
                    End If
                Next
            End If

            ' For each GST type, an empty expression becomes a literal 0 column in the inner query
            ' and a literal 0 in the outer sum. Otherwise the joined terms are wrapped and
            ' aliased, and the outer query sums that alias.
            If cgstSel = "" Then
                cgstSel = "0 AS " & CAmntField
                ' Assigning the number 0 to this String gives "0", so the outer Total Value
                ' expression still parses as a sum of five terms.
                Cgstsql = 0
            Else
                cgstSel = "(" & cgstSel & ") AS " & CAmntField
                Cgstsql = "SUM(" & CAmntField & ")"
            End If
            If sgstSel = "" Then
                sgstSel = "0 AS " & SAmntField
                Sgstsql = 0
            Else
                sgstSel = "(" & sgstSel & ") AS " & SAmntField
                Sgstsql = "SUM(" & SAmntField & ")"
            End If
            If igstSel = "" Then
                igstSel = "0 AS " & IAmntField
                Igstsql = 0
            Else
                igstSel = "(" & igstSel & ") AS " & IAmntField
                Igstsql = "SUM(" & IAmntField & ")"
            End If
            If cessSel = "" Then
                cessSel = "0 AS " & CSAMNT
                Cesssql = 0
            Else
                cessSel = "(" & cessSel & ") AS " & CSAMNT
                Cesssql = "SUM(" & CSAMNT & ")"
            End If
            ' Wraps the taxable-base terms so the '+' chain is aliased as one column; grstotal
            ' then sums that alias per output row.
            afield = "(" & afield & ") AS " & ONAMNT
            grstotal = "SUM(" & ONAMNT & ")"
        End If

        asSql = ""
        ' Trimmed and upper-cased, so the default "Sale" and mixed-case inputs match. Any other
        ' value leaves asSql empty.
        invType = UCase(Trim(invType))
        ' The inner query mrsql3 has one row per line item, carrying per-account sums. The outer
        ' query groups by invoice and mrsql4.taxwprcnt, so an invoice whose items fall under two
        ' tax rates gives two report rows.
        If invType = "SALE" Then

            ' Rate is the sum of the GST-type 0/1/2 percentages in the tax plan named by
            ' SALEDETAIL.TAXPER (CGST 9 plus SGST 9 gives 18). The Applicable % is 100 minus
            ' LessPerOnAmt when that is positive (35 gives 65), otherwise blank. Detail lines join
            ' on invoice, product, batch and position, with a null position read as 0 on both
            ' sides. Only lines with positive quantity in product category 0, 1 or null count. The
            ' #MM/dd/yyyy# literals are the Jet date form.
            asSql = "Select bstno as [GSTIN/UIN of Recipient] ,PartyName as [Receiver Name],invno as [Invoice Number],Format(invdate,'dd-MMM-yy') as [Invoice date], gross as [Invoice Value],STATECODE & ' - ' & StateName as [Place Of Supply],'N' as [Reverse Charge],iif(val(FIRST(lponamt))>0,(100-FIRST(lponamt)),'') as [Applicable % of Tax Rate],iif(SEZTYPE=0 or SEZTYPE=4 or SEZTYPE is NULL,'Regular',iif(SEZTYPE=1,'SEZ supplies with payment',iif(SEZTYPE=2,'SEZ supplies without payment',iif(SEZTYPE=3,'Deemed Exp',iif(SEZTYPE=5,'Intra-State supplies attracting IGST','Regular'))))) as [Invoice Type],'' as [E-Commerce GSTIN],mrsql4.taxwprcnt as [Rate], " & grstotal & " + " & Igstsql & " + " & Cgstsql & " + " & Sgstsql & " + " & Cesssql & " AS [Total Value] , " & grstotal & " as [Taxable Value], " & Igstsql & " as [Integrated Tax Amount], " & Cgstsql & " as [Central Tax Amount], " & Sgstsql & " as [State/UT Tax Amount], " & Cesssql & " as [Cess Amount] from( select * from (  Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE, " & " StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " & " product.pname as ProductName, " & " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " & " saledetail.quantity," & afield & "," & cgstSel & "," & sgstSel & "," & igstSel & "," & cessSel & " from (((( sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos)))  left join product on Saledetail.pno1=product.pno1" & " where sale.invdate between #" & Format(FromDate, "MM/dd/yyyy") & "# and #" & Format(ToDate, "MM/dd/yyyy") & "#  " & " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE, " & " StateMaster.StateName, sale.gross,product.pno1, " & " Product.pname ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " & " saledetail.quantity , " & " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet" & ") where  (gstProdCategory=1 or gstProdCategory=0 or gstProdCategory is null ) AND quantity > 0   " & " ) as mrsql3 " & " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from (" & " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt " & " ,party.pname as tx, " & " taxplanstructure.GSTTYPE from ( " & " taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)" & " group by taxname) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by bstno , " & " PartyName,invdate,invno, STATECODE,SEZTYPE, " & " StateName, gross,mrsql4.taxwprcnt,seriesname,csno order by invdate,seriesname,csno,mrsql4.taxwprcnt"

        ElseIf invType = "CREDIT" Or invType = "CREDIT NOTE" Then

            ' Same shape as the sale query, keyed by creditno and creditdate, and linking to the
            ' tax plan through CreditDETAIL.taxtype instead of TAXPER.
            asSql = "Select bstno as [GSTIN/UIN of Recipient] ,PartyName as [Receiver Name],creditno as [Invoice Number],Format(creditdate,'dd-MMM-yy') as [Invoice date], gross as [Invoice Value],STATECODE & ' - ' & StateName as [Place Of Supply],'N' as [Reverse Charge],iif(val(FIRST(lponamt))>0,(100-FIRST(lponamt)),'') as [Applicable % of Tax Rate],iif(SEZTYPE=0 or SEZTYPE=4 or SEZTYPE is NULL,'Regular',iif(SEZTYPE=1,'SEZ supplies with payment',iif(SEZTYPE=2,'SEZ supplies without payment',iif(SEZTYPE=3,'Deemed Exp',iif(SEZTYPE=5,'Intra-State supplies attracting IGST','Regular'))))) as [Invoice Type],'' as [E-Commerce GSTIN],mrsql4.taxwprcnt as [Rate], " & grstotal & " + " & Igstsql & " + " & Cgstsql & " + " & Sgstsql & " + " & Cesssql & " AS [Total Value] , " & grstotal & " as [Taxable Value], " & Igstsql & " as [Integrated Tax Amount], " & Cgstsql & " as [Central Tax Amount], " & Sgstsql & " as [State/UT Tax Amount], " & Cesssql & " as [Cess Amount] from( select * from (  Select distinct 'S' as doctype,Credit.creditno,Credit.seriesname,Credit.csno , Credit.creditdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE, " & " StateMaster.StateName, Credit.gross,product.pno1 as ProductCode, " & " product.pname as ProductName, " & " CreditDETAIL.taxtype ,Credit_taxac.prodpos,Creditdetail.productpos,product.gstProdCategory, Creditdetail.batchno, " & " Creditdetail.quantity," & afield & "," & cgstSel & "," & sgstSel & "," & igstSel & "," & cessSel & " from (((( Credit left join Credit_TaxAc on Credit.creditno=Credit_TaxAc.invno )left join party on Credit.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL ON (Credit_TAXaC.INVNO=CreditDETAIL.creditno AND Credit_TAXaC.PNO1=CreditDETAIL.PNO1 AND Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO and iif(Credit_taxac.prodpos is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos is null,0,Creditdetail.productpos)))  left join product on Creditdetail.pno1=product.pno1" & " where Credit.creditdate between #" & Format(FromDate, "MM/dd/yyyy") & "# and #" & Format(ToDate, "MM/dd/yyyy") & "#  " & " group by Credit.creditno,Credit.seriesname,Credit.csno , Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE, " & " StateMaster.StateName, Credit.gross,product.pno1, " & " Product.pname ,CreditDETAIL.taxtype ,Credit_taxac.prodpos,Creditdetail.productpos,product.gstProdCategory, Creditdetail.batchno, " & " Creditdetail.quantity , " & " Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.prodtax, Creditdetail.discount" & ") where  (gstProdCategory=1 or gstProdCategory=0 or gstProdCategory is null ) AND quantity > 0   " & " ) as mrsql3 " & " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from (" & " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt " & " ,party.pname as tx, " & " taxplanstructure.GSTTYPE from ( " & " taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)" & " group by taxname) as mrsql4 on mrsql3.taxtype=mrsql4.taxname group by bstno , " & " PartyName,creditdate,creditno, STATECODE,SEZTYPE, " & " StateName, gross,mrsql4.taxwprcnt,seriesname,csno order by creditdate,seriesname,csno,mrsql4.taxwprcnt"

        ElseIf invType = "DEBIT" Or invType = "DEBIT NOTE" Then

            ' Debit tables also use creditno and creditdate. Here FIRST(lponamt) is joined with ''
            ' before val, so a null LessPerOnAmt reads as 0 and the Applicable % is blank.
            asSql = "Select bstno as [GSTIN/UIN of Recipient] ,PartyName as [Receiver Name],creditno as [Invoice Number],Format(creditdate,'dd-MMM-yy') as [Invoice date], gross as [Invoice Value],STATECODE & ' - ' & StateName as [Place Of Supply],'N' as [Reverse Charge],iif(val(FIRST(lponamt) & '')>0,(100-val(FIRST(lponamt) & '')),'') as [Applicable % of Tax Rate],iif(SEZTYPE=0 or SEZTYPE=4 or SEZTYPE is NULL,'Regular',iif(SEZTYPE=1,'SEZ supplies with payment',iif(SEZTYPE=2,'SEZ supplies without payment',iif(SEZTYPE=3,'Deemed Exp',iif(SEZTYPE=5,'Intra-State supplies attracting IGST','Regular'))))) as [Invoice Type],'' as [E-Commerce GSTIN],mrsql4.taxwprcnt as [Rate], " & grstotal & " + " & Igstsql & " + " & Cgstsql & " + " & Sgstsql & " + " & Cesssql & " AS [Total Value] , " & grstotal & " as [Taxable Value], " & Igstsql & " as [Integrated Tax Amount], " & Cgstsql & " as [Central Tax Amount], " & Sgstsql & " as [State/UT Tax Amount], " & Cesssql & " as [Cess Amount] from( select * from (  Select distinct 'S' as doctype,Debit.creditno,Debit.seriesname,Debit.csno , Debit.creditdate, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE, " & " StateMaster.StateName, Debit.gross,product.pno1 as ProductCode, " & " product.pname as ProductName, " & " DebitDETAIL.taxtype ,Debit_taxac.prodpos,Debitdetail.productpos,product.gstProdCategory, Debitdetail.batchno, " & " Debitdetail.quantity," & afield & "," & cgstSel & "," & sgstSel & "," & igstSel & "," & cessSel & " from (((( Debit left join Debit_TaxAc on Debit.creditno=Debit_TaxAc.invno )left join party on Debit.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN DebitDETAIL ON (Debit_TAXaC.INVNO=DebitDETAIL.creditno AND Debit_TAXaC.PNO1=DebitDETAIL.PNO1 AND Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO and iif(Debit_taxac.prodpos is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos is null,0,Debitdetail.productpos)))  left join product on Debitdetail.pno1=product.pno1" & " where Debit.creditdate between #" & Format(FromDate, "MM/dd/yyyy") & "# and #" & Format(ToDate, "MM/dd/yyyy") & "#  " & " group by Debit.creditno,Debit.seriesname,Debit.csno , Debit.creditdate, Debit.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE, " & " StateMaster.StateName, Debit.gross,product.pno1, " & " Product.pname ,DebitDETAIL.taxtype ,Debit_taxac.prodpos,Debitdetail.productpos,product.gstProdCategory, Debitdetail.batchno, " & " Debitdetail.quantity , " & " Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount" & ") where  (gstProdCategory=1 or gstProdCategory=0 or gstProdCategory is null ) AND quantity > 0   " & " ) as mrsql3 " & " left join (select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt from (" & " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2),taxplan.percent,0) as txpercnt " & " ,party.pname as tx, " & " taxplanstructure.GSTTYPE from ( " & " taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)" & " group by taxname) as mrsql4 on mrsql3.taxtype=mrsql4.taxname group by bstno , " & " PartyName,creditdate,creditno, STATECODE,SEZTYPE, " & " StateName, gross,mrsql4.taxwprcnt,seriesname,csno order by creditdate,seriesname,csno,mrsql4.taxwprcnt"

        End If

        ' The table is reset before each fill, so no columns from a previous result remain when
        ' Total Value is checked.
        xTableTransInfo.Clear()
        xTableTransInfo.Columns.Clear()
        xTableTransInfo.Dispose()
        xTableTransInfo = New DataTable
        xTableTransInfo = pmsFillTable(asSql, asCon.ConnectionString)
        ' A fill that produced no table ends the check as a failure.
        If xTableTransInfo Is Nothing Then Return False
        ' Without a Total Value column, for example when asSql was empty or the query failed,
        ' there is nothing to compare, so the result is False.
        If xTableTransInfo.Columns.Contains("Total Value") = False Then Return False
        ' Sums Total Value over all report rows. With no rows, Compute gives DBNull, whose string
        ' is empty, and Val turns it into 0.
        grossless = Val(xTableTransInfo.Compute("sum([Total Value])", "").ToString)
        ' The reference total reads the detail table directly, without the tax account tables. It
        ' uses the same date range, product category and positive-quantity filter as the report
        ' query.
        If invType = "CREDIT" Or invType = "CREDIT NOTE" Then
            sSql = "Select sum((Creditdetail.amount-Creditdetail.discount)+Creditdetail.taxamount) as [Total Value] from (Credit left join Creditdetail on Credit.creditno=Creditdetail.creditno)left join product on Creditdetail.pno1=product.pno1 where Credit.creditdate between #" & Format(FromDate, "MM/dd/yyyy") & "# and #" & Format(ToDate, "MM/dd/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null ) AND Creditdetail.quantity > 0"
        ElseIf invType = "DEBIT" Or invType = "DEBIT NOTE" Then
            sSql = "Select sum((Debitdetail.amount-Debitdetail.discount)+Debitdetail.taxamount) as [Total Value] from (Debit left join Debitdetail on Debit.creditno=Debitdetail.creditno)left join product on Debitdetail.pno1=product.pno1 where Debit.creditdate between #" & Format(FromDate, "MM/dd/yyyy") & "# and #" & Format(ToDate, "MM/dd/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null ) AND Debitdetail.quantity > 0"
        Else
            ' The sale branch is also the fallback for any unmatched invType.
            sSql = "Select sum((saledetail.amount-saledetail.discount)+saledetail.tax) as [Total Value] from (sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1 where sale.invdate between #" & Format(FromDate, "MM/dd/yyyy") & "# and #" & Format(ToDate, "MM/dd/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null ) AND saledetail.quantity > 0"
        End If
        xTableTransInfo.Clear()
        xTableTransInfo.Columns.Clear()
        xTableTransInfo.Dispose()
        xTableTransInfo = New DataTable
        xTableTransInfo = pmsFillTable(sSql, asCon)
        If xTableTransInfo Is Nothing Then Return False
        If xTableTransInfo.Columns.Contains("Total Value") = False Then Return False
        ' Same DBNull-to-0 handling as the report total.
        grosscr = Val(xTableTransInfo.Compute("sum([Total Value])", "").ToString)
        ' The report may fall short of the detail total by up to 50 and still pass; any surplus
        ' passes. For a detail total of 10000, a report total of 9960 gives True (9960 >= 9950),
        ' while 9940 gives False.
        If grossless >= grosscr - 50 Then Return True Else Return False

    End Function


End Module
