''' <summary>
''' Checks GSTIN validation: a valid number passes, while a changed last character, a short number
''' or an empty one fail, lowercase reads as capitals, and clicking mdiMain's Button1 keeps the form
''' open with its title.
''' </summary>
Public Class GstinTests
    <Fact>
    Public Sub VerifyGSTNo_AcceptsAValidGstinAndRejectsBrokenOnes()
        Assert.True(CommonMod.VerifyGSTNo("27AAPFU0939F1ZV"))
        Assert.False(CommonMod.VerifyGSTNo("27AAPFU0939F1ZA"))
        Assert.False(CommonMod.VerifyGSTNo("27AAPFU0939F1Z"))
        Assert.False(CommonMod.VerifyGSTNo(""))
    End Sub

    <Fact>
    Public Sub VerifyGSTNo_ReadsALowercaseGstinAsItsCapitals()
        ' The first fourteen characters yield V, the last character of the valid GSTIN above.
        Assert.Equal("V"c, CommonMod.GenerateCheckSum("27AAPFU0939F1Z"))
        Assert.True(CommonMod.VerifyGSTNo("27aapfu0939f1zv"))
    End Sub

    <Fact>
    Public Sub MdiMain_OpensAndItsButtonRunsTheCheckAgain()
        Using form As New mdiMain
            form.Show()
            Application.DoEvents()
            Dim button As Button = form.Controls.OfType(Of Button)().Single(Function(b) b.Name = "Button1")
            button.PerformClick()
            Assert.Equal("Validateion", form.Text)
            Assert.True(form.Visible)
        End Using
    End Sub
End Class
