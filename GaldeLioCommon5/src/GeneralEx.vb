''' <summary>
''' File helpers.
''' </summary>
Public Module GeneralEx

    ''' <summary>
    ''' Deletes the file, on a local disk or a (DFS) network share alike; throws when it can't.
    ''' </summary>
    Public Sub DFSDelete(fileName As String)
        IO.File.Delete(fileName)
    End Sub

End Module
