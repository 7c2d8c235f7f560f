/*
 * Two enums: NavigationPaneAppearance with Auto and Never, and NavigationPaneState with three
 * states.
 */
namespace Obretec.Controls.WPF
{
    public enum NavigationPaneAppearance : int
    {
        Auto = 0,
        Never = 1,
    }

    public enum NavigationPaneState : int
    {
        Normal = 0,
        Collapsed = 1,
        Expanded = 2,
    }
}
