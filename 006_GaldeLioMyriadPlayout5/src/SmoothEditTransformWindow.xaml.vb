''' <summary>
''' Asks for the values of one audio transform; each call fills the values it was given when OK is pressed.
''' </summary>
Public Class SmoothEditTransformWindow

    ''' <summary>One labelled value the dialog asks for.</summary>
    Public Class TransformField
        Public Property Label As String
        Public Property Value As Double
    End Class

    ''' <summary>
    ''' Ask only appends to Fields, so index 0 onward holds the values of the first Ask on this
    ''' window. The callers create a new window for each dialog.
    ''' </summary>
    Public ReadOnly Property Fields As New List(Of TransformField)
    Public Property OptionText As String
    ''' <summary>
    ''' Normalise and Stretch set OptionText and OptionChecked before Ask, then read OptionChecked
    ''' back once the dialog is accepted.
    ''' </summary>
    Public Property OptionChecked As Boolean

    ''' <summary>
    ''' Setting DialogResult to True closes the dialog and makes ShowDialog return True. Closing it
    ''' any other way makes Ask return False.
    ''' </summary>
    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
    End Sub

    ''' <summary>
    ''' fieldValues must alternate label and value, so it needs an even count. For example, "Depth
    ''' (%)", 100, "Frequency (Hz)", 10 gives two fields, with 100 at index 0 and 10 at index 1.
    ''' </summary>
    Private Function Ask(caption As String, ParamArray fieldValues() As Object) As Boolean
        Title = caption
        For i = 0 To fieldValues.Length - 1 Step 2
            Fields.Add(New TransformField With {.Label = CStr(fieldValues(i)), .Value = CDbl(fieldValues(i + 1))})
        Next
        ' The check box is hidden whenever no option text was set, as with Amplify, Vibrato and
        ' Delay.
        If String.IsNullOrEmpty(OptionText) Then OptionCheckBox.Visibility = Visibility.Collapsed
        Return ShowDialog() = True
    End Function

    ''' <summary>
    ''' CInt rounds to the nearest whole number and sends halves to the even one, so 2.5 becomes 2
    ''' and 3.5 becomes 4.
    ''' </summary>
    Private Function Int(index As Integer) As Integer
        Return CInt(Fields(index).Value)
    End Function

    ''' <summary>
    ''' Each public method returns False on cancel and leaves its ByRef arguments as they were. Only
    ''' on OK does it copy the dialog's fields back into them, in the order they were asked.
    ''' </summary>
    Public Function Amplify(ByRef percentage As Integer) As Boolean
        If Not Ask("Amplify", "Level (%)", percentage) Then Return False
        percentage = Int(0)
        Return True
    End Function

    Public Function Normalise(ByRef percentage As Integer, ByRef topOnly As Boolean) As Boolean
        OptionText = "Only reduce loud sections" : OptionChecked = topOnly
        If Not Ask("Normalise", "Level (%)", percentage) Then Return False
        percentage = Int(0) : topOnly = OptionChecked
        Return True
    End Function

    Public Function RMSNormalise(ByRef percentage As Integer) As Boolean
        If Not Ask("RMS Normalise", "Level (%)", percentage) Then Return False
        percentage = Int(0)
        Return True
    End Function

    Public Function Vibrato(ByRef percentage As Integer, ByRef frequency As Integer) As Boolean
        If Not Ask("Vibrato", "Depth (%)", percentage, "Frequency (Hz)", frequency) Then Return False
        percentage = Int(0) : frequency = Int(1)
        Return True
    End Function

    ''' <summary>
    ''' compress only chooses the title. The same three fields serve both Compress and Expand.
    ''' </summary>
    Public Function Compand(ByRef threshold As Integer, ByRef percent As Integer, ByRef attack As Integer, compress As Boolean) As Boolean
        If Not Ask(If(compress, "Compress", "Expand"), "Threshold (dB)", threshold, "Ratio (%)", percent, "Attack (ms)", attack) Then Return False
        threshold = Int(0) : percent = Int(1) : attack = Int(2)
        Return True
    End Function

    Public Function Delay(ByRef percent As Integer, ByRef repeat As Integer, ByRef time As Integer) As Boolean
        If Not Ask("Delay", "Level (%)", percent, "Repeat level (%)", repeat, "Time (ms)", time) Then Return False
        percent = Int(0) : repeat = Int(1) : time = Int(2)
        Return True
    End Function

    Public Function Flanger(ByRef level As Integer, ByRef repeatLevel As Integer, ByRef delayRate As Integer, ByRef sweepDepth As Integer, ByRef sweepLevel As Integer) As Boolean
        If Not Ask("Flanger", "Level (%)", level, "Repeat level (%)", repeatLevel, "Delay rate (ms)", delayRate, "Sweep depth (%)", sweepDepth, "Sweep level (%)", sweepLevel) Then Return False
        level = Int(0) : repeatLevel = Int(1) : delayRate = Int(2) : sweepDepth = Int(3) : sweepLevel = Int(4)
        Return True
    End Function

    Public Function DeleteSilence(ByRef threshold As Integer, ByRef attack As Integer, ByRef release As Integer) As Boolean
        If Not Ask("Delete Silence", "Threshold (dB)", threshold, "Attack (ms)", attack, "Release (ms)", release) Then Return False
        threshold = Int(0) : attack = Int(1) : release = Int(2)
        Return True
    End Function

    Public Function Stretch(originalLength As TimeSpan, ByRef newLength As TimeSpan, ByRef preservePitch As Boolean) As Boolean
        OptionText = "Preserve pitch" : OptionChecked = preservePitch
        ' The label shows the original length to one decimal, so 12.34 seconds reads "from 12.3".
        If Not Ask("Time Stretch", "New length (s, from " & originalLength.TotalSeconds.ToString("0.0") & ")", newLength.TotalSeconds) Then Return False
        ' The entered seconds are used unrounded, since Int is not applied here.
        newLength = TimeSpan.FromSeconds(Fields(0).Value) : preservePitch = OptionChecked
        Return True
    End Function

    Public Function PitchShift(ByRef frequency As Integer) As Boolean
        If Not Ask("Pitch Shift", "Rate (%)", frequency) Then Return False
        frequency = Int(0)
        Return True
    End Function

    Public Function MixPaste(ByRef originalPercent As Single, ByRef newPercent As Single) As Boolean
        If Not Ask("Mix Paste", "Original audio level (%)", originalPercent, "New audio level (%)", newPercent) Then Return False
        ' The levels are read straight from the fields as Single, so fractions entered are kept.
        originalPercent = CSng(Fields(0).Value) : newPercent = CSng(Fields(1).Value)
        Return True
    End Function

End Class
