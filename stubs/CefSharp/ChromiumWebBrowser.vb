' Stand-in for CefSharp's WPF browser control (CefSharp is not served here). It renders
' nothing: setting Address only announces, through FrameLoadStart, that the page starts to load.

Imports System.Windows.Controls

Namespace Wpf

    Public Class ChromiumWebBrowser
        Inherits Control

        Private _Address As String

        Public Event FrameLoadStart As EventHandler(Of FrameLoadStartEventArgs)

        Public Property Address As String
            Get
                Return _Address
            End Get
            Set(value As String)
                _Address = value
                RaiseEvent FrameLoadStart(Me, New FrameLoadStartEventArgs(value))
            End Set
        End Property

    End Class

End Namespace
