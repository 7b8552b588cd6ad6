''' <summary>
''' How ___BRDebug.Append moves the indent of the debug log.
''' </summary>
Public Enum DebugIndent
    None = 0
    Indent = 1
    Outdent = 2
    ResetIndent = 3
End Enum

''' <summary>
''' AdHocDisable is numerically larger than Maximum, which matters for any ordered comparison.
''' </summary>
Public Enum DebugMode
    Off = 0
    Normal = 5
    Maximum = 10
    AdHocDisable = 1000
    ''' <summary>
    ''' Written at every level but Off.
    ''' </summary>
    Errors = 1
    ''' <summary>
    ''' The most detailed level, above Maximum; AdHocDisable stays above it.
    ''' </summary>
    Verbose = 15
    ''' <summary>
    ''' Debugging detail, between Normal and Maximum: written at Maximum and above.
    ''' </summary>
    Debug = 8
End Enum
