''' <summary>
''' Plays the PMS program's part: hands the library its registration, database and operator from
''' PmsHost.exe.config, then opens the screen the command line names:
''' login | eway | check &lt;bills&gt; &lt;from dd/MM/yyyy&gt; &lt;to dd/MM/yyyy&gt; [Sale|Credit Note|Debit Note] | delete &lt;bill no&gt; | main
''' </summary>
Module Program
    <STAThread>
    Sub Main(args As String())
        Dim settings = Configuration.ConfigurationManager.AppSettings
        Dim library As New clsMain(settings("RegistrationNo"), Configuration.ConfigurationManager.ConnectionStrings("PMS").ConnectionString, settings("LoginOperator"))
        Select Case If(args.Length > 0, args(0), "main")
            Case "login"
                Application.Run(New frmLoginGstApi)
            Case "eway"
                Application.Run(New frmLoginGstApi With {.ApiMode = "EWAY"})
            Case "check"
                clsMainM.invno = args(1)
                JK_ModCommonForAll.cDt1 = Date.ParseExact(args(2), "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
                JK_ModCommonForAll.cDt2 = Date.ParseExact(args(3), "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
                Application.Run(New frmGSTNew With {.InvType = If(args.Length > 4, args(4), "Sale")})
                Console.WriteLine(clsMainM.returnData)
            Case "delete"
                Dim form As New FrmDeleteIRN
                form.Controls("LabelBillNo").Text = args(1)
                Application.Run(form)
            Case Else
                Application.Run(New mdiMain)
        End Select
    End Sub
End Module
