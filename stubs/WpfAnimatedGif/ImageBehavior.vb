' Stand-in for WpfAnimatedGif's ImageBehavior: it animates nothing, and holds the attached routed
' event that StatusWindow.xaml sets.

Imports System.Windows

<Assembly: Markup.XmlnsDefinition("http://wpfanimatedgif.codeplex.com", "WpfAnimatedGif")>

Public Class ImageBehavior

    Public Shared ReadOnly AnimationLoadedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("AnimationLoaded", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(ImageBehavior))

    Public Shared Sub AddAnimationLoadedHandler(d As DependencyObject, handler As RoutedEventHandler)
        DirectCast(d, UIElement).AddHandler(AnimationLoadedEvent, handler)
    End Sub

End Class
