/// <summary>
/// Declares a delegate type that takes no arguments and returns nothing.
/// </summary>
internal delegate void SimpleNotifier();
