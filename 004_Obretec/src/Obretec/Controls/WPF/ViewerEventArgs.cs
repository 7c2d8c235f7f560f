using System;

namespace Obretec.Controls.WPF
{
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
