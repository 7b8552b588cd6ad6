''' <summary>
''' The application's licence as its licence manager holds it. The licence manager is the
''' application's own class: the window binds to its properties (LicenseName, PSQUID,
''' ExpiryDateUtc, LastAuthenticatedUtc, EvaluationDaysDescription, SiteLicenseFailReason) and has
''' its RequestFeaturesDelegate describe FeaturesCode and LicenseType.
''' </summary>
Partial Public Class LicenseDetailsWindow

    Public Sub New(licenseManager As ComponentModel.INotifyPropertyChanged, appDetails As LicensedAppDetails)
        InitializeComponent()
        DataContext = licenseManager
        ApplicationText.Text = $"{appDetails?.ApplicationTitle} ({appDetails?.AppProductId})"
        If licenseManager Is Nothing Then Exit Sub
        ' The application's class is not known here: its members are bound late.
        Dim manager As Object = licenseManager
        Dim features As New RequestFeaturesEventArgs(manager.FeaturesCode, CType(manager.LicenseType, LicenseTypeEnum))
        Dim describe As [Delegate] = manager.RequestFeaturesDelegate
        describe?.DynamicInvoke(Me, features)
        LicenseTypeText.Text = If(features.LicenseTypeInfo > "", features.LicenseTypeInfo, features.LicenseType.ToString)
        FeaturesText.Text = features.Features
    End Sub

End Class
