/*
 * Declares the viewer's event delegates and their argument classes. The three argument classes
 * carry nothing beyond EventArgs, and the two notifier delegates take plain parameters instead.
 */
using System;

namespace Obretec.Controls.WPF
{
    public delegate void DocumentLoadedEventHandler(object sender, DocumentLoadedEventArgs e);
    public delegate void PageChangedEventHandler(object sender, PageChangedEventArgs e);
    public delegate void ZoomChangedEventHandler(object sender, ZoomChangedEventArgs e);
    public delegate void LastPageReadNotifier();
    public delegate void PageCounterNotifier(int pageNumber, bool finished);

    public class DocumentLoadedEventArgs : EventArgs
    {
    }

    public class PageChangedEventArgs : EventArgs
    {
    }

    public class ZoomChangedEventArgs : EventArgs
    {
    }
}
