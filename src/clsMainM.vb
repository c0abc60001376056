''' <summary>
''' What the host program hands the library, and where the API calls go. The central API's base URL
''' (GstApiUrl) and TaxPro's servers (TaxProServers, comma-separated) come from the host program's
''' appSettings.
''' </summary>
Public Module clsMainM
    Public RegistrationNo As String = ""
    Public LoginOperator As String = ""
    Public invno As String = ""
    Public returnData As String = ""
    Public GstApiUser As clsApiUser
    Public apiUrl As String = Configuration.ConfigurationManager.AppSettings("GstApiUrl")
    Public TaxProServers As String() = If(Configuration.ConfigurationManager.AppSettings("TaxProServers"),
        "https://einvapi.charteredinfo.com,https://einvapimum1.charteredinfo.com,https://einvapidel2.charteredinfo.com").Split(","c)
End Module

''' <summary>
''' The period the host sets before a check (cDt1, cDt2), and the same period as the text
''' yyyy/MM/dd (P_Dt1, P_Dt2).
''' </summary>
Public Module JK_ModCommonForAll
    Public P_Dt1 As String = ""
    Public P_Dt2 As String = ""
    Public cDt1 As Date
    Public cDt2 As Date
End Module
