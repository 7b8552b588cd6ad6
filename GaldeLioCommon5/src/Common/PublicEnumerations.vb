Namespace Common

    ''' <summary>
    ''' Values the programs share.
    ''' </summary>
    Public Module PublicEnumerations

        ''' <summary>
        ''' The value of the regular (light) skin; any other is the dark one.
        ''' </summary>
        Public Const RegularSkin As Integer = 0

    End Module

End Namespace
