''' <summary>
''' An operator allowed to use the API, serialized to JSON for the central API: the property names
''' are its keys.
''' </summary>
Public Class clsApiUser
    Public Property username As String
    Public Property password As String
    Public Property operatorCode As Integer
    Public Property RegistrationNo As String
End Class

''' <summary>
''' The E-Invoice portal credential of a registration, serialized to JSON for the central API.
''' </summary>
Public Class clsLogin
    Public Property LicNo As String
    Public Property GSTIN As String
    Public Property UserName As String
    Public Property Passwd As String
End Class
