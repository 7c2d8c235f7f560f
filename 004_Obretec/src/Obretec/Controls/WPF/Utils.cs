using System.Collections.Generic;
using Obretec.Core.Viewer;
using Obretec.PageManager;

namespace Obretec.Controls.WPF
{
    internal static class Utils
    {
        /// <summary>
        /// The navigation pages for the loaded document: the thumbnails always, and the bookmarks
        /// where the bookmark page supports the document's file extension.
        /// </summary>
        internal static List<NavigationPageBase> GetNavigationPage(DocControlManager docControlManager, IView docView, ViewerPreferences viewPref)
        {
            List<NavigationPageBase> pages = new List<NavigationPageBase>();
            pages.Add(new ThumbnailNavigationPageControl());
            if (PDFBookmarkNavigationPageControl.SupportedFileExtensions().Contains(docControlManager.Document.FileExtension))
                pages.Add(new PDFBookmarkNavigationPageControl(docControlManager, docView, viewPref));
            return pages;
        }
    }
}
