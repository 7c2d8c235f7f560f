// Stands in for the viewer engine: the views and preferences it hands to the navigation pane.
using System.Collections.Generic;
using Obretec.Documents.PDF;

namespace Obretec.Core.Viewer
{
    public interface IView
    {
    }

    /// <summary>
    /// A view that shows a document page by page.
    /// </summary>
    public class PaginatedView : IView
    {
        /// <summary>
        /// The page shown, counted from 1.
        /// </summary>
        public int CurrentPage { get; private set; } = 1;

        /// <summary>
        /// Runs a bookmark's actions, each moving the view to its target page.
        /// </summary>
        public void invokeBookmark(List<BookmarkAction> actions)
        {
            foreach (BookmarkAction action in actions)
                CurrentPage = action.PageNumber;
        }
    }

    public class ViewerPreferences
    {
    }

    /// <summary>
    /// The show/hide modes of a pane.
    /// </summary>
    public enum Visibility
    {
        Auto,
        Visible,
        Hidden,
    }

    /// <summary>
    /// A page of the navigation pane.
    /// </summary>
    public interface IBaseNavigationPage
    {
    }
}
