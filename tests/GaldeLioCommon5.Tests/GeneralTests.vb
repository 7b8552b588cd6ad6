Imports System.Collections.Specialized
Imports System.Security.Cryptography

''' <summary>
''' The general helpers that 006's start (its errors shown), licence cache and media item editor rest on.
''' </summary>
Public Class GeneralTests

    <Fact>
    Public Async Function AnUnreachableSqlServerIsShownToTheUserUnlessSilent() As Task
        ' A port taken and released at once gives a SQL Server address where nothing answers.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim server As String = $"127.0.0.1,{CType(listener.LocalEndpoint, Net.IPEndPoint).Port}"
        listener.Stop()
        Dim shown As New Concurrent.ConcurrentQueue(Of String)
        ' ShowError is a shared hook. The test captures messages through it and resets it in
        ' Finally so other tests are not affected.
        ___BRDebug.ShowError = Sub(text) shown.Enqueue(text)
        Try
            Dim sql As New SqlConnectionSettings($"Data Source={server};User ID=sa;Password=x")
            ' With True as the second argument the failure is silent, and no message naming the
            ' server is shown.
            Assert.False(Await sql.TestServerConnectionAsync(2, True))
            Assert.DoesNotContain(shown, Function(text) text.Contains(server))
            Assert.False(Await sql.TestServerConnectionAsync(2, False))
            ' Without the silent flag, exactly one message names the server, and it begins with
            ' the fixed error prefix followed by the server address.
            Assert.StartsWith($"Error connecting to the SQL Server '{server}': ", Assert.Single(shown, Function(text) text.Contains(server)))
        Finally
            ___BRDebug.ShowError = Nothing
        End Try
    End Function

    <Fact>
    Public Sub Simple3DesReadsBackOnlyWithItsKey()
        Dim text As String = "<siteLicense><authData>abc</authData></siteLicense>"
        ' The ciphertext must differ from the text and must decrypt back to it with the same key
        ' string.
        Dim encrypted As String = New Simple3Des("BRLicensing-host").EncryptData(text)
        Assert.NotEqual(text, encrypted)
        Assert.Equal(text, New Simple3Des("BRLicensing-host").DecryptData(encrypted))
        Dim withOtherKey As String = Nothing
        ' Decrypting with another key may throw CryptographicException or may return other text.
        ' Either outcome passes, since the only requirement is that the result does not equal the
        ' original.
        Try
            withOtherKey = New Simple3Des("BRLicensing-other").DecryptData(encrypted)
        Catch ex As CryptographicException
        End Try
        Assert.NotEqual(text, withOtherKey)
    End Sub

    <Fact>
    Public Sub TrulyObservableCollectionTellsOfChangesInsideItems()
        Dim item As New ProgressItem("b")
        ' The collection starts with two items, and only the second one is changed.
        Dim items As New TrulyObservableCollection(Of ProgressItem)({New ProgressItem("a"), item})
        Dim changedItems As New List(Of Object)
        Dim collectionChanges As New List(Of NotifyCollectionChangedEventArgs)
        AddHandler items.ItemPropertyChangedEvent, Sub(s, e) changedItems.Add(s)
        AddHandler items.CollectionChanged, Sub(s, e) collectionChanges.Add(e)

        ' Changing a property inside an item raises ItemPropertyChangedEvent with the item as
        ' sender. It also raises one CollectionChanged whose arguments are the item-property
        ' subtype.
        item.Progress = 50
        Assert.Same(item, Assert.Single(changedItems))
        Assert.IsType(Of TrulyObservableCollection(Of ProgressItem).NotifyCollectionItemPropertyChangedEventArgs)(Assert.Single(collectionChanges))

        ' Adding an item raises an ordinary CollectionChanged rather than the item-property
        ' subtype.
        items.Add(New ProgressItem("c"))
        Assert.IsNotType(Of TrulyObservableCollection(Of ProgressItem).NotifyCollectionItemPropertyChangedEventArgs)(collectionChanges.Last())
    End Sub

End Class
