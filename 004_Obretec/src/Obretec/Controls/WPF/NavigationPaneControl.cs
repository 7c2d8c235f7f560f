/*
 * Hosts a set of document navigation pages as tabs and tracks whether the pane is normal,
 * collapsed or expanded. When the template is applied, the tab control part is looked up and
 * LoadPages fills several structures in step from the pages built for the current document: the
 * tab item holders, the page list, a map from each page to its tab position, and a map from header
 * icon URIs to holders. Clicks on header icons and on the collapse and expand labels drive the
 * State property. State rewrites the header icons, copies the value into the owning NavigationPane
 * and raises StateChanged. A page that reports itself empty after it loads is dropped from the
 * tabs, and PageRemoved is raised.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Collections.ObjectModel;
using Obretec.PageManager;
using Obretec.Core.Viewer;
using System.ComponentModel;
using System.Windows.Input;

namespace Obretec.Controls.WPF
{
    /// <summary>
    /// The template must provide a TabControl named tabControl, or OnApplyTemplate throws. The two
    /// labels are looked up in the tab control's content template each time a page loads, and are
    /// optional.
    /// </summary>
    [TemplatePart(Name = "tabControl", Type = typeof(TabControl))]
    [TemplatePart(Name = "btnCollapsed", Type = typeof(Label))]
    [TemplatePart(Name = "btnExpanded", Type = typeof(Label))]
    internal class NavigationPaneControl : Control
    {
        #region Fields

        /// <summary>
        /// The list, the dictionary and the tab items are filled together in LoadPages, emptied
        /// together in ClearPages and lose a page that turns out empty together, so they stay in
        /// step.
        /// </summary>
        private List<NavigationPageBase> navigationPagesList = new List<NavigationPageBase>();
        /// <summary>
        /// Holds the 1-based position of each page in the tab item list, renumbered when a tab is
        /// removed; SelectedNavigationPage subtracts 1 to get a tab index. For example, the third
        /// non-empty page stores 3 and maps to tab index 2.
        /// </summary>
        private Dictionary<NavigationPageBase, int> navigationPagesDict = new Dictionary<NavigationPageBase, int>();
        private const string P_partTabControl = "tabControl";
        private const string P_partbtnCollapsed = "btnCollapsed";
        private const string P_partbtnExpanded = "btnExpanded";
        /// <summary>
        /// Replaced by the template part in OnApplyTemplate.
        /// </summary>
        private TabControl tabControl = new TabControl();
        private Label btnCollapsed;
        private Label btnExpanded;
        /// <summary>
        /// Resource paths assigned to each holder's ButtonExpand in the Normal and Expanded states.
        /// </summary>
        private const string expand = "/Obretec.Controls.WPF;component/Resources/Expand.png";
        private const string expanded = "/Obretec.Controls.WPF;component/Resources/Expanded.png";
        private const string emptyString = "";
        private const string P_packURI = @"pack://application:,,,";
        /// <summary>
        /// Bound as the tab control's ItemsSource, so adding or removing a holder adds or removes a
        /// tab, and its order defines the tab indexes.
        /// </summary>
        private ObservableCollection<NavigationItem> tabControlContentHolderList = new ObservableCollection<NavigationItem>();
        /// <summary>
        /// Keyed by the full pack URI string of a header icon, so a clicked Image can be matched by
        /// its Source string. After state changes, both the normal icon and the collapsed-state
        /// icon of a page map to the same holder.
        /// </summary>
        private Dictionary<string, NavigationItem> headerImageDict = new Dictionary<string, NavigationItem>();
        private ViewerPreferences viewerPref;
        internal static readonly RoutedEvent PageRemovedEvent;
        internal static readonly RoutedEvent StateChangedEvent;
        private NavigationPane navPane;
        private DocControlManager docControlManager;
        private IView docView = null;
        private NavigationPaneState navigationPaneState;
        /// <summary>
        /// Set by the tab control's SelectionChanged and cleared after each header mouse-up. It
        /// tells CheckNavigationPaneState that the click changed the selected tab rather than
        /// landing on the tab already shown.
        /// </summary>
        private bool sourceDetectionFlag = false;

        #endregion

        #region Constructor
        /// <summary>
        /// Only stores the collaborators; pages are built later, when the template is applied.
        /// </summary>
        public NavigationPaneControl(NavigationPane navPane, DocControlManager docControlManager, IView docView, ViewerPreferences viewPref)
        {
            this.navPane = navPane;
            this.viewerPref = viewPref;
            this.docView = docView;
            this.docControlManager = docControlManager;
        }
        #endregion Constructor
        
        #region Routed events
        /// <summary>
        /// Registers both bubbling routed events once for the type. It also points the default
        /// style key at this type, so the theme style that supplies the template parts is found.
        /// </summary>
        static NavigationPaneControl()
        {
            PageRemovedEvent = EventManager.RegisterRoutedEvent(Messages.on_event_eventNameNPC,
                                                                               RoutingStrategy.Bubble,
                                                                               typeof(RoutedCallbackHandler),
                                                                               typeof(NavigationPaneControl));
            StateChangedEvent = EventManager.RegisterRoutedEvent(Messages.on_event_eventNameNPS,
                                                                               RoutingStrategy.Bubble,
                                                                               typeof(ItemEventCallback),
                                                                               typeof(NavigationPaneControl));
            DefaultStyleKeyProperty.OverrideMetadata(typeof(NavigationPaneControl), new FrameworkPropertyMetadata(typeof(NavigationPaneControl)));
        }

        internal event RoutedCallbackHandler PageRemoved
        {
            add { AddHandler(PageRemovedEvent, value); }
            remove { RemoveHandler(PageRemovedEvent, value); }
        }

        internal event ItemEventCallback StateChanged
        {
            add { AddHandler(StateChangedEvent, value); }
            remove { RemoveHandler(StateChangedEvent, value); }
        }
        #endregion

        #region Properties
        /// <summary>
        /// The same list LoadPages fills with non-empty pages; ClosePages and the Background setter
        /// walk it.
        /// </summary>
        public List<NavigationPageBase> NavigationPages
        {
            get { return navigationPagesList; }
            set { navigationPagesList = value; }
        }

        //Surface this property from all navigation pages and their sub-classes
        public Brush Background
        {
            get
            {
                return base.Background;
            }
            // Only pages currently in NavigationPages are updated; pages created later receive the
            // value in LoadPages.
            set
            {
                base.Background = value;
                foreach (NavigationPageBase item in this.NavigationPages)
                {
                    if (item is ThumbnailNavigationPageControl)
                        (item as ThumbnailNavigationPageControl).Background = base.Background;
                    if (item is PDFBookmarkNavigationPageControl)
                        (item as PDFBookmarkNavigationPageControl).Background = base.Background;
                }
            }
        }
        /// <summary>
        /// Maps the tab control's selected index back to the holder at that position, so it relies
        /// on the holder list order matching the tabs.
        /// </summary>
        public NavigationPageBase SelectedNavigationPage
        {
            get
            {
                if (this.tabControlContentHolderList.Count > 0)
                    return this.tabControlContentHolderList[this.tabControl.SelectedIndex].NavigationPage;
                else
                    return null;
            }
            // A page that is not in the position map, such as one removed as empty, leaves the
            // selection unchanged; otherwise its stored 1-based position becomes a tab index.
            set
            {
                int totalCnt = this.tabControlContentHolderList.Count;
                if (totalCnt > 0)
                {
                    if (this.navigationPagesDict.ContainsKey(value))
                        this.tabControl.SelectedIndex = this.navigationPagesDict[value] - 1;
                }
                
            }
        }
        /// <summary>
        /// Counts tabs, not pages, so a document whose pages are all empty reports no pages here.
        /// </summary>
        public bool HasNoPages
        {
            get
            {
                if (this.tabControlContentHolderList.Count == 0)
                    return true;
                else
                    return false;
            }
        }
        #endregion

        #region Methods

        /// <summary>
        /// Calls SetPrevPageState on the selected page; does nothing when there are no tabs.
        /// </summary>
        public void LoadSelectedPage()
        {
            if (this.SelectedNavigationPage != null)
                this.SelectedNavigationPage.SetPrevPageState();
        }

        /// <summary>
        /// Calls Apply on the selected page as the counterpart of LoadSelectedPage; does nothing
        /// when there are no tabs.
        /// </summary>
        public void UnloadSelectedPage()
        {
            if (this.SelectedNavigationPage != null)
                this.SelectedNavigationPage.Apply();
        }

        /// <summary>
        /// Pages are loaded only after the tab control part is found, since LoadPages binds it as
        /// the items source and selects a tab on it.
        /// </summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            BorderThickness = new Thickness(2);
            this.VerticalAlignment = VerticalAlignment.Stretch;
            this.HorizontalAlignment = HorizontalAlignment.Stretch;
            tabControl = this.GetTemplateChild(P_partTabControl) as TabControl;
            if (tabControl == null)
            {
                throw new NullReferenceException(Messages.error_msg_tabControl_part_not_defined);
            }
            // Mouse-up events bubble from the tab headers to this handler, so header icon clicks
            // arrive here.
            tabControl.MouseLeftButtonUp += new MouseButtonEventHandler(CheckNavigationPaneState);
            tabControl.HorizontalAlignment = HorizontalAlignment.Stretch;               
            tabControl.VerticalAlignment = VerticalAlignment.Stretch;                        
            LoadPages();                    
        }

        /// <summary>
        /// Acts only on an Image whose Source string is in headerImageDict. Clicking the icon of
        /// the tab already shown, without this click changing tabs, turns Normal or Expanded into
        /// Collapsed and Collapsed into Normal. Clicking another tab's icon, or a click that just
        /// changed tabs, only brings Collapsed back to Normal. With nothing selected, the pane goes
        /// Normal and selects the clicked icon's tab.
        /// </summary>
        private void CheckNavigationPaneState(object sender, MouseButtonEventArgs e)
        {
            try
            {
                if (e.OriginalSource == null)
                    return;
                Image headerIconImage = e.OriginalSource as Image;
                if (headerIconImage != null)
                {
                    var tabControlSelectedContent = tabControl.SelectedContent;
                    if (tabControlSelectedContent != null)
                    {
                        NavigationItem tabContent = tabControlSelectedContent as NavigationItem;

                        if (this.headerImageDict.ContainsKey(headerIconImage.Source.ToString()))
                        {
                            if (this.headerImageDict[headerIconImage.Source.ToString()] == tabContent && !sourceDetectionFlag)
                            {
                                if (this.State != NavigationPaneState.Collapsed)
                                    this.State = NavigationPaneState.Collapsed;
                                else
                                    this.State = NavigationPaneState.Normal;
                            }
                            else//To expand Navipane after once collapsed
                            {
                                if (this.State == NavigationPaneState.Collapsed)
                                    this.State = NavigationPaneState.Normal;
                            }
                        }
                    }
                    else
                    {
                        if (this.headerImageDict.ContainsKey(headerIconImage.Source.ToString()))
                        {
                            this.State = NavigationPaneState.Normal;
                            this.tabControl.SelectedValue = this.headerImageDict[headerIconImage.Source.ToString()];
                        }
                    }
                }
                return;
            }
            catch (Exception ex)
            {
                // Any exception is swallowed, so a failing click leaves the pane in whatever state
                // it had reached.
                return;
            }
            finally
            {
                // Cleared on every exit, so the flag only ever describes the click that is ending.
                sourceDetectionFlag = false;
            }
        }

        /// <summary>
        /// Runs on every selection change, including ones made in code such as LoadPages selecting
        /// the thumbnail tab; the next header mouse-up clears it.
        /// </summary>
        private void SetNavigationPaneBtnPosition(object sender, SelectionChangedEventArgs e)
        {
            sourceDetectionFlag = true;
        }

        /// <summary>
        /// Assigning the current value does nothing and raises no event. Otherwise the new value
        /// goes to the field and the NavigationPane, the header icons are rewritten, and
        /// StateChanged is raised last.
        /// </summary>
        internal NavigationPaneState State
        {
            get
            {
                return this.navigationPaneState;
            }
            set
            {
                if (value == this.navigationPaneState)
                    return;
                this.navigationPaneState = value;
                // If the NavigationPane reports this write through InternalPropertyChanged,
                // InvokeLiveNaviPaneState finds both values equal, because the field was set
                // first, so the setter is not entered again.
                this.navPane.NavigationPaneState = value;

                switch (this.navigationPaneState)
                {
                    case NavigationPaneState.Normal:
                        AddCollapsedExpandHeaderIcon();
                        break;
                    case NavigationPaneState.Collapsed:
                        this.RevertNavigationPaneHeaders();
                        break;
                    case NavigationPaneState.Expanded:
                        this.ShowExpandedHeaderIcon();
                        break;
                    default:
                        break;
                }

                this.RaiseEvent(new NavigationPaneStateEventArgs(StateChangedEvent, navigationPaneState));
            }
        }

        internal DocControlManager DocumentManager
        {
            get
            {
                return this.docControlManager;
            }
            set
            {
                this.docControlManager = value;
            }
        }

        internal IView View
        {
            get
            {
                return this.docView;
            }
            set
            {
                this.docView = value;
            }
        }
        
        /// <summary>
        /// Can be called again: each handler is removed before it is added so it stays attached
        /// once, and ClearPages empties every structure before the pages are rebuilt.
        /// </summary>
        internal void LoadPages()
        {
            if (this.tabControl != null)
            {
                this.tabControl.SelectionChanged -= new SelectionChangedEventHandler(SetNavigationPaneBtnPosition);
                this.tabControl.SelectionChanged += new SelectionChangedEventHandler(SetNavigationPaneBtnPosition);
                if (this.navPane != null)
                {
                    this.navPane.InternalPropertyChanged -= new PropertyChangedEventHandler(InvokeLiveNaviPaneState);
                    this.navPane.InternalPropertyChanged += new PropertyChangedEventHandler(InvokeLiveNaviPaneState);
                }
                this.ClearPages();
                if (this.tabControl != null)
                    this.tabControl.ItemsSource = this.tabControlContentHolderList;
            }

            if (this.docControlManager != null)
            {
                // Every page returned goes into the NavigationPane and the icon map, but only
                // pages not already empty get a tab. A page that turns out empty after loading is
                // removed later in AttachHeaderButtonHandler.
                foreach (NavigationPageBase item in Utils.GetNavigationPage(this.docControlManager, this.docView, viewerPref))
                {
                    item.Background = this.Background;
                    this.navPane.Pages.Add(item);
                    NavigationItem tabHolder = new NavigationItem(item.PageIcon, item);
                    tabHolder.ButtonExpand = "Hide";
                    // Dictionary.Add throws on a duplicate key, so two pages with the same
                    // PageIcon stop the load here.
                    headerImageDict.Add(@"pack://application:,,,/Obretec.Controls.WPF;component/Resources/" + item.PageIcon, tabHolder);
                    item.Loaded += new RoutedEventHandler(AttachHeaderButtonHandler);
                    if (item.IsEmpty == false)
                    {
                        tabControlContentHolderList.Add(tabHolder);
                        this.navigationPagesList.Add(item);
                        // Stored after the add, so the count equals this holder's 1-based
                        // position.
                        navigationPagesDict.Add(item, this.tabControlContentHolderList.Count);
                        // A thumbnail page becomes the selected tab; with none, the selection is
                        // left to the tab control.
                        if (item is ThumbnailNavigationPageControl)
                            this.tabControl.SelectedItem = tabHolder;
                    }
                }
            }
        }

        /// <summary>
        /// Closes all navigation pages.
        /// </summary>
        internal void ClosePages()
        {
            // Only pages still in the page list are closed, meaning those that got a tab and were
            // not removed as empty.
            foreach (var item in this.NavigationPages)
            {
               item.Close();
            }
        }     

        /// <summary>
        /// Brings this control in line when the NavigationPane's state is changed from outside. The
        /// inequality check skips the echo of a value this control has just written.
        /// </summary>
        private void InvokeLiveNaviPaneState(Object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == Messages.on_key_navigationPaneState)
            {
                if (this.navigationPaneState != this.navPane.NavigationPaneState)
                    this.State = this.navPane.NavigationPaneState;
            }
        }

        internal void ClearPages()
        {
            // Runs before the holders are cleared, so the icon reset acts on the old tabs. If the
            // state is already Normal, the setter returns at once and no event is raised.
            this.State = NavigationPaneState.Normal;
            if (this.tabControl != null)
                this.tabControl.ItemsSource = null;
            if (this.tabControlContentHolderList != null)
                this.tabControlContentHolderList.Clear();
            this.NavigationPages.Clear();
            // Also empties the NavigationPane's page collection, which LoadPages refills with
            // every page, empty ones included.
            this.navPane.Pages.Clear();
            navigationPagesDict.Clear();
            headerImageDict.Clear();
        }

        /// <summary>
        /// Swaps every tab's expand button image to the expanded icon; the header icons are left as
        /// they are.
        /// </summary>
        private void ShowExpandedHeaderIcon()
        {
            foreach (NavigationItem item in this.tabControlContentHolderList)
            {
                item.ButtonExpand = expanded;
            }
        }

        /// <summary>
        /// In the collapsed state each tab header shows the image named by the page's TooltipText.
        /// That URI is added to the icon map, so clicks on the collapsed header still resolve to
        /// the holder.
        /// </summary>
        private void RevertNavigationPaneHeaders()
        {
            foreach (NavigationItem item in this.tabControlContentHolderList)
            {
                item.PageIcon = item.NavigationPage.TooltipText;
                string headerIconSrc = @"pack://application:,,,/Obretec.Controls.WPF;component/Resources/" + item.PageIcon;
                if (this.headerImageDict.ContainsKey(headerIconSrc))
                    continue;
                else
                {
                    this.headerImageDict.Add(headerIconSrc, item);
                }
            }
        }

        /// <summary>
        /// Restores the normal icon and expand button on every tab and registers the icon URI if it
        /// is missing. Existing entries are kept, so the map only grows until ClearPages.
        /// </summary>
        private void AddCollapsedExpandHeaderIcon()
        {
            foreach (NavigationItem item in this.tabControlContentHolderList)
            {
                item.ButtonExpand = expand;
                item.PageIcon = item.NavigationPage.PageIcon;

                string headerIconSrc = @"pack://application:,,,/Obretec.Controls.WPF;component/Resources/" + item.PageIcon;
                if (this.headerImageDict.ContainsKey(headerIconSrc))
                    continue;
                else
                {
                    this.headerImageDict.Add(headerIconSrc, item);
                }
            }
        }

        /// <summary>
        /// Wired to the collapse label found in the tab content template.
        /// </summary>
        private void CollapseNavigationPane(object sender, RoutedEventArgs e)
        {
            this.State = NavigationPaneState.Collapsed;
        }

        /// <summary>
        /// Wired to the expand label. It toggles between Expanded and Normal, so clicking it while
        /// collapsed expands the pane.
        /// </summary>
        private void SurfaceHeaderButton(object sender, RoutedEventArgs e)
        {
            if (this.navigationPaneState == NavigationPaneState.Expanded)
                this.State = NavigationPaneState.Normal;
            else
                this.State = NavigationPaneState.Expanded;
        }
               
        /// <summary>
        /// Runs each time a page raises Loaded. It first finds the collapse and expand labels
        /// inside the tab control's current content, then removes the page's tab if the page loaded
        /// empty.
        /// </summary>
        private void AttachHeaderButtonHandler(object sender, RoutedEventArgs e)
        {
            if (e.Source == null)
                return;

            try
            {
                ContentPresenter contentPresenter = tabControl.Template.FindName(Messages.P_partContentPresenter, tabControl) as ContentPresenter;

                if (contentPresenter != null)
                {
                    // The labels belong to the content template, so they exist only for the
                    // content currently presented. Looking them up on every page load keeps the
                    // fields on the live instances.
                    this.btnCollapsed = tabControl.ContentTemplate.FindName(P_partbtnCollapsed, contentPresenter) as Label;

                    if (this.btnCollapsed != null)
                    {
                        // Removing the same handler before adding it means repeated Loaded events
                        // leave exactly one subscription.
                        this.btnCollapsed.MouseLeftButtonUp -= new MouseButtonEventHandler(CollapseNavigationPane);
                        this.btnCollapsed.MouseLeftButtonUp += new MouseButtonEventHandler(CollapseNavigationPane);
                    }

                    this.btnExpanded = tabControl.ContentTemplate.FindName(P_partbtnExpanded, contentPresenter) as Label;

                    if (this.btnExpanded != null)
                    {
                        this.btnExpanded.MouseLeftButtonUp -= new MouseButtonEventHandler(SurfaceHeaderButton);
                        this.btnExpanded.MouseLeftButtonUp += new MouseButtonEventHandler(SurfaceHeaderButton);
                    }
                }
            }
            catch (Exception ex)
            {
                //catch blocks is only to ensure that the necesssary btns required to change NaviPane state are acquired before it is accessed
            }

            // Loaded is raised on the page itself, so the source is the page this handler was
            // attached to in LoadPages.
            NavigationPageBase cntrlContentHolder = e.Source as NavigationPageBase;
            // The page list runs in step with the tab items, so its index is the tab's. The later
            // pages move up one place.
            if (cntrlContentHolder.IsEmpty == true)//The controls get dynamically loaded to NaviPane  and hence this adding this check
            {
                int index = this.navigationPagesList.IndexOf(cntrlContentHolder);
                this.tabControlContentHolderList.RemoveAt(index);
                this.navigationPagesList.RemoveAt(index);
                this.navigationPagesDict.Remove(cntrlContentHolder);
                // Renumbers the positions stored in the map. For example, with four tabs stored as
                // 1 to 4, removing index 1 leaves three pages, and the loop rewrites the last two
                // from 3 and 4 to 2 and 3.
                for (int later = index; later < this.navigationPagesList.Count; later++)
                    this.navigationPagesDict[this.navigationPagesList[later]] = later + 1;
                // The control itself is the event source; listeners receive it through the
                // bubbling PageRemoved event.
                this.RaiseEvent(new RoutedEventArgs(PageRemovedEvent, this));
            }            
        }

        /// <summary>
        /// Toggles between Collapsed and Normal whenever a known header icon is clicked, whichever
        /// tab it belongs to, and an Expanded pane collapses. Exceptions are swallowed.
        /// </summary>
        private void AttachImageEvents(object sender, MouseButtonEventArgs e)
        {
            try
            {
                if (e.OriginalSource == null)
                    return;
                Image headerIconImage = e.OriginalSource as Image;
                if (headerIconImage != null)
                {
                    if (this.headerImageDict.ContainsKey(headerIconImage.Source.ToString()))
                    {
                        if (this.State == NavigationPaneState.Collapsed)
                            this.State = NavigationPaneState.Normal;
                        else
                            this.State = NavigationPaneState.Collapsed;
                    }
                }
                return;
            }
            catch (Exception ex)
            {
                return;
            }
        }
        #endregion Methods
    }
}
