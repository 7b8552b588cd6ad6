''' <summary>
''' How an application licence is held: by a site licence server, an evaluation, a licence on
''' this machine, or none.
''' </summary>
Public Enum LicenseTypeEnum
    None = 0
    SiteLicense
    EvaluationLicense
    LocalLicense
End Enum

''' <summary>
''' The licensed application, as the licence windows name it.
''' </summary>
Public Class LicensedAppDetails
    Public Property AppProductId As Integer
    Public Property ApplicationTitle As String
    Public Property AppAssemblyName As String
End Class
