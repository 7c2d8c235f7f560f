/*
 * Holds the navigation pane's settings and state, and owns the WPF NavigationPaneControl that
 * shows them. Attach stores the manager, view and preferences and builds the control from them;
 * until then, every call that forwards to the control does nothing because of the null-conditional
 * operator. State changes flow back from the control's StateChanged event into the
 * NavigationPaneState setter. That setter, like the Visibility setter, raises the public
 * PropertyChanged event and then InternalPropertyChanged, but only when the value actually
 * differs.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

using Obretec.Core.Viewer;
using Obretec.PageManager;
using Visibility = Obretec.Core.Viewer.Visibility;

namespace Obretec.Controls.WPF
{
    /// <summary>
    /// The converter lets a property grid show this object's properties as an expandable node.
    /// </summary>
    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class NavigationPane : INotifyPropertyChanged
    {
        /// <summary>
        /// Backing field for Percentage, starting at 20; the setter keeps it within 0 to 100.
        /// </summary>
        private int m_AutoShowInterval = 20;
        private NavigationPaneState m_NavigationPaneState;
        private Visibility m_Visibility;
        private IView m_DocumentView;
        private ViewerPreferences m_Preferences;
        private readonly List<IBaseNavigationPage> m_Pages = new List<IBaseNavigationPage>();
        private DocControlManager m_DocControlManager;
        private NavigationPaneControl navigationPaneControl;
        private IBaseNavigationPage m_CurrentPage;
        private List<IBaseNavigationPage> m_CustomPages;
    
        internal event PropertyChangedEventHandler InternalPropertyChanged;

        internal List<IBaseNavigationPage> Pages
        {
            get { return m_Pages; }
        }

        internal int Percentage
        {
            get { return m_AutoShowInterval; }
            set
            {
                // Clamps instead of throwing: setting 150 stores 100, setting -5 stores 0, and 35
                // is kept as given.
                if (value < 0)
                    m_AutoShowInterval = 0;
                else if (value > 100)
                    m_AutoShowInterval = 100;
                else
                    m_AutoShowInterval = value;
            }
        }
        /// <summary>
        /// Must run before the control exists; calling it again builds a new control from the new
        /// arguments and replaces the stored reference.
        /// </summary>
        internal void Attach(DocControlManager manager, IView documentView, ViewerPreferences prefs)
        {
            m_DocControlManager = manager;
            m_DocumentView = documentView;
            m_Preferences = prefs;
            CreateNavigationPaneControl();
        }
        
        internal NavigationPaneControl GetPaneControl()
        {
            return navigationPaneControl;
        }

        private void CreateNavigationPaneControl()
        {
            navigationPaneControl = new NavigationPaneControl(this, m_DocControlManager, m_DocumentView, m_Preferences);
            // Each handler is removed before it is added, so it ends up attached exactly once on
            // this control.
            navigationPaneControl.Loaded -= navigationPaneControl_Loaded;
            navigationPaneControl.PageRemoved -= navigationPaneControl_PageRemoved;
            navigationPaneControl.Loaded += navigationPaneControl_Loaded;
            navigationPaneControl.PageRemoved += navigationPaneControl_PageRemoved;
            navigationPaneControl.StateChanged -= navigationPaneControl_StateChanged;
            navigationPaneControl.StateChanged += navigationPaneControl_StateChanged;
        }

        private void navigationPaneControl_StateChanged(object sender, NavigationPaneStateEventArgs e)
        {
            // Routes the control's state through the property setter so that listeners on both
            // change events hear about it.
            NavigationPaneState = e.State;
        }

        private void navigationPaneControl_Loaded(object sender, RoutedEventArgs e)
        {
        }

        private void navigationPaneControl_PageRemoved(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Provides the means to specify the show/hide mode of the Page Navigation Pane.
        /// </summary>
        public Visibility Visibility
        {
            // Visibility here is the viewer's own type, brought in through the alias at the top of
            // the file, not the WPF enum.
            get { return m_Visibility; }
            set
            {
                if (m_Visibility != value)
                {
                    m_Visibility = value;
                    OnPropertyChanged("Visibility");
                    FirePropertyChanged(this, new PropertyChangedEventArgs("Visibility"));
                }
            }
        }
        public NavigationPaneState NavigationPaneState
        {
            get { return m_NavigationPaneState; }
            set
            {
                // The equality check means repeated reports of the same state raise no events.
                if (m_NavigationPaneState != value)
                {
                    m_NavigationPaneState = value;
                    OnPropertyChanged("NavigationPaneState");
                    FirePropertyChanged(this, new PropertyChangedEventArgs("NavigationPaneState"));
                }
            }
        }

        internal IBaseNavigationPage CurrentPage
        {
            get { return m_CurrentPage; }
            set { m_CurrentPage = value; }
        }

        internal List<IBaseNavigationPage> PageHistory
        {
            // Starts null and stays null until assigned.
            get { return m_CustomPages; }
            set { m_CustomPages = value; }
        }

        /// <summary>
        /// deinitializes the Page Navigation Pane control
        /// </summary>
        public void Close()
        {
            // Does the same as ReleaseControl: asks the control to close its pages, and does
            // nothing before Attach.
            navigationPaneControl?.ClosePages();
        }

        public bool IsEmpty()
        {
            return false;
        }

        /// <summary>
        /// refresh the Page Navigation Pane control
        /// </summary>
        public void InvalidateControl()
        {
            // Reloads the page currently selected in the control.
            navigationPaneControl?.LoadSelectedPage();
        }

        /// <summary>
        /// implements the page layout
        /// </summary>
        public void EnforcePageLayout()
        {
            // Forwards to the control's UnloadSelectedPage, the counterpart of InvalidateControl.
            navigationPaneControl?.UnloadSelectedPage();
        }

        private void FirePropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            InternalPropertyChanged?.Invoke(sender, e);
        }

        internal void ReleaseControl()
        {
            navigationPaneControl?.ClosePages();
        }
        #region INotifyPropertyChange
        public event PropertyChangedEventHandler PropertyChanged;

        private void OnPropertyChanged(string propertyName)
        {
            // Copying the delegate to a local means a handler removed on another thread between
            // the check and the call cannot cause a call through null.
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null) handler(this, new PropertyChangedEventArgs(propertyName));
        }
        #endregion
    }
}
