' Holds an empty Main and the IRN-cancel request and response shapes; FrmDeleteIRN serializes
' ReqPlCancelIRN, whose property names become the JSON keys.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web.Script.Serialization
Imports System.Net.WebClient
Imports Newtonsoft.Json
Imports RestSharp
Imports System.Convert
Imports System.Security.Cryptography


Public Module programm
    Sub Main()

    End Sub

End Module

Public Class RespPlCancelIRN

    Public Property Irn As String
    Public Property CancelDate As String
End Class

Public Class ReqPlCancelIRN
    Public Property Irn As String
    Public Property CnlRsn As String
    Public Property CnlRem As String
End Class
