using System.Windows.Controls;
using Obretec.Documents.PDF;

namespace Obretec.Controls.WPF
{
    internal partial class PDFBookmarkNavigationPageControl
    {
        /// <summary>
        /// Fills the tree with the document's bookmarks and marks them cached, so SetPrevPageState
        /// does not build them again. Before the template is applied there is no tree to fill, and
        /// the next call fills it.
        /// </summary>
        private void LoadBookmarks()
        {
            if (treeView == null)
                return;
            bookmarksList = ((PDFDocInfo)this.docControlManager.Document.DocInfo).Bookmarks;
            ItemCollection items = treeView.Items;
            AddTreeViewItems(bookmarksList, ref items);
            isCachedIfAvailable = true;
        }

        internal override void INTERNAL_InitializeForSelectedPageListControl()
        {
        }

        public override void INTERNAL_InitializeForOptionsDialog()
        {
        }
    }
}
