/*
 * Declares a delegate type receiving a sender and NavigationPaneStateEventArgs.
 */
using System.Windows;

internal delegate void ItemEventCallback(object sender, NavigationPaneStateEventArgs e);
