Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Security.Cryptography

''' <summary>
''' The general helpers that 006's commands, settings and licence cache rest on.
''' </summary>
Public Class GeneralTests

    <Fact>
    Public Async Function AnUnreachableSqlServerIsShownToTheUserUnlessSilent() As Task
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim server As String = $"127.0.0.1,{CType(listener.LocalEndpoint, Net.IPEndPoint).Port}"
        listener.Stop()
        Dim shown As New Concurrent.ConcurrentQueue(Of String)
        ___BRDebug.ShowError = Sub(text) shown.Enqueue(text)
        Try
            Dim sql As New SqlConnectionSettings($"Data Source={server};User ID=sa;Password=x")
            Assert.False(Await sql.TestServerConnectionAsync(2, True))
            Assert.DoesNotContain(shown, Function(text) text.Contains(server))
            Assert.False(Await sql.TestServerConnectionAsync(2, False))
            Assert.StartsWith($"Error connecting to the SQL Server '{server}': ", Assert.Single(shown, Function(text) text.Contains(server)))
        Finally
            ___BRDebug.ShowError = Nothing
        End Try
    End Function

    <Fact>
    Public Sub ParseDateReadsIsoAndRelativeForms()
        Assert.Equal(New Date(2018, 1, 30, 10, 0, 0), ParseDate("2018-01-30T10:00:00"))
        Assert.Equal(Date.Today.AddDays(1), ParseDate("nowday+1"))
        Assert.Equal(Date.Today.AddDays(1).AddHours(Date.Now.Hour + 3), ParseDate("NowDay+1NowHour+3"))
        Assert.Equal(Date.Today.AddDays(-1).Add(New TimeSpan(11, 59, 59)), ParseDate("nowday-1T11:59:59"))
        Assert.Equal(Date.MinValue, ParseDate("tomorrow"))
    End Sub

    <Fact>
    Public Sub ToRangeKeepsAnIntegerWithinItsBounds()
        Assert.Equal(0, (-5).ToRange(0, 10))
        Assert.Equal(10, 12.ToRange(0, 10))
        Assert.Equal(7, 7.ToRange(0, 10))
    End Sub

    <Fact>
    Public Sub ReadSettingFromXmlReadsFromAnElement()
        Dim x As XElement = <smartDisplay><fillWith>Text</fillWith><text><fontSize>20</fontSize></text></smartDisplay>
        Assert.Equal(DayOfWeek.Monday, ReadSettingFromXml(x, "fillWith", DayOfWeek.Monday))
        Assert.Equal(20, ReadSettingFromXml(x, "text/fontSize", 12))
        Assert.Equal("none", ReadSettingFromXml(x, "missing", "none"))
    End Sub

    <Fact>
    Public Sub Simple3DesReadsBackOnlyWithItsKey()
        Dim text As String = "<siteLicense><authData>abc</authData></siteLicense>"
        Dim encrypted As String = New Simple3Des("BRLicensing-host").EncryptData(text)
        Assert.NotEqual(text, encrypted)
        Assert.Equal(text, New Simple3Des("BRLicensing-host").DecryptData(encrypted))
        Dim withOtherKey As String = Nothing
        Try
            withOtherKey = New Simple3Des("BRLicensing-other").DecryptData(encrypted)
        Catch ex As CryptographicException
        End Try
        Assert.NotEqual(text, withOtherKey)
    End Sub

    <Fact>
    Public Sub TrulyObservableCollectionTellsOfChangesInsideItems()
        Dim item As New ProgressItem("b")
        Dim items As New TrulyObservableCollection(Of ProgressItem)({New ProgressItem("a"), item})
        Dim changedItems As New List(Of Object)
        Dim collectionChanges As New List(Of NotifyCollectionChangedEventArgs)
        AddHandler items.ItemPropertyChangedEvent, Sub(s, e) changedItems.Add(s)
        AddHandler items.CollectionChanged, Sub(s, e) collectionChanges.Add(e)

        item.Progress = 50
        Assert.Same(item, Assert.Single(changedItems))
        Assert.IsType(Of TrulyObservableCollection(Of ProgressItem).NotifyCollectionItemPropertyChangedEventArgs)(Assert.Single(collectionChanges))

        items.Add(New ProgressItem("c"))
        Assert.IsNotType(Of TrulyObservableCollection(Of ProgressItem).NotifyCollectionItemPropertyChangedEventArgs)(collectionChanges.Last())
    End Sub

    <Fact>
    Public Sub AddRangeAddsToAnObservableCollectionInOrder()
        Dim items As New ObjectModel.ObservableCollection(Of Integer) From {1}
        Dim changes As Integer = 0
        AddHandler items.CollectionChanged, Sub(s, e) changes += 1
        items.AddRange({2, 3})
        items.AddRange(Nothing)
        Assert.Equal({1, 2, 3}, items)
        Assert.Equal(2, changes)
    End Sub

End Class
