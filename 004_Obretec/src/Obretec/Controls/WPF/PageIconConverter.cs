using System;
using System.Globalization;
using System.Windows.Data;

namespace Obretec.Controls.WPF
{
    /// <summary>
    /// Turns a PageIcon file name into the pack URI of the icon among this assembly's resources,
    /// the same string NavigationPaneControl keys its header icons by.
    /// </summary>
    internal class PageIconConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return "pack://application:,,,/Obretec.Controls.WPF;component/Resources/" + value;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
