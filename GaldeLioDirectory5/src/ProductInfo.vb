''' <summary>
''' The licensed product of the program that opens the directory; its ApplicationName is written
''' with each event.
''' </summary>
Public Class ProductInfo

    Public Sub New(licenseName As String, licenseId As String, applicationName As String, productId As Integer)
        Me.LicenseName = licenseName
        Me.LicenseId = licenseId
        Me.ApplicationName = applicationName
        Me.ProductId = productId
    End Sub

    Public ReadOnly Property LicenseName As String
    Public ReadOnly Property LicenseId As String
    Public ReadOnly Property ApplicationName As String
    Public ReadOnly Property ProductId As Integer

End Class
