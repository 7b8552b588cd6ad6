''' <summary>
''' What the upload window edits: the upload itself, its tags as one line of text, and the
''' choice of publish times.
''' </summary>
Public Class MixcloudUploadViewModel

    Public Sub New(upload As MixcloudUpload)
        Me.Upload = upload
    End Sub

    Public ReadOnly Property Upload As MixcloudUpload

    ''' <summary>
    ''' The tags, separated by commas.
    ''' </summary>
    Public Property TagsText As String
        Get
            Return String.Join(", ", Me.Upload.Tags)
        End Get
        Set(value As String)
            Me.Upload.Tags = If(value, "").Split(","c).Select(Function(t) t.Trim).Where(Function(t) t <> "").ToList
        End Set
    End Property

    Public ReadOnly Property PublishTimeTypes As Array = [Enum].GetValues(GetType(PublishTimeEnum))

End Class
