Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The library's entry point for the PMS program: it hands over the registration, the database and
''' the logged-in operator.
''' </summary>
Public Class clsMain
    ''' <summary>
    ''' The registration and operator go into clsMainM and the connection string into
    ''' pmsConnectionString. These are module-wide, so a second clsMain replaces them for every
    ''' caller. All three are set before fnLodeGstApiUser runs.
    ''' </summary>
    Public Sub New(RegistrationNo As String, ConnectionString As String, LoginOperator As String)
        clsMainM.RegistrationNo = RegistrationNo
        pmsConnectionString = ConnectionString
        clsMainM.LoginOperator = LoginOperator
        fnLodeGstApiUser()
    End Sub

    ''' <summary>
    ''' Cancels an IRN at TaxPro with this registration's setting from the central API. Returns 1
    ''' when it is cancelled (its Einvoice row is then deleted), else 0.
    ''' </summary>
    Public Function fnDeleteIRN(json As String) As Integer
        Dim apiurlgetInfo As String = clsMainM.apiUrl + "/api/GetData/" + clsMainM.RegistrationNo
        Dim result As String = getGstEInvoicePortalAccessCredential(clsMainM.GstApiUser, apiurlgetInfo)
        Try
            ' An empty reply from the credential lookup falls back to a plain GET on the same
            ' address. An exception here or while parsing the settings ends in the final Return 0.
            If result = "" Then result = Convert.ToString(APIRespoins(apiurlgetInfo, "GET", Nothing))
            Dim dtSetting As DataTable = JsonConvert.DeserializeObject(Of DataTable)(result)
            ' Without a setting row no server is tried, and only row 0 is ever used.
            If dtSetting Is Nothing OrElse dtSetting.Rows.Count = 0 Then Return 0
            Dim row As DataRow = dtSetting.Rows(0)
            ' Servers are tried in TaxProServers order. A request that throws moves on to the next
            ' server, but the first server that replies decides the result: a Status other than
            ' "1" returns 0 without trying the rest.
            For Each server As String In clsMainM.TaxProServers
                Dim url As String = server & "/eicore/dec/v1.03/Invoice/Cancel?aspid=" & Uri.EscapeDataString(row("AspUserId").ToString()) _
                    & "&password=" & Uri.EscapeDataString(row("AspPassword").ToString()) _
                    & "&Gstin=" & Uri.EscapeDataString(row("GSTIN").ToString()) _
                    & "&AuthToken=" & Uri.EscapeDataString(row("AuthToken").ToString()) _
                    & "&user_name=" & Uri.EscapeDataString(row("UserName").ToString())
                Dim reply As String
                Try
                    Using client As New Net.WebClient
                        client.Headers(Net.HttpRequestHeader.ContentType) = "application/json"
                        reply = client.UploadString(url, "POST", json)
                    End Using
                Catch
                    Continue For
                End Try
                Dim answer As JObject = JObject.Parse(reply)
                If answer("Status").ToString() <> "1" Then Return 0
                Dim data As JToken = answer("Data")
                ' Data may hold the result as a JSON string or as an object; both give the same
                ' RespPlCancelIRN.
                Dim cancelled As RespPlCancelIRN = If(data.Type = JTokenType.String, JsonConvert.DeserializeObject(Of RespPlCancelIRN)(data.ToString()), data.ToObject(Of RespPlCancelIRN)())
                ' The row is deleted by the Irn the reply returns, not by a value read from json.
                ' If the delete throws, the outer Catch makes the result 0, even though the reply
                ' already had Status 1.
                Using con As New OleDb.OleDbConnection(pmsConnectionString)
                    Using cmd As New OleDb.OleDbCommand("Delete From Einvoice Where Irn = ?", con)
                        cmd.Parameters.AddWithValue("@Irn", cancelled.Irn)
                        con.Open()
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                Return 1
            Next
        Catch
        End Try
        ' Reached when every server throws, or after any error caught above.
        Return 0
    End Function
End Class
