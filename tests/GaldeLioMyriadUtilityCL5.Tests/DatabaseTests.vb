''' <summary>
''' The choice of the database on the server, and its opening (008-1).
''' </summary>
Public Class DatabaseTests
    Implements IClassFixture(Of MyriadServer)

    ''' <summary>
    ''' A class fixture, so databases created in this test remain on the server for its later runs.
    ''' </summary>
    Private ReadOnly _Server As MyriadServer

    Public Sub New(server As MyriadServer)
        _Server = server
    End Sub

    <Fact>
    Public Sub DatabaseIsChosenByNameOrAsTheOnlyOneAndOpened()
        ' With no database on the server, the run exits 255 and lists none.
        Dim run = RunUtility(_Server.Folder, "/action=ExportLog", "/Profile=Test", "/silent")
        Assert.Equal(255, run.ExitCode)
        Assert.Contains("Exit: You need to specify which database to open", run.Output)
        Assert.DoesNotContain("Available databases", run.Output)

        _Server.CreateMyriadDatabase("Alpha")
        ' Plain has none of the utility's tables; it is not counted, so Alpha is opened as the
        ' only one and Plain is left out of the list below.
        _Server.Execute("master", "CREATE DATABASE [Plain]")
        run = RunUtility(_Server.Folder, "/action=ExportLog", "/Profile=Test", "/silent")
        Assert.Contains("Opening database: 'Alpha'", run.Output)
        Assert.Contains("Action: ExportLog", run.Output)

        run = RunUtility(_Server.Folder, "/action=ExportLog", "/Profile=Test", "/Database=NoSuch", "/silent")
        Assert.Equal(255, run.ExitCode)
        Assert.Contains("Exit: The database you specified 'NoSuch' could not be found", run.Output)

        ' Named explicitly, Plain is found but fails to open.
        run = RunUtility(_Server.Folder, "/action=ExportLog", "/Profile=Test", "/Database=Plain", "/silent")
        Assert.Equal(255, run.ExitCode)
        Assert.Contains("Exit: The Database could not be opened", run.Output)

        _Server.CreateMyriadDatabase("Beta")
        ' With two usable databases and no name, the run exits and lists both.
        run = RunUtility(_Server.Folder, "/action=ExportLog", "/Profile=Test", "/silent")
        Assert.Equal(255, run.ExitCode)
        Assert.Contains("Available databases: ""Alpha"", ""Beta""", run.Output)
        run = RunUtility(_Server.Folder, "/action=ExportLog", "/Profile=Test", "/Database=Beta", "/silent")
        Assert.Contains("Opening database: 'Beta'", run.Output)
        Assert.Contains("Action: ExportLog", run.Output)
    End Sub

End Class
