namespace Obretec.Controls.WPF
{
    /// <summary>
    /// The names and texts the controls of this assembly use.
    /// </summary>
    internal static class Messages
    {
        internal const string on_event_eventNameNPC = "PageRemoved";
        internal const string on_event_eventNameNPS = "StateChanged";
        internal const string error_msg_tabControl_part_not_defined = "A named part of the control's template is not defined.";
        /// <summary>
        /// The name of the ContentPresenter in the tab control's template.
        /// </summary>
        internal const string P_partContentPresenter = "PART_SelectedContentHost";
        /// <summary>
        /// The name NavigationPane raises when its NavigationPaneState changes.
        /// </summary>
        internal const string on_key_navigationPaneState = "NavigationPaneState";
    }
}
