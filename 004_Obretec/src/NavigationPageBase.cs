/*
 * Abstract WPF control base for the pages the navigation pane hosts. Subclasses supply the icon,
 * texts, caption and expanded state, along with the page-specific setup, apply and restore steps.
 * They report changes through NavigationPropertyChanged by calling RaisePropertyChanged.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using Obretec.Core.Viewer;

abstract class NavigationPageBase : Control, IBaseNavigationPage
{
    static NavigationPageBase()
    {
        // Overriding the key here makes every subclass that does not override it again use the
        // default style keyed by NavigationPageBase.
        DefaultStyleKeyProperty.OverrideMetadata(typeof(NavigationPageBase), new FrameworkPropertyMetadata(typeof(NavigationPageBase)));
    }

    public abstract string PageIcon { get; }
    public abstract string TooltipText { get; }
    public abstract string ExpandText { get; }
    public abstract bool IsEmpty { get; }
    public abstract string PageCaption { get; }
    internal abstract bool IsExpanded { get; set; }
    internal NavigationPageBase AsPage
    {
        get { return this; }
    }
    internal event PropertyChangedEventHandler NavigationPropertyChanged;

    internal abstract void INTERNAL_InitializeForSelectedPageListControl();

    internal abstract void AttachEvents();

    public abstract void SetPrevPageState();

    public static List<string> GetDefaultPages()
    {
        return null;
    }

    /// <summary>
    /// The base version does nothing; subclasses may override it.
    /// </summary>
    public virtual void Close()
    {

    }

    protected void RaisePropertyChanged(string propertyName = "")
    {
        NavigationPropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }

    public abstract void INTERNAL_InitializeForOptionsDialog();

    public abstract void Apply();
}
