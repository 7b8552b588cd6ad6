' Resource dictionary whose Source is RegularSource or DarkSource, chosen by the application's
' current skin whenever either URI is set.
Imports System.Windows

Public Class SkinResourceDictionary
    Inherits ResourceDictionary

    Private _RegularSource As Uri
    Private _DarkSource As Uri

    Public Property RegularSource As Uri
        Get
            Return _RegularSource
        End Get

        Set(ByVal value As Uri)
            _RegularSource = value
            UpdateSource()
        End Set
    End Property

    Public Property DarkSource As Uri
        Get
            Return _DarkSource
        End Get

        Set(ByVal value As Uri)
            _DarkSource = value
            UpdateSource()
        End Set
    End Property

    Friend Sub UpdateSource()
        Dim SkinSource As Uri = If(Application.Skin = GaldeLio.Common5.Common.RegularSkin, RegularSource, DarkSource)
        ' Skips a Nothing choice and an unchanged Source, so in the dark skin, setting
        ' RegularSource first loads nothing until DarkSource arrives.
        If SkinSource IsNot Nothing AndAlso Not Source = SkinSource Then
            Source = SkinSource
        End If
    End Sub

End Class
