Namespace AppHost
    Friend Module ThemeColors
        ''' <summary>
        ''' The black accent as a ResourceDictionary document; MainWindow.ChangeAccent replaces the
        ''' merged dictionary keyed "CustomAccentId" with it.
        ''' </summary>
        Friend Const Black As String =
            "<ResourceDictionary xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation""" &
            " xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml""" &
            " xmlns:sys=""clr-namespace:System;assembly=mscorlib"">" &
            "<sys:String x:Key=""CustomAccentId"">Black</sys:String>" &
            "<Color x:Key=""MahApps.Colors.Accent"">Black</Color>" &
            "<SolidColorBrush x:Key=""MahApps.Brushes.Accent"" Color=""Black"" />" &
            "</ResourceDictionary>"
    End Module
End Namespace
