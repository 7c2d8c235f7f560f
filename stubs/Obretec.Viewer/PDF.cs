// Stands in for the viewer engine: what it reads of a PDF document.
using System.Collections.Generic;

namespace Obretec.Documents.PDF
{
    public class PDFDocInfo
    {
        public BookmarksList Bookmarks { get; } = new BookmarksList();

        public bool ContainsBookmarks => Bookmarks.Count > 0;
    }

    public class BookmarksList : List<Bookmark>
    {
    }

    public class Bookmark
    {
        public string Title { get; set; }
        public List<Bookmark> Children { get; } = new List<Bookmark>();
        public List<BookmarkAction> Actions { get; } = new List<BookmarkAction>();
    }

    /// <summary>
    /// A bookmark's go-to action.
    /// </summary>
    public class BookmarkAction
    {
        /// <summary>
        /// The target page, counted from 1.
        /// </summary>
        public int PageNumber { get; set; }
    }
}
