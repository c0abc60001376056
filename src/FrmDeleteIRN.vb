' Cancels the e-invoice IRN for one bill. On load it reads the bill's IRN from the Einvoice table,
' using the bill number already in LabelBillNo, and closes the form if none exists. The delete
' button packs IRN, reason and remark into a ReqPlCancelIRN, serializes it to JSON and passes it
' to clsMain.fnDeleteIRN, where only a return of 1 counts as success.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web.Script.Serialization
Imports System.Net.WebClient
Imports Newtonsoft.Json
Imports RestSharp
Imports System.Drawing.Printing

Public Class FrmDeleteIRN


    Private Sub FrmDeleteIRN_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim tmpSTR As String = ""
        ' Quotes are doubled so the bill number stays one SQL literal, e.g. 12'A becomes '12''A'.
        tmpSTR = "SELECT  IRN from Einvoice where invno='" & LabelBillNo.Text.Replace("'", "''") & "'"
        Dim dtpms As New DataTable
        ' With no Einvoice row for the bill there is no IRN to cancel: say so and close.
        dtpms = pmsFillTable(tmpSTR, "")
        If dtpms.Rows.Count = 0 Then MsgBox("No IRN Found For Bill No " & LabelBillNo.Text & ".") : Me.Close() : Exit Sub
        ' Only the first matching row's IRN is used.
        LabelIrnNo.Text = dtpms.Rows(0).Item(0)

        TextBoxCancelRes.Text = "1"
        ' Every cancel sends reason 1; only the remark is editable.
        TextBoxCancelRes.Enabled = False
        TextBoxCancelRem.Text = "Wrong entry"

    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        Me.Close()
    End Sub

    Private Sub btnDeleteIRN_Click(sender As Object, e As EventArgs) Handles btnDeleteIRN.Click


        Dim cancelRequest As New ReqPlCancelIRN
        cancelRequest.Irn = LabelIrnNo.Text
        cancelRequest.CnlRsn = TextBoxCancelRes.Text
        cancelRequest.CnlRem = TextBoxCancelRem.Text

        ' JSON keys come from the property names: Irn, CnlRsn, CnlRem.
        Dim tmpJson As String = Newtonsoft.Json.JsonConvert.SerializeObject(cancelRequest)

        Dim pmsMain As New clsMain(clsMainM.RegistrationNo, pmsConnectionString, clsMainM.LoginOperator)

        If pmsMain.fnDeleteIRN(tmpJson) = 1 Then
            MsgBox("Delete Success.")
        Else
            MessageBox.Show("User Name and Password is Incorrect. Please Check User Name and Password.", "Alart!", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

    End Sub
End Class
