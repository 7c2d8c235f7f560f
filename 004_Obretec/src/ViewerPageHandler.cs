/*
 * Declares a delegate type that receives one ViewerPage and returns nothing.
 */
using Obretec.PageManager;

internal delegate void ViewerPageHandler(ViewerPage page);
