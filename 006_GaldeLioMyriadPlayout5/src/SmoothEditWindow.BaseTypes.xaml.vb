Imports System.ComponentModel
Imports System.Windows.Controls
Imports Xceed.Wpf.Toolkit

Partial Public Class SmoothEditWindow
    Inherits DevComponents.WpfRibbon.RibbonWindow
    Implements INotifyPropertyChanged

End Class
