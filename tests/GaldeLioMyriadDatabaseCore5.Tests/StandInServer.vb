Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The SQL Server stand-in as its users start it (<c>mono SqlServerStandIn.exe &lt;port&gt; &lt;dataFolder&gt;</c>),
''' on a free loopback port with a new data folder; stopped and removed at the end.
''' </summary>
Public Class StandInServer
    Implements IDisposable

    Private ReadOnly _Process As Process

    Public ReadOnly Property Port As Integer
    Public ReadOnly Property DataFolder As String

    Public Sub New()
        DataFolder = Path.Combine(Path.GetTempPath(), "SqlServerStandIn-" & Guid.NewGuid().ToString("N"))
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()

        Dim exe As String = GetType(SqlServerStandIn.Program).Assembly.Location
        _Process = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {Port} ""{DataFolder}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim line As String = _Process.StandardOutput.ReadLine()
        If line Is Nothing OrElse Not line.Contains("listening") Then Throw New InvalidOperationException("The stand-in did not start: " & line)
    End Sub

    ''' <summary>A connection string for the stand-in, as the product's settings would hold it.</summary>
    Public Function ConnectionString(Optional database As String = Nothing) As String
        Dim text As String = $"Data Source=127.0.0.1,{Port};User ID=sa;Password=any;Connect Timeout=10"
        If database IsNot Nothing Then text &= $";Initial Catalog={database}"
        Return text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlConnection.ClearAllPools()
        _Process.Kill()
        _Process.WaitForExit()
        Directory.Delete(DataFolder, True)
    End Sub

End Class
