Imports System.Drawing

''' <summary>
''' The colours the editors mark an item's timings in.
''' </summary>
Public Module MyriadTimingColors
    Public ReadOnly IntroWinforms As Color = Color.LimeGreen
    Public ReadOnly IntroMidWinforms As Color = Color.YellowGreen
    Public ReadOnly ExtroWinforms As Color = Color.Red
    Public ReadOnly HookWinforms As Color = Color.DodgerBlue
    Public ReadOnly LoopInfoWinforms As Color = Color.MediumPurple
End Module
