/*
 * Shows a PDF document's bookmarks as a tree and moves the view to a bookmark when its tree item
 * is selected. When the template is applied, the tree view part is looked up. AttachEvents then
 * uses the document info to decide whether the page is empty, which the navigation pane checks to
 * keep or drop its tab. SetPrevPageState, reached through the pane's LoadSelectedPage, loads the
 * bookmarks once the document is loaded. Each created tree item is mapped to its bookmark, so a
 * selection resolves back to that bookmark's actions.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Obretec.PageManager;
using Obretec.Documents.PDF;
using Obretec.Core.Viewer;
using System.Windows.Threading;
using log4net;

namespace Obretec.Controls.WPF
{
    [TemplatePart(Name = "treeView", Type = typeof(TreeView))]
    internal partial class PDFBookmarkNavigationPageControl : NavigationPageBase
    {
        #region Fields

        /// <summary>
        /// Reported as IsEmpty. It starts false, so the page counts as non-empty until AttachEvents
        /// finds no bookmarks.
        /// </summary>
        private bool isBookmarkAbsent = false;
        private TreeView treeView;
        private const string P_partTreeView = "treeView";
        /// <summary>
        /// Created only in AttachEvents for a PDF with bookmarks; CreateTreeViewItem and
        /// InvokeBookmark both need it to exist.
        /// </summary>
        private Dictionary<TreeViewItem, Bookmark> treeViewItemBookmarkDict;
        private IView view;
        DispatcherTimer dispTimer = new DispatcherTimer();
        private DocControlManager docControlManager;
        private bool isCachedIfAvailable = false;
        private BookmarksList bookmarksList;

        private bool navigable = false;

        #endregion fields

        #region Constructor
        /// <summary>
        /// Points the default style key at this type, so its theme template with the treeView part
        /// is used.
        /// </summary>
        static PDFBookmarkNavigationPageControl()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(PDFBookmarkNavigationPageControl), new FrameworkPropertyMetadata(typeof(PDFBookmarkNavigationPageControl)));
        }

        public PDFBookmarkNavigationPageControl(DocControlManager docControlManager, IView docView, ViewerPreferences viewPref)
        {
            this.docControlManager = docControlManager;
            this.view = docView;
        }

        /// <summary>
        /// Returns a new single-entry list on each call.
        /// </summary>
        public static List<string> SupportedDocumentTypes()
        {
            List<string> lstTypes = new List<string>();
            lstTypes.Add("Obretec.Documents.PDF.PDF");
                         
            return lstTypes;
        }        
        #endregion Constructor

        #region Methods
        /// <summary>
        /// Read by NavigationPaneControl when building tabs and again after Loaded, to decide
        /// whether this page keeps a tab.
        /// </summary>
        public override bool IsEmpty
        {
            get
            {
                return isBookmarkAbsent;
            }
        }

        public override string PageIcon
        {
            get
            {
                return "PDFBookmark.png";
            }
        }

        /// <summary>
        /// Returns an image file name, which NavigationPaneControl uses as the header icon in the
        /// collapsed state.
        /// </summary>
        public override string TooltipText
        {
            get
            {
                return "PDFBookmark_s.png";
            }
        }

        public override string ExpandText
        {
            get
            {
                return "Open Document Structure (F4)";
            }
        }

        public override string PageCaption
        {
            get
            {
                return "Document Structure";
            }
        }

        //Surface this property from PDFBookmarkNavigationPage
        public Brush Background
        {
            get
            {
                return base.Background;
            }
            set
            {
                base.Background = value;
            }
        }

        /// <summary>
        /// The tree view part is required, and the emptiness check runs again each time the
        /// template is applied.
        /// </summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            treeView = this.GetTemplateChild(P_partTreeView) as TreeView;
            if (treeView == null)
            {
                throw new NullReferenceException(Messages.error_msg_tabControl_part_not_defined);
            }
            this.treeView.SelectedItemChanged += new RoutedPropertyChangedEventHandler<Object>(treeView_SelectedItemChanged);

            this.AttachEvents();
        }

        internal override void AttachEvents()
        {
            // The comparison is exact and case-sensitive, so any other extension, including
            // ".PDF", returns early and leaves isBookmarkAbsent as it was.
            bool isPdfDocument = this.docControlManager.Document.FileExtension == ".pdf";
            if (!isPdfDocument)
            {
                return;
            }
            // The cast expects a .pdf document to carry PDFDocInfo. Each call that finds bookmarks
            // replaces the item-to-bookmark dictionary.
            if (((PDFDocInfo)this.docControlManager.Document.DocInfo).ContainsBookmarks)
            {
                treeViewItemBookmarkDict = new Dictionary<TreeViewItem, Bookmark>();
                this.isBookmarkAbsent = false;
                return;
            }
            this.isBookmarkAbsent = true;
        }

        /// <summary>
        /// Does nothing when no item is selected. Because selection changes call it, selecting an
        /// item navigates at once.
        /// </summary>
        private void InvokeBookmark()
        {
            var selectedItem = this.treeView.SelectedItem;
            if (selectedItem != null)
            {
                // The indexer throws for an item not created by CreateTreeViewItem, so every item
                // in the tree must come from there.
                Bookmark bkmk = this.treeViewItemBookmarkDict[selectedItem as TreeViewItem];
                if (bkmk != null)
                {
                    (this.view as PaginatedView).invokeBookmark(bkmk.Actions);
                }
            }
        }

        /// <summary>
        /// Works depth-first: each bookmark is added to the given collection, then its children are
        /// added under the new item. For bookmarks A (with children A1 and A2) and B, the order is
        /// A, A1, A2, B, with A1 and A2 nested under A.
        /// </summary>
        private void AddTreeViewItems(List<Bookmark> parent, ref ItemCollection items)
        {
            foreach (Bookmark item in parent)
            {
                // A ref argument must be a variable, hence the copy; CreateTreeViewItem only adds
                // to the collection and never reassigns it.
                ItemCollection itemsForDict = items;
                ItemCollection childItems = CreateTreeViewItem(item, ref itemsForDict).Items;
                AddTreeViewItems(item.Children, ref childItems);
            }
        }

        private TreeViewItem CreateTreeViewItem(Bookmark bkmk, ref ItemCollection items)
        {
            var treeViewItem = new TreeViewItem { Header = bkmk.Title };
                items.Add(treeViewItem);
                treeViewItemBookmarkDict.Add(treeViewItem, bkmk);
            return treeViewItem;
        }

        private void treeView_SelectedItemChanged(Object sender, RoutedPropertyChangedEventArgs<Object> e)
        {
            this.InvokeBookmark();
        }

        private void treeView_MouseLeftButtonUp(Object sender, MouseButtonEventArgs e)
        {
            this.InvokeBookmark();
        }

        /// <summary>
        /// Only stores the value; nothing in this class reads it.
        /// </summary>
        internal override bool IsExpanded
        {
            get
            {
                return navigable;
            }
            set
            {
                navigable = value;
            }
        }

        public static List<string> SupportedFileExtensions()
        {
            List<string> lstExtensions = new List<string>();
            lstExtensions.Add(".pdf");

            return lstExtensions;
        }

        /// <summary>
        /// Skips loading when isCachedIfAvailable is set. Otherwise it loads only once the document
        /// manager reports the document loaded, after which the page counts as non-empty.
        /// </summary>
        public override void SetPrevPageState()
        {
            if (isCachedIfAvailable)
            {
                return;
            }
            if (this.docControlManager.IsDocumentLoaded)
            {
                this.LoadBookmarks();
                this.isBookmarkAbsent = false;
            }
        }

        public override void Apply()
        {
        }

        #endregion
    }
}
