/*
 * Defines the navigation pane's thumbnail page, which supplies a fixed icon name, caption and
 * expand text, takes its default style from the assembly's theme, and keeps its expanded flag in a
 * field. Its event, state and apply overrides do nothing.
 */
using System.Windows;
using System.Windows.Media;

namespace Obretec.Controls.WPF
{
    /// <summary>
    /// The page of page thumbnails. The thumbnails themselves are drawn by the viewer engine.
    /// </summary>
    internal class ThumbnailNavigationPageControl : NavigationPageBase
    {
        /// <summary>
        /// Backs IsExpanded. It starts false, so the page begins collapsed until something sets it.
        /// </summary>
        private bool navigable = false;

        static ThumbnailNavigationPageControl()
        {
            // Points the default style key at this type, so WPF looks for its style in the
            // assembly's own Themes/Generic.xaml, where ThemeInfo says the generic resources are.
            // Without this, the base class's style would be used.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(ThumbnailNavigationPageControl), new FrameworkPropertyMetadata(typeof(ThumbnailNavigationPageControl)));
        }

        public override bool IsEmpty
        {
            get { return false; }
        }

        /// <summary>
        /// PageIconConverter turns this file name into the icon's pack URI under the assembly's
        /// Resources folder.
        /// </summary>
        public override string PageIcon
        {
            get { return "Thumbnail.png"; }
        }

        public override string TooltipText
        {
            get { return "Thumbnail_s.png"; }
        }

        public override string ExpandText
        {
            get { return "Open Page Thumbnails (F2)"; }
        }

        public override string PageCaption
        {
            get { return "Page Thumbnails"; }
        }

        //Surface this property from ThumbnailNavigationPage
        public Brush Background
        {
            get { return base.Background; }
            set { base.Background = value; }
        }

        internal override bool IsExpanded
        {
            get { return navigable; }
            set { navigable = value; }
        }

        internal override void AttachEvents()
        {
        }

        public override void SetPrevPageState()
        {
        }

        internal override void INTERNAL_InitializeForSelectedPageListControl()
        {
        }

        public override void INTERNAL_InitializeForOptionsDialog()
        {
        }

        public override void Apply()
        {
        }
    }
}
