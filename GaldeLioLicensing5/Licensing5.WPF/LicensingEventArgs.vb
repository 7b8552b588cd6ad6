''' <summary>
''' The background reauthentication failed for good: why.
''' </summary>
Public Class BackgroundReauthenticationFailedEventArgs
    Inherits EventArgs

    Private ReadOnly _Exception As Exception

    Public Sub New(exception As Exception)
        _Exception = exception
    End Sub

    Public ReadOnly Property Exception As Exception
        Get
            Return _Exception
        End Get
    End Property
End Class

''' <summary>
''' Asks the application to describe a licence's features code: it fills LicenseTypeInfo and
''' Features for the licence windows to show.
''' </summary>
Public Class RequestFeaturesEventArgs
    Inherits EventArgs

    Public Sub New(featuresCode As String, licenseType As LicenseTypeEnum)
        Me.FeaturesCode = If(featuresCode, "")
        Me.LicenseType = licenseType
    End Sub

    Public ReadOnly Property FeaturesCode As String
    Public ReadOnly Property LicenseType As LicenseTypeEnum
    Public Property LicenseTypeInfo As String = ""
    Public Property Features As String = ""
End Class
