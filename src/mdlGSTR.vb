''' <summary>
''' Builds the e-invoicing Form B report for a form passed in as a late-bound Object. It disables
''' the form's buttons, checks which of three tax-account tables exist, rejects periods that start
''' before the cutoff date, and then hands the work to MRV_FormBEInvoiceSystem_20042021. Every
''' failure path writes its message to clsMainM.returnData and closes the connection.
''' </summary>
Module mdlGSTR
    Public unonamt As Double = 0
    ''' <summary>
    ''' Builds the e-invoicing Form B report. A failing step stops it, and its error goes back
    ''' through clsMainM.returnData.
    ''' </summary>
    Public Sub MRV_EInvoicingSystemFormB(ByVal frm As Object, Optional invType As String = "Sale")
        ' Any runtime error, including a missing member on the late-bound frm, jumps to
        ' ReportError.
        On Error GoTo ReportError
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "Preparing/Exporting Form B Of E-Invoicing System In Excel Format...."
        ' Lets the status label repaint before the long-running work starts.
        Application.DoEvents()
        Dim cDate1 As Date = Nothing, cDate2 As Date = Nothing
        Dim ConnPMS As New OleDb.OleDbConnection
        pmsOpenConnection(ConnPMS)
        Dim tableFound As Boolean = False
        Dim noSaleTaxAc As Integer = 0
        Dim noToutTaxAc As Integer = 0
        Dim noCreditTaxAc As Integer = 0
        Dim RemVTp As Integer = 0
        tableFound = MR_PMSCheckTable("Sale_TaxAc", ConnPMS.ConnectionString.ToString, True)
        If tableFound = False Then
            noSaleTaxAc = 1
        End If
        tableFound = MR_PMSCheckTable("Tout_TaxAc", ConnPMS.ConnectionString.ToString, True)
        If tableFound = False Then
            noToutTaxAc = 1
        End If
        tableFound = MR_PMSCheckTable("Credit_TaxAc", ConnPMS.ConnectionString.ToString, True)
        If tableFound = False Then
            noCreditTaxAc = 1
        End If
        ' RemVTp becomes 1 only when all three tables are missing.
        If noSaleTaxAc = 1 And noToutTaxAc = 1 And noCreditTaxAc = 1 Then
            RemVTp = 1
        End If
        Dim chkPopUp As Boolean = False
        If chkPopUp = True Then
            Exit Sub
        End If
        ' Writes the period bounds as zero-padded year/month/day strings.
        P_Dt1 = Format(cDt1, "yyyy/MM/dd")
        P_Dt2 = Format(cDt2, "yyyy/MM/dd")
        cDate1 = cDt1 : cDate2 = cDt2
        If cDate1 < #10/1/2020# Then
            Dim rrMsg As String = ""
            rrMsg = Space(3) & "E-INVOICE IS APPLICABLE FROM '01/10/2020'." & vbCrLf _
                & Space(3) & "DATE PERIOD BEFORE '01/10/2020' IS INVLAID." & vbCrLf _
                & Space(3) & "WANT TO RE-ENTER CORRECT DATE? PRESS OK."
            ' The caller gets this message instead of a report.
            clsMainM.returnData = rrMsg
            ConnPMS.Close()
            Exit Sub
        End If
        Dim mFont As New Font("Consolas", 15, FontStyle.Regular)
        Dim mFont2 As New Font("Consolas", 13, FontStyle.Bold)
        Dim mFont3 As New Font("Consolas", 12, FontStyle.Regular)
        Dim cTyp2 As String = "PMS"

        If cTyp2 = "TMS" Then RemVTp = 2

        If RemVTp <> 1 Then RemVTp = 2
        If RemVTp <> 1 Then
            MRV_FormBEInvoiceSystem_20042021(frm, frm.dg, frm.lblGSTR, cDate1, cDate2, RemVTp, cTyp2, invType)
        End If
        frm.lblProcess.Text = ""
        mFont.Dispose() : mFont2.Dispose() : mFont3.Dispose()
        ConnPMS.Close()
        Exit Sub
ReportError:
        ' Error path: the error text goes to the caller, the connection is closed and the status
        ' label is cleared.
        clsMainM.returnData = Space(3) & "E-INVOICE CHECK FAILED: " & Err.Description
        If ConnPMS IsNot Nothing Then ConnPMS.Close()
        frm.lblProcess.Text = ""
    End Sub
End Module
