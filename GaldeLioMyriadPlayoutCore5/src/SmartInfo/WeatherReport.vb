Namespace SmartInfo.Weather

    ''' <summary>
    ''' The weather at the station's location, as the Smart Info tiles show it.
    ''' </summary>
    <DataContract>
    Public Class WeatherReport
        <DataMember> Public Property Location As String = ""
        <DataMember> Public Property Summary As String = ""
        <DataMember> Public Property TemperatureCelsius As Double
        <DataMember> Public Property ReportDateTimeUtc As Date
    End Class

End Namespace
