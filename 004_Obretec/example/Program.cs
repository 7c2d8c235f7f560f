using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Threading;
using Obretec.Controls.WPF;
using Obretec.Core.Viewer;
using Obretec.Documents.PDF;
using Obretec.PageManager;

/// <summary>
/// Does the viewer's part for the navigation pane: a loaded PDF with two bookmarks, one with a
/// child, a paginated view and the pane, shown in a window. WPF runs on Windows only.
/// </summary>
internal static class Program
{
    [STAThread]
    private static void Main()
    {
        PDFDocInfo info = new PDFDocInfo();
        Bookmark chapter = new Bookmark { Title = "Chapter 1", Actions = { new BookmarkAction { PageNumber = 2 } } };
        chapter.Children.Add(new Bookmark { Title = "Section 1.1", Actions = { new BookmarkAction { PageNumber = 3 } } });
        info.Bookmarks.Add(chapter);
        info.Bookmarks.Add(new Bookmark { Title = "Appendix", Actions = { new BookmarkAction { PageNumber = 9 } } });

        DocControlManager manager = new DocControlManager();
        manager.Load(new Document { FileExtension = ".pdf", DocInfo = info });
        PaginatedView view = new PaginatedView();

        NavigationPane pane = new NavigationPane();
        pane.Attach(manager, view, new ViewerPreferences());
        Control paneControl = pane.GetPaneControl();

        // The viewer refreshes the pane once the page of a newly selected tab is shown; on the
        // bookmark page that fills the tree.
        paneControl.AddHandler(Selector.SelectionChangedEvent, new SelectionChangedEventHandler((sender, e) =>
            paneControl.Dispatcher.BeginInvoke(DispatcherPriority.Loaded, new Action(pane.InvalidateControl))));

        new Application().Run(new Window { Title = "Navigation pane", Width = 320, Height = 480, Content = paneControl });
    }
}
