Imports System.IO

''' <summary>
''' A part of an upload read from a file, which reports to the progress object how much of the
''' file has been written, under its own caption.
''' </summary>
Public Class ProgressStreamContent
    Inherits Net.Http.HttpContent

    Private Const BufferSize As Integer = 81920

    Private ReadOnly _FilePath As String
    Private ReadOnly _Progress As ProgressClass
    Private ReadOnly _Caption As String

    Public Sub New(filePath As String, progress As ProgressClass, caption As String)
        _FilePath = filePath
        _Progress = progress
        _Caption = caption
    End Sub

    Protected Overrides Async Function SerializeToStreamAsync(stream As Stream, context As Net.TransportContext) As Task
        Using source As New FileStream(_FilePath, FileMode.Open, FileAccess.Read, FileShare.Read, BufferSize, True)
            If _Progress IsNot Nothing Then
                _Progress.CurrentActionCaption = _Caption
                _Progress.CurrentActionProgress = 0
            End If

            Dim buffer(BufferSize - 1) As Byte
            Dim written As Long
            Do
                Dim count As Integer = Await source.ReadAsync(buffer, 0, buffer.Length)
                If count = 0 Then Exit Do
                Await stream.WriteAsync(buffer, 0, count)
                written += count
                If _Progress IsNot Nothing Then _Progress.CurrentActionProgress = written * 100 / source.Length
            Loop
        End Using
    End Function

    Protected Overrides Function TryComputeLength(ByRef length As Long) As Boolean
        length = New FileInfo(_FilePath).Length
        Return True
    End Function

End Class
