using System.Windows;
using Obretec.Controls.WPF;

/// <summary>
/// Carries the new state of the navigation pane with its StateChanged routed event.
/// </summary>
internal class NavigationPaneStateEventArgs : RoutedEventArgs
{
    public NavigationPaneStateEventArgs(RoutedEvent routedEvent, NavigationPaneState state)
        : base(routedEvent)
    {
        State = state;
    }

    public NavigationPaneState State { get; }
}
