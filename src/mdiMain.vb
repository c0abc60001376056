''' <summary>
''' On load, and each time Button1 reruns the load handler, calls VerifyGSTNo on an empty string and
''' ignores its result.
''' </summary>
Public Class mdiMain

    Private Sub mdiMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        VerifyGSTNo("")
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        mdiMain_Load(New Object, New System.EventArgs)
    End Sub
End Class
