Option Explicit On

Public Class NativeConstants

    ''' <summary>
    ''' Written as 32-bit hex, so it is negative as an Integer; an HRESULT is a failure when below
    ''' zero. This one wraps Win32 error 87 as &amp;H80070000 Or 87.
    ''' </summary>
    Public Const E_INVALIDARG As Integer = &H80070057      ' -2147024809
    Public Const S_OK As Integer = 0
    ''' <summary>
    ''' S_FALSE still counts as success, so test for failure with &lt; 0 rather than &lt;&gt; S_OK.
    ''' </summary>
    Public Const S_FALSE As Integer = 1
    Public Const E_NOTIMPL As Integer = &H80004001         ' -2147467263

    ' Windows Multimedia format information.
    Public Const WAVE_FORMAT_PCM As Integer = &H1               ' WAVEFORMATEX via KSDATAFORMAT_SUBTYPE_PCM
    Public Const WAVE_FORMAT_IEEE_FLOAT As Integer = &H3        ' WAVEFORMATEX via KSDATAFORMAT_SUBTYPE_IEEE_FLOAT
    Public Const WAVE_FORMAT_DTS As Integer = &H8               ' DTS Coherent Acoustics
    Public Const WAVE_FORMAT_DOLBY_AC3_SPDIF As Integer = &H92  ' Dolby Digital AC3, SPDIF
    Public Const WAVE_FORMAT_DRM As Integer = &H9               ' Digital Rights Management
    Public Const WAVE_FORMAT_WMAUDIO2 As Integer = &H161        ' Windows Media Audio
    Public Const WAVE_FORMAT_WMAUDIO3 As Integer = &H162        ' Windows Media Audio professional
    Public Const WAVE_FORMAT_WMAUDIO_LOSSLESS As Integer = &H163    ' Windows Media Audio lossless
    Public Const WAVE_FORMAT_WMASPDIF As Integer = &H164        ' Windows Media Audio on SPDIF
    Public Const WAVE_FORMAT_WMAVOICE9 As Integer = &HA         ' Windows Media Voice
    Public Const WAVE_FORMAT_MPEGLAYER3 As Integer = &H55       ' MPEG Layer-3
    Public Const WAVE_FORMAT_MPEG As Integer = &H50             ' MPEG-1 Layers 1, 2, and 3
    Public Const WAVE_FORMAT_MPEG_HEAAC As Integer = &H1610     ' MPEG 2 and 4 high-efficiency advanced audio coding
    Public Const WAVE_FORMAT_MPEG_ADTS_AAC As Integer = &H1600  ' MPEG 2 and 4 advanced audio coding, ADTS stream
    Public Const WAVE_FORMAT_AMR_WB As Integer = &H7362         ' AMR Wideband
    Public Const WAVE_FORMAT_AMR_WP As Integer = &H7363         ' AMR Wideband Plus
    Public Const WAVE_FORMAT_FLAC As Integer = &HF1AC           ' Free Lossless Audio Codec
    Public Const WAVE_FORMAT_AMR_NB As Integer = &H7361         ' AMR Narrowband
    Public Const WAVE_FORMAT_DVI_ADPCM As Integer = &H11        ' DVI/Intel IMA (Interactive Multimedia Association) ADPCM
    ''' <summary>
    ''' Same tag as DVI_ADPCM, so a Select Case can list only one of the two.
    ''' </summary>
    Public Const WAVE_FORMAT_IMA_ADPCM As Integer = &H11        ' DVI/Intel IMA (Interactive Multimedia Association) ADPCM
    Public Const WAVE_FORMAT_ALAC As Integer = &H6C61           ' ASCII "la"
    ''' <summary>
    ''' As an Integer this is 65534, not -2, so a tag read as signed 16-bit must be widened unsigned
    ''' before comparing.
    ''' </summary>
    Public Const WAVE_FORMAT_EXTENSIBLE As Integer = &HFFFE     ' Microsoft WAVEFORMATEXTENSIBLE

    ''' <summary>
    ''' Channel mask of front left (1) Or front right (2).
    ''' </summary>
    Public Const KSAUDIO_SPEAKER_STEREO As Integer = 3

    ''' <summary>
    ''' Plain Win32 error numbers, not HRESULTs; in HRESULT form they would be &amp;H80070000 Or the
    ''' code.
    ''' </summary>
    Public Const ERROR_INVALID_TASK_NAME As Integer = 1550
    Public Const ERROR_PRIVILEGE_NOT_HELD As Integer = 1314
    Public Const ERROR_INVALID_TASK_INDEX As Integer = 1551

End Class
