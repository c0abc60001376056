''' <summary>The E-Way API setting: frmLoginGstApi with ApiMode "EWAY", on the test database.</summary>
Public Class EWaySettingTests
    Private Shared Function Open(extraSql As String) As frmLoginGstApi
        ' main is not used again; it is built only for what its construction sets up before the
        ' form loads.
        Dim main As New clsMain("REG-001", TestDb.Create(extraSql), "admin")
        Dim form As New frmLoginGstApi With {.ApiMode = "EWAY"}
        form.Show()
        ' Pumping messages lets the form's Load handler run before the test reads its fields.
        Application.DoEvents()
        Return form
    End Function

    Private Shared Function Save(form As Form) As List(Of String)
        ' Dialogs.Answer replies OK to every box the click opens, so the list holds each message
        ' the save showed.
        Return Dialogs.Answer(AddressOf CType(Field(form, "btnSaveLoginDetails"), Button).PerformClick)
    End Function

    <Fact>
    Public Sub Load_ShowsTheEWaySettingElseTheCompanyGstin_WithoutTrial()
        Using form As frmLoginGstApi = Open("INSERT INTO EWayApiSetting (GSTIN, UserName, [Password], TrialMode) VALUES ('27AAPFU0939F1ZV', 'ewayuser', 'ewaypass', 1);")
            Assert.Equal("E-Way Login", form.Text)
            Assert.Equal({"27AAPFU0939F1ZV", "ewayuser", "ewaypass"}, {"txtGstin", "txtUserName", "txtPassword"}.Select(Function(n) Field(form, n).Text))
            Assert.False(Field(form, "chkEWayTrial").Visible)
            ' The seeded row had TrialMode 1, but loading without the errorlogA marker left it 0
            ' in the table.
            Assert.Equal(0, CInt(pmsFillTable("Select TrialMode From EWayApiSetting").Rows(0)(0)))
        End Using
        Using form As frmLoginGstApi = Open("")
            ' With no EWayApiSetting row, the GSTIN box holds the company's GSTIN from the test
            ' database and the user name stays empty.
            Assert.Equal({"27AABCD1234E1Z8", ""}, {"txtGstin", "txtUserName"}.Select(Function(n) Field(form, n).Text))
        End Using
    End Sub

    <Fact>
    Public Sub Save_WritesGoodValuesAndRefusesDifferingPasswordsOrAnEmptyField()
        Using form As frmLoginGstApi = Open("")
            Field(form, "txtUserName").Text = "ewayuser"
            Field(form, "txtPassword").Text = "ewaypass"
            Field(form, "txtRePassword").Text = "other"
            ' Each refused save shows exactly one message. The password match is checked while the
            ' GSTIN is still filled.
            Assert.Equal({"E-Way Password and Re-Password is Not Match."}, Save(form))
            Field(form, "txtRePassword").Text = "ewaypass"
            Field(form, "txtGstin").Text = ""
            Assert.Equal({"Please Fill All Required E-Way Values."}, Save(form))
            ' Neither refused save wrote a row, so the table is still empty.
            Assert.Equal(0, pmsFillTable("Select * From EWayApiSetting").Rows.Count)

            Field(form, "txtGstin").Text = "27AAPFU0939F1ZV"
            Assert.Equal({"E-Way Setting Saved."}, Save(form))
            Dim saved As DataRow = pmsFillTable("Select GSTIN, UserName, [Password], TrialMode From EWayApiSetting").Rows.Cast(Of DataRow).Single()
            ' TrialMode is read back through ToString, so the stored 0 compares as "0".
            Assert.Equal({"27AAPFU0939F1ZV", "ewayuser", "ewaypass", "0"}, saved.ItemArray.Select(Function(v) v.ToString()))
        End Using
    End Sub

    <Fact>
    Public Sub TrialMode_WithErrorlogABesideTheProgram_UsesTheTestSetting()
        ' An errorlogA.txt file in the startup folder switches the form to EWayApiTestSetting. It
        ' is deleted in Finally, so no later test sees it.
        Dim marker As String = IO.Path.Combine(Application.StartupPath, "errorlogA.txt")
        IO.File.WriteAllText(marker, "")
        Try
            Using form As frmLoginGstApi = Open("INSERT INTO EWayApiTestSetting (GSTIN, UserName, [Password], TrialMode) VALUES ('05AAACE1234F1Z1', 'sandbox', 'sandpass', 1);")
                Dim trial As CheckBox = CType(Field(form, "chkEWayTrial"), CheckBox)
                Assert.True(trial.Visible And trial.Checked And Not trial.Enabled)
                Assert.Equal({"05AAACE1234F1Z1", "sandbox", "sandpass"}, {"txtGstin", "txtUserName", "txtPassword"}.Select(Function(n) Field(form, n).Text))
                Field(form, "txtPassword").Text = "newpass"
                Field(form, "txtRePassword").Text = "newpass"
                Assert.Equal({"E-Way Setting Saved."}, Save(form))
                Dim saved As DataRow = pmsFillTable("Select [Password], TrialMode From EWayApiTestSetting").Rows.Cast(Of DataRow).Single()
                Assert.Equal({"newpass", "1"}, saved.ItemArray.Select(Function(v) v.ToString()))
                ' A save in trial mode also leaves TrialMode 1 in the row of EWayApiSetting.
                Assert.Equal("1", pmsFillTable("Select TrialMode From EWayApiSetting").Rows(0)(0).ToString())
            End Using
        Finally
            IO.File.Delete(marker)
        End Try
    End Sub
End Class
