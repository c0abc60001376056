Public Class FormBExportTests
    <Fact>
    Public Sub GridExport_WritesHeadersAndCellsWithDatesDayFirstAndSavesTheWorkbook()
        Dim table As New DataTable
        table.Columns.Add("Party", GetType(String))
        table.Columns.Add("Bills", GetType(Integer))
        table.Columns.Add("Date", GetType(Date))
        table.Rows.Add("Ravi Traders", 3, New Date(2021, 4, 5))
        table.Rows.Add("Shree Agencies", 12, New Date(2021, 11, 30))
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xlsm")
        Using form As New Form, grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .DataSource = table}
            form.Controls.Add(grid)
            form.Show()
            Application.DoEvents()
            Dim excel As Object = CreateObject("Excel.Application")
            Dim texts = Dialogs.Answer(Sub() mdlCommon.MRV_FormBEInvoiceSystemMultiSheet(grid, "Sheet/1", mExcel:=excel, lastSheet:=True, exPath:=path), DialogResult.No)
            Dim sheet As Object = excel.ActiveWorkbook.Sheets(1)
            Assert.Equal("Sheet1", sheet.Name)
            Assert.Equal({"Party", "Bills", "Date"}, {sheet.Cells(1, 1).Value, sheet.Cells(1, 2).Value, sheet.Cells(1, 3).Value})
            Assert.Equal({"Shree Agencies", "12", "30-11-2021"}, {sheet.Cells(3, 1).Value, sheet.Cells(3, 2).Value, sheet.Cells(3, 3).Value})
            Assert.Null(sheet.Cells(4, 1).Value)
            Assert.Contains(texts, Function(t) t.Contains("Form-B Of E-Invoice System Generated Successfully") AndAlso t.Contains("Do You Want To Open"))
        End Using
        Dim saved As String = IO.File.ReadAllText(path)
        IO.File.Delete(path)
        Assert.Contains("[Sheet1]", saved)
        Assert.Contains("R1C3=Date", saved)
        Assert.Contains("R2C1=Ravi Traders", saved)
        Assert.Contains("R2C3=05-04-2021", saved)
    End Sub
End Class
