''' <summary>The e-invoice check of a bill and the database helpers, on the test database (TestDb).</summary>
Public Class PmsDatabaseTests
    ''' <summary>
    ''' Default period used by Check: 1 to 31 October 2020, which holds bill 101's date, 15/10/2020.
    ''' </summary>
    Private Shared ReadOnly Dt1 As Date = #10/1/2020#, Dt2 As Date = #10/31/2020#

    ''' <summary>Starts as the PMS program does, shows frmGSTNew for the bills (an IN list) and returns the form.</summary>
    Friend Shared Function Check(bills As String, Optional from As Date = Nothing, Optional extraSql As String = "") As frmGSTNew
        ' Each call builds a new database, with extraSql run after the test data, so one test's
        ' edits never reach another.
        Dim main As New clsMain("REG-001", TestDb.Create(extraSql), "admin")
        ' The bills go in as SQL IN text with their quotes, such as '102','104', or an empty
        ' string.
        clsMainM.invno = bills
        ' An omitted Date parameter is Nothing, the default Date, so it falls back to Dt1; passing
        ' 9/1/2020 starts the period in September.
        JK_ModCommonForAll.cDt1 = If(from = Nothing, Dt1, from)
        JK_ModCommonForAll.cDt2 = Dt2
        Dim form As New frmGSTNew
        form.Show()
        ' Lets pending window messages run; the tests read returnData and the report tables as
        ' soon as Check returns.
        Application.DoEvents()
        Return form
    End Function

    <Fact>
    Public Sub EInvoiceCheck_OfACleanBill_GivesItsEInvoiceHeaderAndItems()
        Using form As frmGSTNew = Check("'101'")
            Assert.Equal("Ok", clsMainM.returnData)
            Dim bill As DataRow = pmsMdlGSTReports.gsthsn.Tables("eInvoice Detail").Rows.Cast(Of DataRow).Single()
            Assert.Equal("101", bill("Document Number *"))
            Assert.Equal(Format(#10/15/2020#, "dd/MM/yyyy"), bill("Document Date (DD/MM/YYYY) *"))
            Assert.Equal("27AAPFU0939F1ZV", bill("Buyer GSTIN *"))
            Assert.Equal("Sharma Traders", bill("Buyer Legal Name *"))
            Assert.Equal("Demo Pharma", bill("Dispatch Name"))
            ' Taxable 1000 plus CGST 90 and SGST 90 (9% each) plus IGST 0 gives the invoice value
            ' 1180.
            Assert.Equal({1000.0, 90.0, 90.0, 0.0, 1180.0}, {bill("Total Taxable value *"), bill("Cgst Amt"), bill("Sgst Amt"), bill("Igst Amt"), bill("Total Invoice value *")})
            Dim item As DataRow = pmsMdlGSTReports.gsthsn.Tables("eInvoiceItems Detail").Rows.Cast(Of DataRow).Single()
            Assert.Equal({"101", "Paracetamol 500", "30049099", "BOX", "B1"}, {item("Document Number *"), item("Product Description"), item("HSN code *"), item("Unit *"), item("Batch Name")})
            Assert.Equal({10.0, 100.0, 1000.0, 90.0, 90.0, 1180.0}, {item("Quantity *"), item("Unit Price *"), item("Taxable value *"), item("Cgst Amt (Rs)"), item("Sgst Amt(Rs)"), item("Item Total *")})
        End Using
    End Sub

    <Fact>
    Public Sub EInvoiceCheck_ListsWrongGstinMissingHsnUnitAndCityInTheGrid()
        Using form As frmGSTNew = Check("'102','104'")
            Assert.StartsWith("Exception Found In Data!!", clsMainM.returnData)
            ' Each grid row becomes its formatted cells joined by '|', skipping the new-row
            ' placeholder, so a heading with two empty cells reads 'heading||'.
            Dim lines As String() = form.dg.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).
                Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) c.FormattedValue))).ToArray()
            ' Each heading is followed by what it lists: the party with the bad GSTIN, the product
            ' lacking both HSN and UQC, and the party whose missing field is named in the third
            ' cell.
            Assert.Equal({"1. LIST OF PARTY HAVING WRONG GST NO||", "202|Wrong Gst Traders|27AAPFU0939F1ZA",
                          "3. LIST OF PRODUCT WHICH HSN CODE IS NOT DEFINED||", "2|Loose Cotton|",
                          "12. LIST OF PRODUCT WHOSE UNIT QUANTITY CODE(UQC) IS NOT DEFINED||", "2|Loose Cotton|",
                          "20. LIST OF PARTY WHOSE ADDRESS OR CITY OR PHONE OR STATE OR PINCODE IS NOT DEFINED||", "203|Gupta Stores|city"}, lines)
        End Using
    End Sub

    <Fact>
    Public Sub EInvoiceCheck_StopsForAPeriodBeforeEInvoicingForBeforeDiscountPlansAndAtAFailingStep()
        ' A period starting on 1 September 2020 begins before the e-invoice start date, so the
        ' check stops with that message.
        Using form As frmGSTNew = Check("'101'", #9/1/2020#)
            Assert.Contains("E-INVOICE IS APPLICABLE FROM '01/10/2020'", clsMainM.returnData)
        End Using
        Using form As frmGSTNew = Check("'103'")
            Assert.Contains("'GST18BD'", clsMainM.returnData)
            Assert.Contains("'Before Discount' is used in all These Taxplans.", clsMainM.returnData)
        End Using
        ' With the company table emptied a step fails; the message starts with three spaces and
        ' also appears in lblProcess.
        Using form As frmGSTNew = Check("'101'", extraSql:="DELETE FROM company;")
            Assert.StartsWith("   E-INVOICE CHECK FAILED: ", clsMainM.returnData)
            Assert.Equal(clsMainM.returnData, form.lblProcess.Text)
        End Using
    End Sub

    <Fact>
    Public Sub EInvoiceCheck_ReadsTaxStructureNamesWithASpaceOrADot()
        ' Renamed to 'Central Tax' and 'S.G.S.T', the structures must still give 90 each, as the
        ' plain names do in the first test.
        Using form As frmGSTNew = Check("'101'", extraSql:="UPDATE taxplanstructure SET StructureName = 'Central Tax' WHERE gsttype = 2; UPDATE taxplanstructure SET StructureName = 'S.G.S.T' WHERE gsttype = 0;")
            Assert.Equal("Ok", clsMainM.returnData)
            Dim bill As DataRow = pmsMdlGSTReports.gsthsn.Tables("eInvoice Detail").Rows.Cast(Of DataRow).Single()
            Assert.Equal({90.0, 90.0}, {bill("Cgst Amt"), bill("Sgst Amt")})
            Dim item As DataRow = pmsMdlGSTReports.gsthsn.Tables("eInvoiceItems Detail").Rows.Cast(Of DataRow).Single()
            Assert.Equal({90.0, 90.0}, {item("Cgst Amt (Rs)"), item("Sgst Amt(Rs)")})
        End Using
    End Sub

    <Fact>
    Public Sub EInvoiceCheck_WithNoBill_SaysNoTransactionFound()
        Dim form As frmGSTNew = Nothing
        ' form is set inside the lambda; Dialogs.Answer returns the texts of the message boxes
        ' shown while it runs.
        Dim shown As List(Of String) = Dialogs.Answer(Sub() form = Check(""))
        Using form
            Assert.Contains("No Transaction Found, For Current Date Period. Exiting!!", shown)
            Assert.Equal("", clsMainM.returnData)
        End Using
    End Sub

    <Fact>
    Public Sub PmsHelpers_FindTablesAndTheProjectType()
        Dim pms As String = TestDb.Create()
        Assert.True(MR_PMSCheckTable("Sale_TaxAc", pms))
        Assert.False(MR_PMSCheckTable("Tout_TaxAc", pms))
        ' Set before pmsRunQuery is called; the update must report one changed row, and naming the
        ' unknown column town must throw.
        pmsConnectionString = pms
        Assert.Equal(1, pmsRunQuery("Update company Set city = 'Thane'"))
        Assert.ThrowsAny(Of Exception)(Function() pmsRunQuery("Update company Set town = 'Thane'"))
        ' A database whose company table has a UserId column reads as TMS; the plain test database
        ' reads as PMS.
        For Each db As String() In {({pms, "PMS"}), ({TestDb.Create("ALTER TABLE company ADD COLUMN UserId TEXT;"), "TMS"})}
            Using con As New OleDb.OleDbConnection(db(0))
                con.Open()
                Assert.Equal(db(1), MR_PMSPROJECTTYPE(con))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub DeleteIrnForm_ShowsTheBillsIrn_OrSaysItHasNone()
        Dim main As New clsMain("REG-001", TestDb.Create(), "admin")
        Using form As New FrmDeleteIRN
            ' The bill number goes into LabelBillNo before Show, and the IRN found for it is read
            ' right after.
            form.Controls("LabelBillNo").Text = "101"
            form.Show()
            Assert.Equal("3b5c1f7e9d2a4c6b8e0f1a3c5e7b9d2f4a6c8e0b1d3f5a7c9e2b4d6f8a0c1e3b", form.Controls("LabelIrnNo").Text)
        End Using
        Using form As New FrmDeleteIRN
            form.Controls("LabelBillNo").Text = "102"
            ' Bill 102 has no IRN, so the only message shown is this one and the form ends up
            ' hidden.
            Assert.Equal({"No IRN Found For Bill No 102."}, Dialogs.Answer(AddressOf form.Show))
            Assert.False(form.Visible)
        End Using
    End Sub
End Class
