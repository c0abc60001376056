''' <summary>
''' The E-Invoice API setting (frmLoginGstApi) and the IRN cancel (FrmDeleteIRN) against the
''' stand-in central API and TaxPro (GstApiStandIn) and a fresh test database.
''' </summary>
Public Class GstApiTests
    Private Const Reg As String = "PMS1001"

    Private Shared Function ShowLogin(connection As String, operatorName As String) As frmLoginGstApi
        ' library is not used again; it is built only for what its construction sets up before the
        ' form loads.
        Dim library As New clsMain(Reg, connection, operatorName)
        Dim form As New frmLoginGstApi
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    <Fact>
    Public Sub Load_ShowsTheCentralSettingAndAllowedUsers_AndClosesForOtherGroups()
        Using server As New GstApiStandIn
            ' A fourth operator, typist in group 2, is added to the test database.
            Dim connection As String = TestDb.Create("INSERT INTO Operator VALUES (4, 'typist', 'typist123', 2);")
            Using form As frmLoginGstApi = ShowLogin(connection, "admin")
                Assert.Equal({"27AABCD1234E1Z8", "API_PMS1001", "Einv@2020"}, {"txtGstin", "txtUserName", "txtPassword"}.Select(Function(n) Field(form, n).Text))
                ' Each grid row maps its Sno to whether cell 0 is ticked (an empty cell counts as
                ' unticked) and whether that cell is read-only.
                Dim ticks = CType(Field(form, "DGUser"), DataGridView).Rows.Cast(Of DataGridViewRow)().
                    ToDictionary(Function(r) CInt(r.Cells("Sno").Value), Function(r) (Ticked:=r.Cells(0).Value IsNot Nothing AndAlso CBool(r.Cells(0).Value), r.Cells(0).ReadOnly))
                ' Operators 1 and 2 are ticked and locked, 3 is ticked but can be changed, and the
                ' added typist is unticked.
                Assert.Equal({(True, True), (True, True), (True, False), (False, False)}, {ticks(1), ticks(2), ticks(3), ticks(4)})
            End Using
            Using form As frmLoginGstApi = ShowLogin(connection, "manager")
                Assert.True(form.Visible)
            End Using
            Using form As frmLoginGstApi = ShowLogin(connection, "clerk")
                ' The clerk's form closes during its load, so it is no longer visible.
                Assert.False(form.Visible)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Save_RefusesMismatchEmptyGstinAndBadCredentials_AndChangesNothing()
        Using server As New GstApiStandIn
            Using form As frmLoginGstApi = ShowLogin(TestDb.Create(), "admin")
                ' The central setting is captured before any save, to prove below that the three
                ' refused saves changed nothing.
                Dim before As String = server.GetJson("/api/GetData/" & Reg).ToString()
                Dim save As Button = CType(Field(form, "btnSaveLoginDetails"), Button)
                Field(form, "txtRePassword").Text = "other"
                Assert.Equal({"Password and Re-Password is Not Match."}, Dialogs.Answer(AddressOf save.PerformClick))
                Field(form, "txtRePassword").Text = Field(form, "txtPassword").Text
                Field(form, "txtGstin").Text = ""
                ' The assertion compares the message text exactly, as the form shows it.
                Assert.Equal({"Please Fill All Requrid Value."}, Dialogs.Answer(AddressOf save.PerformClick))
                Field(form, "txtGstin").Text = "27AABCD1234E1Z8"
                Field(form, "txtPassword").Text = "wrong"
                Field(form, "txtRePassword").Text = "wrong"
                Dim shown As List(Of String) = Dialogs.Answer(AddressOf save.PerformClick)
                ' With the wrong password, TaxPro refuses. A single message is shown, carrying its
                ' AUTH01 code.
                Assert.Contains("AUTH01", Assert.Single(shown))
                Assert.Equal(before, server.GetJson("/api/GetData/" & Reg).ToString())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Save_WithCredentialsTaxProAccepts_StoresThemTheNewTokenAndTheTickedUsers()
        Using server As New GstApiStandIn
            Using form As frmLoginGstApi = ShowLogin(TestDb.Create(), "admin")
                Field(form, "txtUserName").Text = "API_NEW"
                Field(form, "txtPassword").Text = "New@2021"
                Field(form, "txtRePassword").Text = "New@2021"
                Dim grid As DataGridView = CType(Field(form, "DGUser"), DataGridView)
                ' Operator 3, the only changeable tick, is cleared before saving.
                grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CInt(r.Cells("Sno").Value) = 3).Cells(0).Value = False
                Dim shown As List(Of String) = Dialogs.Answer(AddressOf CType(Field(form, "btnSaveLoginDetails"), Button).PerformClick)
                Assert.Equal({"Save Success. Token generated and verified before the setting was changed."}, shown)
                Dim setting = server.GetJson("/api/GetData/" & Reg)(0)
                Assert.Equal(("API_NEW", "New@2021"), (CStr(setting("UserName")), CStr(setting("Passwd"))))
                ' The token differs from the seeded one, and the token and expiry shown on the
                ' form equal what the central API stored.
                Assert.NotEqual("seededToken1001", Field(form, "txtAuthToken").Text)
                Assert.Equal((Field(form, "txtAuthToken").Text, Field(form, "txtTokenExp").Text), (CStr(setting("AuthToken")), CStr(setting("TokenExpiry"))))
                ' Only the ticked operators 1 and 2 remain allowed. They are sorted because the
                ' server's order is not asserted.
                Assert.Equal({1, 2}, server.GetJson("/api/AllowUser/" & Reg).Select(Function(t) CInt(t)).OrderBy(Function(n) n))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub EWaySave_OfAFormThatCouldNotReadTheAllowedUsers_LeavesThemAtTheServer()
        clsMainM.apiUrl = "http://127.0.0.1:1"
        Dim library As New clsMain(Reg, TestDb.Create(), "admin")
        Using form As New frmLoginGstApi With {.ApiMode = "EWAY"}
            form.Show()
            Application.DoEvents()
            Using server As New GstApiStandIn
                Field(form, "txtUserName").Text = "ewayuser"
                Field(form, "txtPassword").Text = "ewaypass"
                Field(form, "txtRePassword").Text = "ewaypass"
                Assert.Equal({"E-Way Setting Saved."}, Dialogs.Answer(AddressOf CType(Field(form, "btnSaveLoginDetails"), Button).PerformClick))
                ' The save left the allowed users as the server held them, only operator 3.
                Assert.Equal({3}, server.GetJson("/api/AllowUser/" & Reg).Select(Function(t) CInt(t)))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DeleteIRN_CancelsAtTaxProAndDeletesTheRow_ThenFailsForTheCancelledIrn()
        Using server As New GstApiStandIn
            Dim library As New clsMain(Reg, TestDb.Create(), "admin")
            Using form As New FrmDeleteIRN
                ' The bill number is set before Show, so the form's load already sees bill 101.
                Field(form, "LabelBillNo").Text = "101"
                form.Show()
                Application.DoEvents()
                Dim delete As Button = form.btnDeleteIRN
                Assert.Equal({"Delete Success."}, Dialogs.Answer(AddressOf delete.PerformClick))
                ' The Einvoice row of bill 101 is gone after the cancel.
                Assert.Equal(0, pmsFillTable("Select * From Einvoice Where invno='" & "101" & "'", "").Rows.Count)
                ' The portal's refusal, not a timeout: each response of the central API is closed.
                Dim clock As Stopwatch = Stopwatch.StartNew()
                ' The second click asks to cancel the same IRN again, now already cancelled at
                ' TaxPro, and shows the message asserted.
                Assert.Equal({"User Name and Password is Incorrect. Please Check User Name and Password."}, Dialogs.Answer(AddressOf delete.PerformClick))
                Assert.InRange(clock.Elapsed.TotalSeconds, 0, 20)
            End Using
        End Using
    End Sub
End Class
