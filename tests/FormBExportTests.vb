''' <summary>Form B export to Excel (the Excel stand-in), after the e-invoice check where a sheet needs it.</summary>
Public Class FormBExportTests
    ' Bill 105: two lines of product 1 (1 box of batch B1 and 2 of a new batch B3 at 100, GST18); bill 106: as 101 but with
    ' frieght 10 and Otheradj -25, so its other charges are -15. The unit BOX becomes DOZEN.
    Private Const MoreBills As String =
        "INSERT INTO sale (invno, invdate, seriesname, csno, pcode, gross, prodwisediscount, frieght, Otheradj, roundedoff, PLACEOFSUPPLY, SUPDELIVERYISSAME) VALUES " &
        "('105', '2020-10-20', 'A', '5', 201, 354, 0, 0, 0, 0, '27', 1), ('106', '2020-10-21', 'A', '6', 201, 1165, 0, 10, -25, 0, '27', 1);" &
        "INSERT INTO saledetail VALUES ('105', 1, 'B1', 1, 'GST18', 1, 0, 0, 100, 100, 0, 0, 0, 18, 118), ('105', 1, 'B3', 2, 'GST18', 2, 0, 0, 100, 200, 0, 0, 0, 36, 236)," &
        "('106', 1, 'B1', 1, 'GST18', 10, 0, 0, 100, 1000, 0, 0, 0, 180, 1180);" &
        "INSERT INTO Sale_TaxAc VALUES ('105', 1, 'B1', 1, 9, 100, 9, 100, 0, 0), ('105', 1, 'B3', 2, 18, 200, 18, 200, 0, 0), ('106', 1, 'B1', 1, 90, 1000, 90, 1000, 0, 0);" &
        "INSERT INTO stock VALUES (1, 'B3', '2023-01-31'); UPDATE [unit] SET unitname = 'DOZEN';"

    ''' <summary>Runs the e-invoice check of the bills as the host does; it must come out "Ok".</summary>
    Private Shared Sub CheckBills(bills As String)
        ' The seed MoreBills goes in with every check, so bills 105 and 106 exist whichever bills
        ' are named. The returned object is disposed at once; only the clsMainM.returnData it
        ' leaves is asserted.
        PmsDatabaseTests.Check(bills, extraSql:=MoreBills).Dispose()
        Assert.Equal("Ok", clsMainM.returnData)
    End Sub

    ''' <summary>The questions' answers: 1 (reverse charges) and 7, 8 (free quantity, batch details) "Yes".</summary>
    Private Shared Function Answers() As DataTable
        ' Both columns are Object, and SLNO runs 1 to 10. Rows 1, 7 and 8 get "Yes" and the rest
        ' "No", so combobox1, 2, 7, 8 and 10 read Yes, No, Yes, Yes, No below.
        Dim table As New DataTable
        table.Columns.Add("SLNO", GetType(Object))
        table.Columns.Add("VALUE", GetType(Object))
        For i As Integer = 1 To 10
            table.Rows.Add(i, If(i = 1 OrElse i = 7 OrElse i = 8, "Yes", "No"))
        Next
        Return table
    End Function

    <Fact>
    Public Sub EInvoiceExport_OfCleanBills_FillsProfileEInvoiceAndItemsAndSavesTheWorkbook()
        CheckBills("'101','105'")
        Dim company As DataTable = pmsFillTable("select Company.name,Company.address1,Company.address2,Company.city,Company.pincode," &
            "Company.statecode as STCODE,statemaster.statename,Company.Phone1,Company.Email,Company.bstno from Company left join statemaster on company.statecode=statemaster.statecode")
        ' The three calls share one Excel object, so each fills its own sheet of the same
        ' workbook.
        Dim excel As Object = CreateObject("Excel.Application")
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsm")
        mdlCommon.MRV_FormBEInvoiceSystemMultiSheet(Nothing, "Profile", mExcel:=excel, sheet:=1, oldnew:=False, dtMn:=Answers(), dtComp:=company)
        mdlCommon.MRV_FormBEInvoiceSystemMultiSheet(Nothing, "eInvoice", mExcel:=excel, sheet:=2, oldnew:=False, dtMn:=Answers())
        ' Only this last call passes lastSheet and exPath. The workbook is saved once, after
        ' Items, and the closing question is answered No so nothing is opened.
        Dim texts = Dialogs.Answer(Sub() mdlCommon.MRV_FormBEInvoiceSystemMultiSheet(Nothing, "Items", mExcel:=excel, lastSheet:=True, sheet:=3, exPath:=path, oldnew:=False, dtMn:=Answers()), DialogResult.No)
        Assert.Contains(texts, Function(t) t.Contains("Form-B Of E-Invoice System Generated Successfully"))

        Dim profile As Object = excel.ActiveWorkbook.Sheets(1)
        Assert.Equal({"27AABCD1234E1Z8", "Demo Pharma", "1 Market Road", "Fort", "Mumbai", "400001", "Maharashtra", "9820000000", "info@demopharma.in"},
                     {profile.txtGstin.Text, profile.txtLegal.Text, profile.txtAdd1.Text, profile.txtAdd2.Text, profile.txtLoc.Text, profile.txtPin.Text, profile.ddState.Text, profile.txtPhone.Text, profile.TxtEmail.Text})
        Assert.Equal({"Yes", "No", "Yes", "Yes", "No"}, {profile.combobox1.Value, profile.combobox2.Value, profile.combobox7.Value, profile.combobox8.Value, profile.combobox10.Value})
        Dim header As Object = excel.ActiveWorkbook.Sheets(2)
        Assert.Equal("eInvoice", header.Name)
        ' Row 4 of the eInvoice sheet stays empty and bills start at row 5. Bill 105, with two
        ' lines, still takes one header row (row 6), and row 7 stays empty.
        Assert.Null(header.Cells(4, 6).Value)
        Assert.Equal({"B2B", "101", "27AAPFU0939F1ZV", "Sharma Traders"}, {header.Cells(5, 1).Value, header.Cells(5, 6).Value, header.Cells(5, 8).Value, header.Cells(5, 9).Value})
        Assert.Equal("105", header.Cells(6, 6).Value)
        Assert.Null(header.Cells(7, 6).Value)
        Dim items As Object = excel.ActiveWorkbook.Sheets(3)
        ' The Items sheet has one row per saledetail line: 101's single line at row 5, then 105's
        ' two lines at rows 6 and 7.
        Assert.Equal({"101", "105", "105"}, {items.Cells(5, 2).Value, items.Cells(6, 2).Value, items.Cells(7, 2).Value})
        Assert.Equal({1, 1, 2}, {items.Cells(5, 4).Value, items.Cells(6, 4).Value, items.Cells(7, 4).Value})
        ' The unit renamed to DOZEN by the seed comes out as the code DOZENS.
        Assert.Equal({"DOZENS", "B1B"}, {items.Cells(5, 11).Value, items.Cells(5, 29).Value})

        Dim saved As String = IO.File.ReadAllText(path)
        ' The file is deleted before the assertions, so it goes even if one fails.
        IO.File.Delete(path)
        ' The saved workbook is text, with a [sheet] section each and RrowCcol=value entries, so
        ' each sheet is checked by a few of its entries.
        For Each part As String In {"[Profile]", "txtGstin=27AABCD1234E1Z8", "combobox1=Yes", "[eInvoice]", "R6C6=105", "[Items]", "R7C4=2", "R5C11=DOZENS"}
            Assert.Contains(part, saved)
        Next
    End Sub

    <Fact>
    Public Sub EInvoiceExport_OfAnItemWithNoBatch_LeavesItsBatchEmpty()
        PmsDatabaseTests.Check("'107'", extraSql:="INSERT INTO sale (invno, invdate, seriesname, csno, pcode, gross, prodwisediscount, frieght, Otheradj, roundedoff, PLACEOFSUPPLY, SUPDELIVERYISSAME) VALUES ('107', '2020-10-22', 'A', '7', 201, 118, 0, 0, 0, 0, '27', 1);" &
            "INSERT INTO saledetail VALUES ('107', 1, '', 1, 'GST18', 1, 0, 0, 100, 100, 0, 0, 0, 18, 118); INSERT INTO Sale_TaxAc VALUES ('107', 1, '', 1, 9, 100, 9, 100, 0, 0);").Dispose()
        Assert.Equal("Ok", clsMainM.returnData)
        Dim excel As Object = CreateObject("Excel.Application")
        ' The export runs on a task with a 20-second limit, so a hang fails this test instead of
        ' blocking the run. It passes no lastSheet, so it saves nothing.
        Dim export As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub() mdlCommon.MRV_FormBEInvoiceSystemMultiSheet(Nothing, "Items", mExcel:=excel, sheet:=3, oldnew:=False, dtMn:=Answers()))
        Assert.True(export.Wait(TimeSpan.FromSeconds(20)), "the export did not end")
        ' CStr turns an empty cell (Nothing) into "", so the batch column passes whether it is
        ' empty or null.
        Assert.Equal({"107", ""}, {excel.ActiveWorkbook.Sheets(3).Cells(5, 2).Value, CStr(excel.ActiveWorkbook.Sheets(3).Cells(5, 29).Value)})
    End Sub

    <Fact>
    Public Sub UnitCodes_AreTheUnitOfTheSameNameBeforeOneThatHoldsIt()
        ' An exact unit name wins over one that merely holds it: METERS stays METERS although
        ' CENTIMETERS contains it. DOZEN, having no exact match, becomes DOZENS, and an empty unit
        ' gives PIECES.
        Assert.Equal({"GROSS", "METERS", "CENTIMETERS", "DOZENS", "PIECES"}, {"GROSS", "METERS", "CENTIMETERS", "DOZEN", ""}.Select(Function(u) CStr(mdlCommon.MRV_EInvoicesearchstr(u))))
    End Sub

    <Fact>
    Public Sub EInvoicingGrids_WithTheLayoutFlag_SumUpTheBillsInRow1AndListThemFromRow3()
        ' The period is October 2020, written year first. Tables left in the shared gsthsn by
        ' earlier tests are cleared so they cannot add rows here.
        Dim main As New clsMain("REG-001", TestDb.Create(), "admin")
        JK_ModCommonForAll.P_Dt1 = "2020/10/01" : JK_ModCommonForAll.P_Dt2 = "2020/10/31"
        pmsMdlGSTReports.gsthsn.Tables.Clear()
        Using header As New DataGridView, items As New DataGridView
            pmsMdlGSTReports.MRV_EINVOICING_MAIN(header, "PMS", "'101','104'", Answers(), 1, mrflag:=True)
            pmsMdlGSTReports.MRV_EINVOICINGITEMS_MAIN(items, "PMS", "'101','104'", Answers(), 1, mrflag:=True)
            Dim bills As DataTable = CType(header.DataSource, DataTable)
            ' With mrflag, row 1 sums the two bills (2, 2, 1298.00) and rows 3 and 4 list bills
            ' 101 and 104, for 5 rows in all.
            Assert.Equal(5, bills.Rows.Count)
            Assert.Equal({"2", "2", "1298.00"}, {bills.Rows(1)(0), bills.Rows(1)(2), bills.Rows(1)(4)})
            Assert.Equal({"Tax Invoice", "101", "12 Station Road", "104"}, {bills.Rows(3)(4), bills.Rows(3)(5), bills.Rows(3)(11), bills.Rows(4)(5)})
            Dim lines As DataTable = CType(items.DataSource, DataTable)
            Assert.Equal(5, lines.Rows.Count)
            ' The items grid keeps the same layout. Its row 1 also totals column 11 (1100.00),
            ' while row 3 shows 101's line at 100.00.
            Assert.Equal({"2", "2", "1298.00", "1100.00"}, {lines.Rows(1)(0), lines.Rows(1)(2), lines.Rows(1)(4), lines.Rows(1)(11)})
            Assert.Equal({"101", "Paracetamol 500", "100.00", "104"}, {lines.Rows(3)(1), lines.Rows(3)(4), lines.Rows(3)(11), lines.Rows(4)(1)})
        End Using
    End Sub

    <Fact>
    Public Sub EInvoiceExport_StopsAtABillWithNegativeOtherCharges()
        ' Bill 106 has frieght 10 and Otheradj -25, so its other charges are 10 - 25 = -15, and
        ' the export refuses it.
        CheckBills("'101','106'")
        Dim excel As Object = CreateObject("Excel.Application")
        mdlCommon.MRV_FormBEInvoiceSystemMultiSheet(Nothing, "eInvoice", mExcel:=excel, sheet:=2, oldnew:=False, dtMn:=Answers())
        Assert.Contains("'106'", clsMainM.returnData)
        Assert.DoesNotContain("'101'", clsMainM.returnData)
        Assert.Contains("Here (Other Adj+Ex Adj) Produces '-ve' Value", clsMainM.returnData)
        ' After the refusal, row 5 is left empty: not even bill 101 was written.
        Assert.Null(excel.ActiveWorkbook.Sheets(2).Cells(5, 6).Value)
    End Sub

    <Fact>
    Public Sub GridExport_WritesHeadersAndCellsWithDatesDayFirstAndSavesTheWorkbook()
        Dim table As New DataTable
        table.Columns.Add("Party", GetType(String))
        table.Columns.Add("Bills", GetType(Integer))
        table.Columns.Add("Date", GetType(Date))
        table.Rows.Add("Ravi Traders", 3, New Date(2021, 4, 5))
        table.Rows.Add("Shree Agencies", 12, New Date(2021, 11, 30))
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsm")
        ' AllowUserToAddRows False keeps the grid's new-row line out of the export, so row 4 stays
        ' empty below.
        Using form As New Form, grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .DataSource = table}
            form.Controls.Add(grid)
            form.Show()
            ' Pumping messages after Show lets the grid bind to the table and create its rows
            ' before the export reads them.
            Application.DoEvents()
            Dim excel As Object = CreateObject("Excel.Application")
            ' The sheet name "Sheet/1" is written as Sheet1. Headers go in row 1 and data from row
            ' 2, and dates are written day first: 30 Nov 2021 gives "30-11-2021".
            Dim texts = Dialogs.Answer(Sub() mdlCommon.MRV_FormBEInvoiceSystemMultiSheet(grid, "Sheet/1", mExcel:=excel, lastSheet:=True, exPath:=path), DialogResult.No)
            Dim sheet As Object = excel.ActiveWorkbook.Sheets(1)
            Assert.Equal("Sheet1", sheet.Name)
            Assert.Equal({"Party", "Bills", "Date"}, {sheet.Cells(1, 1).Value, sheet.Cells(1, 2).Value, sheet.Cells(1, 3).Value})
            Assert.Equal({"Shree Agencies", "12", "30-11-2021"}, {sheet.Cells(3, 1).Value, sheet.Cells(3, 2).Value, sheet.Cells(3, 3).Value})
            Assert.Null(sheet.Cells(4, 1).Value)
            Assert.Contains(texts, Function(t) t.Contains("Form-B Of E-Invoice System Generated Successfully") AndAlso t.Contains("Do You Want To Open"))
            Dim named As Object = CreateObject("Excel.Application")
            ' blankCol replaces the column names with its comma-separated headers, so column 2
            ' heads "Bill Count". This call passes no lastSheet or path and is not wrapped in
            ' Answer.
            mdlCommon.MRV_FormBEInvoiceSystemMultiSheet(grid, "Named", mExcel:=named, blankCol:="Party Name,Bill Count,Bill Date")
            Assert.Equal({"Bill Count", "Shree Agencies", "30-11-2021"}, {named.ActiveWorkbook.Sheets(1).Cells(1, 2).Value, named.ActiveWorkbook.Sheets(1).Cells(3, 1).Value, named.ActiveWorkbook.Sheets(1).Cells(3, 3).Value})
        End Using
        ' The file read is the one saved by the first export, which passed lastSheet and the path.
        Dim saved As String = IO.File.ReadAllText(path)
        IO.File.Delete(path)
        Assert.Contains("[Sheet1]", saved)
        Assert.Contains("R1C3=Date", saved)
        Assert.Contains("R2C1=Ravi Traders", saved)
        Assert.Contains("R2C3=05-04-2021", saved)
    End Sub
End Class
