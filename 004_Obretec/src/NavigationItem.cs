/*
 * Pairs a navigation page with an icon string for display. The icon and the expand text are WPF
 * dependency properties held on the item itself. The caption and the page come straight from the
 * wrapped NavigationPageBase, so they change only when that page does.
 */
using System.Windows;

internal class NavigationItem : DependencyObject
{
    #region <====PageIcon====>            
    public static readonly DependencyProperty PageIconProperty = DependencyProperty.Register("PageIcon", typeof(string), typeof(NavigationItem));
    public string PageIcon
    {
        get { return (string)GetValue(PageIconProperty); }
        set { SetValue(PageIconProperty, value); }
    }
    #endregion
    #region <====PageCaption====>
    public string PageCaption
    {
        get { return m_CustomPage.PageCaption; }
    }
    #endregion
    #region <====NavigationPage====>
    /// <summary>
    /// Set only by the constructor, which does not check it for null; PageCaption reads through it.
    /// </summary>
    private NavigationPageBase m_CustomPage;
    public NavigationPageBase NavigationPage
    {
        get { return m_CustomPage; }
    }
    #endregion

    public NavigationItem(string icon, NavigationPageBase customPage)
    {
        PageIcon = icon;
        m_CustomPage = customPage;
    }
    #region <====ButtonExpand command property====>
    public static readonly DependencyProperty ButtonExpandProperty = DependencyProperty.Register("ButtonExpand", typeof(string), typeof(NavigationItem));
    public string ButtonExpand
    {
        get { return (string)GetValue(ButtonExpandProperty); }
        set { SetValue(ButtonExpandProperty, value); }
    }
    #endregion
}
