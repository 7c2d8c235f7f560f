/*
 * Declares a delegate type receiving a sender and RoutedEventArgs, returning nothing.
 */
using System.Windows;

internal delegate void RoutedCallbackHandler(object sender, RoutedEventArgs e);
