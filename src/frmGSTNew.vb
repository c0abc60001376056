Public Class frmGSTNew
    Public InvType As String = "Sale"

    ''' <summary>
    ''' Runs the e-invoice check of clsMainM.invno over cDt1..cDt2 and shows its outcome.
    ''' </summary>
    Private Sub frmGSTNew_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        clsMainM.returnData = ""
        MRV_EInvoicingSystemFormB(Me, InvType)
        lblProcess.Text = clsMainM.returnData
    End Sub
End Class
