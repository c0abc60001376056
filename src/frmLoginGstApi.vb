Imports System.Data.SqlClient
Imports System.Text
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Net
Imports Newtonsoft.Json.Linq



''' <summary>
''' Edits the credentials used for e-invoice or e-way API access, and the list of operators allowed
''' to use them, switching between two flows on ApiMode. In e-invoice mode, Load pulls the current
''' setting from the central server into dtSetting and the form fields. Saving then checks the typed
''' credentials against the provider's auth endpoint, posts the credential, and posts the new token;
''' if the token post fails, it tries to put the earlier row back. In e-way mode the setting lives
''' in the local EWayApiSetting and EWayApiTestSetting tables, and a checkbox created at run time
''' swaps the fields between the stored production values and the sandbox row. Both flows end by
''' posting the ticked operator grid, which fnLoadeGridItem must have filled and read first.
''' </summary>
Public Class frmLoginGstApi
    ''' <summary>
    ''' Outcome of a credential check: Success is set only once a token was parsed, and otherwise
    ''' ErrorMessage holds the text shown to the user. The string fields start empty, so callers
    ''' compare with "" without a null check.
    ''' </summary>
    Private Class EInvoiceTokenValidationResult
        Public Success As Boolean
        Public AuthToken As String = ""
        Public TokenExpiry As String = ""
        Public ErrorMessage As String = ""
    End Class

    ''' <summary>
    ''' Holds the server's e-invoice row in one mode and the local EWayApiSetting row in the other.
    ''' In e-invoice mode its first row later supplies the ASP credential and the values restored
    ''' after a failed token save.
    ''' </summary>
    Public dtSetting As DataTable
    ''' <summary>
    ''' Compared with "EWAY" without regard to case; any other value, including this default,
    ''' selects the e-invoice flow. It must be set before the form loads, since Load branches on it
    ''' only once.
    ''' </summary>
    Public ApiMode As String = "EINV"
    ''' <summary>
    ''' Created lazily by EnsureEWayTrialCheckBox rather than in the designer, so it stays Nothing
    ''' in e-invoice mode, and code that reads it checks for that first.
    ''' </summary>
    Private chkEWayTrial As CheckBox
    ''' <summary>
    ''' Production e-way values captured after loading, so that unticking the trial box can bring
    ''' them back after the sandbox row has overwritten the fields.
    ''' </summary>
    Private eWayProductionGstin As String = ""
    Private eWayProductionUserName As String = ""
    Private eWayProductionPassword As String = ""
    ''' <summary>
    ''' Set only when the allowed-user list was fetched and parsed into a non-null list.
    ''' </summary>
    Private allowedUsersRead As Boolean = False
    ''' <summary>
    ''' Only operators of group 0 or 1 may open the form; any other group closes it at once. The
    ''' grid is filled before the mode branch so that both flows can save it later.
    ''' </summary>
    Private Sub frmLoginGstApi_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim operatorGroup As Integer = fnGetOperator()
        If operatorGroup <> 0 And operatorGroup <> 1 Then
            Me.Close()
            Exit Sub
        End If
        fnLoadeGridItem()
        ' In e-way mode none of the server lookup below runs; dtSetting is filled from the local
        ' table instead.
        If IsEWayMode() Then LoadEWaySetting() : Exit Sub
        dtSetting = New DataTable
        Try
            ' The stored credential is tried first through getGstEInvoicePortalAccessCredential.
            ' The URL is fetched directly only when that yields an empty string, and a failure
            ' there leaves result empty, so the form stays open with blank fields.
            Dim apiurlgetInfo As String = clsMainM.apiUrl + "/api/GetData/" + clsMainM.RegistrationNo
            Dim result As String = getGstEInvoicePortalAccessCredential(clsMainM.GstApiUser, apiurlgetInfo)
            If result = "" Then
                Try
                    result = Convert.ToString(APIRespoins(apiurlgetInfo, "GET", Nothing))
                Catch

                End Try

                If result = "" Then
                    Exit Sub
                End If
            End If
            ' The body is expected to be a JSON array of rows; a body that can't be parsed throws
            ' into the catch below instead of reaching the Nothing test.
            dtSetting = JsonConvert.DeserializeObject(Of DataTable)(result)
            If IsNothing(dtSetting) Then
                MsgBox("Server Not Response. Please Check Internet Connection")
                Me.Close()
                Exit Sub
            End If
            ' SettingText makes a missing column or DBNull give an empty field rather than an
            ' exception.
            If dtSetting.Rows.Count <> 0 Then
                txtGstin.Text = SettingText(dtSetting.Rows(0), "GSTIN")
                txtUserName.Text = SettingText(dtSetting.Rows(0), "UserName")
                txtPassword.Text = SettingText(dtSetting.Rows(0), "Passwd")
                txtAuthToken.Text = SettingText(dtSetting.Rows(0), "AuthToken")
                txtTokenExp.Text = SettingText(dtSetting.Rows(0), "TokenExpiry")
            End If
            ' With no GSTIN on the server, the company's own number is offered as a default; this
            ' reads the first row of the company table.
            If txtGstin.Text.Equals("") Then
                Dim sql As String = "Select bstno from company"
                txtGstin.Text = pmsFillTable(sql, "").Rows(0)(0).ToString
            End If
        Catch ex As Exception
            MsgBox("E-Invoice setting could not be loaded. " + ex.Message)
        End Try
  
    End Sub

    Private Function IsEWayMode() As Boolean
        Return String.Equals(ApiMode, "EWAY", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Relabels every label, at any depth, whose text matches exactly; a label that differs by even
    ''' one space is left unchanged. The overload below does the recursion through child controls.
    ''' </summary>
    Private Sub SetLabelText(existingText As String, newText As String)
        For Each ctrl As Control In Me.Controls
            SetLabelText(ctrl, existingText, newText)
        Next
    End Sub

    Private Sub SetLabelText(control As Control, existingText As String, newText As String)
        If TypeOf control Is Label AndAlso control.Text = existingText Then
            control.Text = newText
        End If
        For Each child As Control In control.Controls
            SetLabelText(child, existingText, newText)
        Next
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal, and turns Nothing into
    ''' an empty string. For example, O'Neil becomes O''Neil.
    ''' </summary>
    Private Function SqlText(value As String) As String
        Return If(value, "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Reads only the first row of EWayApiSetting. Outside developer mode it also writes
    ''' TrialMode=0 to every row, so a trial flag left from an earlier session is cleared each time
    ''' the form opens.
    ''' </summary>
    Private Sub LoadEWaySetting()
        Try
            Me.Text = "E-Way Login"
            SetEWayLayout()
            SetLabelText("E-Invoice API  Setting", "E-Way API Setting")
            SetLabelText("User Name", "E-Way User Name")
            SetLabelText("Password", "E-Way Password")
            SetLabelText("Allow User to Access E-Invoice API.", "Allow User to Access E-Way API.")
            SetLabelText("App Key", "ASP Credential")

            ' In e-way mode the app key box only shows this note; SaveEWaySetting never reads it.
            txtAppKey.Text = "Shared with E-Invoice"
            dtSetting = pmsFillTable("Select * From EWayApiSetting", "")
            If dtSetting.Rows.Count > 0 Then
                txtGstin.Text = dtSetting.Rows(0)("GSTIN").ToString()
                txtUserName.Text = dtSetting.Rows(0)("UserName").ToString()
                txtPassword.Text = dtSetting.Rows(0)("Password").ToString()
                txtRePassword.Text = txtPassword.Text
                txtAuthToken.Text = dtSetting.Rows(0)("AuthToken").ToString()
                txtTokenExp.Text = dtSetting.Rows(0)("TokenExpiry").ToString()
            End If

            If txtGstin.Text.Equals("") Then
                txtGstin.Text = pmsFillTable("Select bstno from company", "").Rows(0)(0).ToString()
            End If

            ' Captured after the company default is applied, so unticking the trial box restores
            ' that GSTIN too.
            eWayProductionGstin = txtGstin.Text
            eWayProductionUserName = txtUserName.Text
            eWayProductionPassword = txtPassword.Text

            EnsureEWayTrialCheckBox()
            ' In developer mode the box is ticked in code, which fires CheckedChanged and fills
            ' the fields from the sandbox table; it is then disabled, so the user can't switch
            ' back to production.
            If IsEWayDeveloperMode() Then
                chkEWayTrial.Visible = True
                chkEWayTrial.Checked = True
                chkEWayTrial.Enabled = False
                chkEWayTrial.Text = "Trial Test (Sandbox - Developer Mode)"
            Else
                chkEWayTrial.Checked = False
                chkEWayTrial.Visible = False
                pmsRunQuery("Update EWayApiSetting Set TrialMode=0")
            End If
        Catch ex As Exception
            MsgBox("E-Way setting could not be loaded. " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the box only once, so repeated calls neither add duplicate controls nor attach the
    ''' handler twice. It starts hidden, and LoadEWaySetting decides whether to show it.
    ''' </summary>
    Private Sub EnsureEWayTrialCheckBox()
        If chkEWayTrial IsNot Nothing Then
            Return
        End If

        chkEWayTrial = New CheckBox()
        chkEWayTrial.Name = "chkEWayTrial"
        chkEWayTrial.Text = "Trial Test (Sandbox)"
        chkEWayTrial.AutoSize = True
        chkEWayTrial.Visible = False
        chkEWayTrial.Location = New Point(20, 286)
        AddHandler chkEWayTrial.CheckedChanged, AddressOf chkEWayTrial_CheckedChanged
        Me.Controls.Add(chkEWayTrial)
    End Sub

    ''' <summary>
    ''' Developer mode depends only on whether a file named errorlogA.txt exists in either of two
    ''' folders under the startup path.
    ''' </summary>
    Private Function IsEWayDeveloperMode() As Boolean
        Return System.IO.File.Exists(Application.StartupPath & "\errorlogA.txt") OrElse _
               System.IO.File.Exists(Application.StartupPath & "\OPERATION\errorlog\errorlogA.txt")
    End Function

    ''' <summary>
    ''' When ticked, the fields come from the first sandbox row, or from fixed literal values if
    ''' that table is empty. When unticked, the production values captured at load return, while
    ''' token and expiry are blanked rather than restored.
    ''' </summary>
    Private Sub chkEWayTrial_CheckedChanged(sender As Object, e As EventArgs)
        If chkEWayTrial.Checked Then
            Dim dtTrial As DataTable = pmsFillTable("Select * From EWayApiTestSetting", "")
            If dtTrial.Rows.Count > 0 Then
                txtGstin.Text = dtTrial.Rows(0)("GSTIN").ToString()
                txtUserName.Text = dtTrial.Rows(0)("UserName").ToString()
                txtPassword.Text = dtTrial.Rows(0)("Password").ToString()
                txtRePassword.Text = txtPassword.Text
                txtAuthToken.Text = dtTrial.Rows(0)("AuthToken").ToString()
                txtTokenExp.Text = dtTrial.Rows(0)("TokenExpiry").ToString()
            Else
                txtGstin.Text = "<SANDBOX_GSTIN>"
                txtUserName.Text = "<SANDBOX_USERNAME>"
                txtPassword.Text = "<SANDBOX_PASSWORD>"
                txtRePassword.Text = txtPassword.Text
                txtAuthToken.Text = ""
                txtTokenExp.Text = ""
            End If
        Else
            txtGstin.Text = eWayProductionGstin
            txtUserName.Text = eWayProductionUserName
            txtPassword.Text = eWayProductionPassword
            txtRePassword.Text = txtPassword.Text
            txtAuthToken.Text = ""
            txtTokenExp.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Widens the client area to 680 by 342 and moves the text boxes to x=150, so the longer e-way
    ''' labels, sized to 128 pixels, fit to their left. The side labels, grid and buttons shift
    ''' right to match.
    ''' </summary>
    Private Sub SetEWayLayout()
        Me.ClientSize = New Size(680, 342)
        txtUserName.Left = 150
        txtPassword.Left = 150
        txtRePassword.Left = 150
        txtGstin.Left = 150
        txtAppKey.Left = 150
        txtAuthToken.Left = 150
        txtSek.Left = 150
        txtTokenExp.Left = 150
        label16.Size = New Size(128, 16)
        label14.Size = New Size(128, 16)
        Label2.Size = New Size(128, 16)
        label13.Size = New Size(128, 16)
        label12.Size = New Size(128, 16)
        label11.Size = New Size(128, 16)
        label10.Size = New Size(128, 16)
        label9.Size = New Size(128, 16)
        Label22.Left = 307
        Label1.Left = 307
        Label23.Left = 307
        Label24.Left = 307
        Label3.Left = 365
        DGUser.Left = 365
        btnSaveLoginDetails.Left = 440
        Button2.Left = 550
    End Sub

    ''' <summary>
    ''' Validates the fields, then writes to the sandbox table or the production table depending on
    ''' the trial box. Each branch runs an UPDATE over all rows first and inserts a single row only
    ''' when the table is still empty. Saving clears the stored token and expiry, so a new token has
    ''' to be obtained for the changed credential.
    ''' </summary>
    Private Function SaveEWaySetting() As Boolean
        If txtPassword.Text <> txtRePassword.Text Then
            MsgBox("E-Way Password and Re-Password is Not Match.")
            txtRePassword.Text = ""
            txtRePassword.Select()
            Return False
        End If

        If txtGstin.Text = "" OrElse txtUserName.Text = "" OrElse txtPassword.Text = "" Then
            MsgBox("Please Fill All Required E-Way Values.")
            Return False
        End If

        Dim sqlU As String
        ' A box that was never created counts as production mode.
        Dim isTrial As Boolean = (chkEWayTrial IsNot Nothing AndAlso chkEWayTrial.Checked)
        If isTrial Then
            sqlU = "Update EWayApiTestSetting Set GSTIN='" & SqlText(txtGstin.Text) & "', " & _
                   "UserName='" & SqlText(txtUserName.Text) & "', " & _
                   "[Password]='" & SqlText(txtPassword.Text) & "', " & _
                   "AuthToken='', TokenExpiry=null, TrialMode=1"
            pmsRunQuery(sqlU)
            If pmsFillTable("Select * From EWayApiTestSetting", "").Rows.Count = 0 Then
                sqlU = "Insert Into EWayApiTestSetting (GSTIN,UserName,[Password],AuthToken,TokenExpiry,TrialMode) " & _
                       "Values ('" & SqlText(txtGstin.Text) & "','" & SqlText(txtUserName.Text) & "','" & SqlText(txtPassword.Text) & "','',null,1)"
                pmsRunQuery(sqlU)
            End If
            ' In trial mode the production table keeps its credentials but is flagged TrialMode=1.
            ' If that table is empty, a bare row carrying only the flag is inserted, so the flag
            ' is always there to be read.
            pmsRunQuery("Update EWayApiSetting Set TrialMode=1")
            If pmsFillTable("Select * From EWayApiSetting", "").Rows.Count = 0 Then
                pmsRunQuery("Insert Into EWayApiSetting (TrialMode) Values (1)")
            End If
        Else
            sqlU = "Update EWayApiSetting Set GSTIN='" & SqlText(txtGstin.Text) & "', " & _
                   "UserName='" & SqlText(txtUserName.Text) & "', " & _
                   "[Password]='" & SqlText(txtPassword.Text) & "', " & _
                   "AuthToken='', TokenExpiry=null, TrialMode=0"
            pmsRunQuery(sqlU)
            If pmsFillTable("Select * From EWayApiSetting", "").Rows.Count = 0 Then
                sqlU = "Insert Into EWayApiSetting (GSTIN,UserName,[Password],AuthToken,TokenExpiry,TrialMode) " & _
                       "Values ('" & SqlText(txtGstin.Text) & "','" & SqlText(txtUserName.Text) & "','" & SqlText(txtPassword.Text) & "','',null,0)"
                pmsRunQuery(sqlU)
            End If
        End If

        ' The allowed-operator list is saved with the same button; its return value is not used in
        ' this flow.
        fnSaveGridItem()
        MsgBox("E-Way Setting Saved.")
        Return True
    End Function

    ''' <summary>
    ''' Returns the group of the logged-in operator from the first matching Operator row; Load
    ''' accepts only 0 and 1. With no matching row, Rows(0) throws.
    ''' </summary>
    Function fnGetOperator()
        Dim sql As String
        sql = "SELECT   Operator.[group] FROM Operator Where  Operator.username ='" + SqlText(clsMainM.LoginOperator) + "'"
        Dim dtAllow As New DataTable
        dtAllow = pmsFillTable(sql, "")
        Return dtAllow.Rows(0).Item(0)

    End Function

    ''' <summary>
    ''' Binds all operators to DGUser ordered by group, then ticks the first column for each
    ''' operator whose Sno is in the server's allowed list. The indices assume a checkbox column at
    ''' index 0 ahead of the four bound columns, so Sno is at 1, UserName at 2, and the hidden
    ''' password and group at 3 and 4.
    ''' </summary>
    Function fnLoadeGridItem()
        Dim sql As String = ""
        sql = "SELECT  Operator.Sno, Operator.UserName, Operator.[password], Operator.[group] FROM Operator order by Operator.[group]; "

        Dim dt As New DataTable
        dt = pmsFillTable(sql, "")
        DGUser.DataSource = dt
        DGUser.Columns(1).Width = 28
        DGUser.Columns(2).Width = 120
        DGUser.Columns(3).Visible = False
        DGUser.Columns(4).Visible = False

        Dim apiurlA As String = clsMainM.apiUrl + "/api/AllowUser/" + clsMainM.RegistrationNo
        Dim allowedUserCodes As New List(Of Integer)
        Dim Result As String
        Try
            ' A failed or empty fetch leaves allowedUserCodes empty and allowedUsersRead False,
            ' which later stops fnSaveGridItem from posting.
            Result = Convert.ToString(APIRespoins(apiurlA, "GET", Nothing))
            If Result <> "" Then
                Dim myDeserializedObjList As List(Of Integer) = JsonConvert.DeserializeObject(Of List(Of Integer))(Result)
                If myDeserializedObjList IsNot Nothing Then
                    allowedUserCodes = myDeserializedObjList
                    allowedUsersRead = True
                End If
            End If
        Catch

        End Try

        ' Column 0 is made editable after binding so users can tick operators.
        DGUser.Columns(0).ReadOnly = False

        For Each row As DataGridViewRow In DGUser.Rows
            If allowedUserCodes.Contains(CInt(row.Cells("sno").Value)) Then
                row.Cells(0).Value = True
            End If
            ' Group 0 and 1 operators are always ticked and locked, since they are the groups
            ' allowed to open this form. For example, a group 1 operator missing from the server
            ' list still shows ticked and is posted on save.
            If row.Cells("group").Value = 0 Or row.Cells("group").Value = 1 Then
                row.Cells(0).Value = True
                row.Cells(0).ReadOnly = True
            End If
        Next

    End Function
    ''' <summary>
    ''' Posts each ticked row as a clsApiUser carrying Sno, user name and password. Returns 0 when
    ''' the list was never read or the post throws, and otherwise whatever APIRespoins returned; the
    ''' e-invoice save treats a Val of 0 or less as failure.
    ''' </summary>
    Function fnSaveGridItem()
        ' Unless the allowed users were read, the grid doesn't show them: saving it would drop them.
        If Not allowedUsersRead Then Return 0
        Dim lstAllow As New List(Of clsApiUser)
        Dim obj As clsApiUser
        Dim isSelect As Integer = 0
        For Each row As DataGridViewRow In DGUser.Rows
            If row.Cells(0).Value = True Then
                obj = New clsApiUser
                obj.operatorCode = row.Cells("sno").Value
                obj.username = row.Cells("UserName").Value
                obj.password = row.Cells("password").Value
                lstAllow.Add(obj)
            End If
        Next
        Dim apiurlA As String = clsMainM.apiUrl + "/api/AllowUserSave/" + clsMainM.RegistrationNo
        Dim result
        Try

            result = APIRespoins(apiurlA, "POST", lstAllow)
        Catch
            result = 0
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns a trimmed string for the column, or "" when the row, its table or the column is
    ''' absent or the value is DBNull. This lets server rows with varying columns be read.
    ''' </summary>
    Private Function SettingText(row As DataRow, columnName As String) As String
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains(columnName) OrElse IsDBNull(row(columnName)) Then
            Return ""
        End If
        Return row(columnName).ToString().Trim()
    End Function

    ''' <summary>
    ''' Reads the whole body as UTF-8 and disposes the stream; a missing response or stream gives
    ''' "". Closing the response itself is left to the caller.
    ''' </summary>
    Private Function ReadResponseText(response As WebResponse) As String
        If response Is Nothing Then
            Return ""
        End If
        Using responseStream As System.IO.Stream = response.GetResponseStream()
            If responseStream Is Nothing Then
                Return ""
            End If
            Using reader As New System.IO.StreamReader(responseStream, System.Text.Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the provider's ErrorDetails as compact JSON when the body is a JSON object with a
    ''' non-null ErrorDetails key, matched without regard to case. A body that isn't JSON, or has no
    ''' such key, falls back to the fixed message.
    ''' </summary>
    Private Function ProviderError(responseText As String) As String
        Try
            Dim json = JObject.Parse(responseText)
            Dim errors = json.GetValue("ErrorDetails", StringComparison.OrdinalIgnoreCase)
            If errors IsNot Nothing AndAlso errors.Type <> JTokenType.Null Then
                Return errors.ToString(Formatting.None)
            End If
        Catch
        End Try
        Return "TaxPro did not accept the supplied E-Invoice credentials."
    End Function

    ''' <summary>
    ''' Fills result from a response body and returns True only when Status is "1" and Data holds a
    ''' non-empty AuthToken. Data may arrive as an object or as a JSON string containing an object,
    ''' in which case the string is parsed a second time. Any parse error becomes the
    ''' unreadable-response message.
    ''' </summary>
    Private Function ParseSuccessfulToken(responseText As String, result As EInvoiceTokenValidationResult) As Boolean
        Try
            Dim json = JObject.Parse(responseText)
            Dim statusToken = json.GetValue("Status", StringComparison.OrdinalIgnoreCase)
            ' Status is compared as text, so a numeric 1 and the string "1" both pass, while "01"
            ' or true fail.
            If statusToken Is Nothing OrElse statusToken.ToString() <> "1" Then
                result.ErrorMessage = ProviderError(responseText)
                Return False
            End If

            Dim dataToken = json.GetValue("Data", StringComparison.OrdinalIgnoreCase)
            Dim data As JObject = TryCast(dataToken, JObject)
            If data Is Nothing AndAlso dataToken IsNot Nothing AndAlso dataToken.Type = JTokenType.String Then
                data = JObject.Parse(dataToken.ToString())
            End If
            If data Is Nothing Then
                result.ErrorMessage = "TaxPro returned an invalid token response."
                Return False
            End If

            Dim authToken = data.GetValue("AuthToken", StringComparison.OrdinalIgnoreCase)
            Dim tokenExpiry = data.GetValue("TokenExpiry", StringComparison.OrdinalIgnoreCase)
            result.AuthToken = If(authToken Is Nothing, "", authToken.ToString().Trim())
            result.TokenExpiry = If(tokenExpiry Is Nothing, "", tokenExpiry.ToString().Trim())

            If result.AuthToken = "" Then
                result.ErrorMessage = "TaxPro response did not contain an authentication token."
                Return False
            End If

            ' A missing expiry is filled with the local time six hours ahead in yyyy-MM-dd
            ' HH:mm:ss form; for example, a token received at 09:15 gets 15:15 the same day.
            If result.TokenExpiry = "" Then
                result.TokenExpiry = DateTime.Now.AddHours(6).ToString("yyyy-MM-dd HH:mm:ss")
            End If
            Return True
        Catch
            result.ErrorMessage = "TaxPro returned an unreadable token response."
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks the configured provider servers, in order, for a token, using the ASP id and password
    ''' from the loaded server row plus the candidate's GSTIN, user name and password. A normal
    ''' reply ends the loop with either a token or the parsed error, and so does an error reply
    ''' below 500. Only a reply of 500 or more, or a failed connection, moves on to the next server;
    ''' when every server fails, the connection message is returned. Nothing is written anywhere.
    ''' </summary>
    Private Function ValidateCredentialsBeforeServerSave(candidate As clsLogin) As EInvoiceTokenValidationResult
        Dim result As New EInvoiceTokenValidationResult()
        ' Without a loaded server row there is no ASP credential, so the check fails before any
        ' network call. This also blocks saving whenever Load could not read the server setting.
        If dtSetting Is Nothing OrElse dtSetting.Rows.Count = 0 Then
            result.ErrorMessage = "The existing server setting is unavailable, so the current data was not changed. Please update the central API before adding a new licence credential."
            Return result
        End If

        Dim settingRow As DataRow = dtSetting.Rows(0)
        Dim aspId As String = SettingText(settingRow, "AspUserId")
        Dim aspPassword As String = SettingText(settingRow, "AspPassword")
        If aspId = "" OrElse aspPassword = "" Then
            result.ErrorMessage = "The ASP credential was not returned by the current server, so the existing setting was not changed."
            Return result
        End If

        Dim servers As String() = clsMainM.TaxProServers
        Dim lastError As String = "TaxPro servers did not respond."
        ' TLS 1.2 is added to the protocols already enabled, for the whole process, rather than
        ' replacing them.
        ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12

        For Each server As String In servers
            ' Every value is URL-escaped. The GSTIN and user name are trimmed, but the password is
            ' sent exactly as typed, so leading or trailing spaces in it count.
            Dim Url As String = server & "/eivital/dec/v1.04/auth?aspid=" & Uri.EscapeDataString(aspId) _
                & "&password=" & Uri.EscapeDataString(aspPassword) _
                & "&Gstin=" & Uri.EscapeDataString(candidate.GSTIN.Trim()) _
                & "&user_name=" & Uri.EscapeDataString(candidate.UserName.Trim()) _
                & "&eInvPwd=" & Uri.EscapeDataString(candidate.Passwd)
            Try
                Dim request As HttpWebRequest = HttpWebRequest.Create(Url)
                request.Method = "GET"
                request.ContentType = "application/json"
                ' Each server gets 20 seconds for the response and 20 for each read, so one
                ' unresponsive server can hold the form that long before the next is tried.
                request.Timeout = 20000
                request.ReadWriteTimeout = 20000
                request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
                Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                    Dim responseText = ReadResponseText(response)
                    If ParseSuccessfulToken(responseText, result) Then
                        result.Success = True
                    End If
                    Return result
                End Using
            Catch ex As WebException
                Dim providerResponse = TryCast(ex.Response, HttpWebResponse)
                If providerResponse IsNot Nothing Then
                    Dim responseText As String = ReadResponseText(providerResponse)
                    ' The status is taken before the error response is closed. A code below 500
                    ' means the server answered and refused the request, so another server would
                    ' give the same answer.
                    Dim statusCode As Integer = CType(providerResponse.StatusCode, Integer)
                    providerResponse.Close()
                    If statusCode < 500 Then
                        result.ErrorMessage = ProviderError(responseText)
                        Return result
                    End If
                End If
                lastError = "TaxPro connection failed. The existing setting was not changed."
            Catch
                lastError = "TaxPro connection failed. The existing setting was not changed."
            End Try
        Next

        result.ErrorMessage = lastError
        Return result
    End Function

    ''' <summary>
    ''' Posts the token and expiry as a two-element string array to this registration's values
    ''' endpoint, trying at most twice. A reply counts as saved when Val reads a positive leading
    ''' number, so "1" or "3 rows" pass while "", "0" or "error" fail.
    ''' </summary>
    Private Function SaveGeneratedToken(authToken As String, tokenExpiry As String) As Boolean
        Dim data(1) As String
        data(0) = authToken
        data(1) = tokenExpiry
        Dim apiurl As String = clsMainM.apiUrl + "/api/values/" + clsMainM.RegistrationNo
        For attempt As Integer = 1 To 2
            Dim result As String = Convert.ToString(APIRespoins(apiurl, "POST", data))
            If Val(result) > 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Re-posts the GSTIN, user name and password from the row loaded at startup, then that row's
    ''' token and expiry if it had a token. Returns False when there was no row, when any of the
    ''' three credential fields is blank, or when a post fails, so the caller can tell the user that
    ''' restoration wasn't confirmed. A row without a token counts as restored once the credential
    ''' post succeeds.
    ''' </summary>
    Private Function RestorePreviousServerSetting(previousRow As DataRow) As Boolean
        If previousRow Is Nothing Then
            Return False
        End If
        Dim restore As New clsLogin()
        restore.LicNo = clsMainM.RegistrationNo
        restore.GSTIN = SettingText(previousRow, "GSTIN")
        restore.UserName = SettingText(previousRow, "UserName")
        restore.Passwd = SettingText(previousRow, "Passwd")
        If restore.GSTIN = "" OrElse restore.UserName = "" OrElse restore.Passwd = "" Then
            Return False
        End If
        Dim result As String = Convert.ToString(APIRespoins(clsMainM.apiUrl + "/api/Values", "POST", restore))
        If Val(result) <= 0 Then
            Return False
        End If
        Dim previousToken As String = SettingText(previousRow, "AuthToken")
        Dim previousExpiry As String = SettingText(previousRow, "TokenExpiry")
        If previousToken <> "" Then
            Return SaveGeneratedToken(previousToken, previousExpiry)
        End If
        Return True
    End Function

    ''' <summary>
    ''' The e-invoice save runs in a fixed order: check the fields locally, get a token from the
    ''' provider, post the credential, post the token, then post the operator list. The token is
    ''' obtained before anything is written, so rejected credentials never replace the stored ones.
    ''' </summary>
    Private Sub btnSaveLoginDetails_Click(sender As Object, e As EventArgs) Handles btnSaveLoginDetails.Click
        If IsEWayMode() Then SaveEWaySetting() : Exit Sub
        If txtPassword.Text <> txtRePassword.Text Then
            MsgBox("Password and Re-Password is Not Match.")
            txtRePassword.Text = ""
            txtRePassword.Select()
            Exit Sub
        End If
        Dim loginPara As New clsLogin
        loginPara.LicNo = clsMainM.RegistrationNo
        loginPara.GSTIN = txtGstin.Text
        loginPara.UserName = txtUserName.Text
        loginPara.Passwd = txtPassword.Text
        ' The licence number comes from clsMainM.RegistrationNo, not from the form, so an empty
        ' one can't be corrected on this screen.
        If loginPara.LicNo = "" Then
            MsgBox("Lic No is Missing.")
        ElseIf loginPara.GSTIN = "" Or loginPara.UserName = "" Or loginPara.Passwd = "" Then
            MsgBox("Please Fill All Requrid Value.")
        Else
            Dim validation = ValidateCredentialsBeforeServerSave(loginPara)
            If Not validation.Success Then
                MessageBox.Show(validation.ErrorMessage, "E-Invoice Setting", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            ' The row is captured before posting. dtSetting is never reloaded after a save, so it
            ' still holds the server state from when the form opened.
            Dim previousRow As DataRow = Nothing
            If dtSetting IsNot Nothing AndAlso dtSetting.Rows.Count > 0 Then
                previousRow = dtSetting.Rows(0)
            End If
            Dim apiurl As String = clsMainM.apiUrl + "/api/Values"
            Dim Result As String = Convert.ToString(APIRespoins(apiurl, "POST", loginPara))
            If Val(Result) <= 0 Then
                MsgBox("Token was verified, but the central server did not save the credential. Existing server data was not changed.")
                Exit Sub
            End If

            ' The new credential is already on the server at this point, so a failed token save
            ' would leave it without a stored token; that is why the earlier row is restored.
            If Not SaveGeneratedToken(validation.AuthToken, validation.TokenExpiry) Then
                Dim restoreMessage As String = If(RestorePreviousServerSetting(previousRow), "The previous setting was restored.", "Automatic restoration could not be confirmed; please contact support before retrying.")
                MessageBox.Show("The generated token could not be saved on the central server. " & restoreMessage, "E-Invoice Setting", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            ' The fields are updated only after both posts succeed, so any earlier exit leaves the
            ' form showing the old token.
            txtAuthToken.Text = validation.AuthToken
            txtTokenExp.Text = validation.TokenExpiry
            ' fnSaveGridItem also returns 0 when the allowed list was never read, so this warning
            ' can appear even though credential and token were both saved.
            If Val(Convert.ToString(fnSaveGridItem())) <= 0 Then
                MessageBox.Show("Credential and token were saved successfully, but user-access selection could not be saved.", "E-Invoice Setting", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            MsgBox("Save Success. Token generated and verified before the setting was changed.")
        End If
    End Sub

    Private Sub btnAuthToken_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs)
        Dim apiurl As String = clsMainM.apiUrl + "/api/values/" + clsMainM.RegistrationNo
        Dim Data(1) As String
        Data(0) = "erererer"

        Data(1) = "05/05/2022"
        MsgBox(APIRespoins(apiurl, "POST", Data))

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Any failure to open the help file, not only a missing file, is reported as File Not Found.
    ''' </summary>
    Private Sub BtnHelp_Click(sender As Object, e As EventArgs) Handles BthHelp.Click
        Try
            Help.ShowHelp(Me, My.Application.Info.DirectoryPath & "\PMS E-Invoice API Help.pdf", HelpNavigator.Find, "")
        Catch ex As Exception
            MsgBox("File Not Found.")
        End Try
    End Sub

    Private Sub txtUserName_TextChanged(sender As Object, e As EventArgs) Handles txtUserName.TextChanged

    End Sub


End Class
