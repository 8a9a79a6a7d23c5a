/*
 * Turns a string into a WPF element for display. Text containing URLs becomes a wrapping TextBlock
 * whose URLs are clickable hyperlinks that open through the shell, while empty text or text
 * without URLs becomes a DevExpress TextEdit. The multi-value Convert applies two checks before
 * calling the single-value Convert, which does the actual building. Both ConvertBack methods
 * throw, so bindings must be one-way.
 */
using System;
using System.Data.SqlTypes;
using System.Diagnostics;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;

using DevExpress.Xpf.Editors;

using SELVEREN.Common.Logging;

namespace SELVEREN.Aspect.Desktop.Converters
{
    public class StringToTextBlockConverter : IMultiValueConverter, IValueConverter
    {
        private readonly Regex _urlMatchEx =
            new Regex(
                @"((?:(?:https?|ftp|gopher|telnet|file|notes|ms-help):(?://|\\\\)(?:www\.)?|www\.)[\w\d:#@%/;$()~_?\+,\-=\\.&]+)");

        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            var value = values[0] as string;

            // Empty input gives a disabled, dimmed placeholder here, whereas the single-value path
            // leaves its placeholder enabled.
            if (string.IsNullOrWhiteSpace(value))
            {
                var textEdit = new TextEdit {IsReadOnly = true};
                textEdit.IsEnabled = false;
                textEdit.Opacity = 0.6;
                return textEdit;
            }
            if (values.Length > 1)
            {
                var uiElement = values[1] as FrameworkElement;
                if (uiElement != null)
                {
                    // When a second bound value is a FrameworkElement that is not visible, no
                    // element is built and null is returned.
                    if (uiElement.Visibility != Visibility.Visible)
                    {
                        return null;
                    }
                }
            }

            return Convert(value, targetType, parameter, culture);
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var content = value as string;

            if (string.IsNullOrWhiteSpace(content))
            {
                var textEdit = new TextEdit {IsReadOnly = true};
                textEdit.Opacity = 0.6;
                return textEdit;
            }

            var textBlock = new TextBlock
            {
                TextWrapping = TextWrapping.Wrap,
                Margin = new Thickness(5, 2, 5, 2)
            };

            int lastPosition = 0;
            foreach (Match match in _urlMatchEx.Matches(content))
            {
                if (match.Index != lastPosition)
                {
                    var plainText = content.Substring(lastPosition, match.Index - lastPosition);
                    textBlock.Inlines.Add(new Run(plainText));
                }

                try
                {
                    var link = new Hyperlink(new Run(match.Value)) { NavigateUri = new Uri(match.Value) };
                    link.Click += OnUrlClick;

                    textBlock.Inlines.Add(link);
                }
                catch (Exception ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
// ReSharper disable AssignNullToNotNullAttribute
                    textBlock.Inlines.Add(new Run(match.Value));
// ReSharper restore AssignNullToNotNullAttribute
                }

                lastPosition = (match.Index + match.Length);
            }

            // Every match has nonzero length, so lastPosition stays 0 only when no URL was found;
            // otherwise the remaining tail, possibly empty, is appended.
            if (lastPosition != 0)
            {
                textBlock.Inlines.Add(new Run(content.Substring(lastPosition)));
                return textBlock;
            }
// ReSharper disable CSharpWarnings::CS0612
            var textEdit2 = new TextEdit { IsReadOnly = true };
            textEdit2.Text = content;
// ReSharper restore CSharpWarnings::CS0612
            textEdit2.IsEnabled = false;
            textEdit2.Background = System.Windows.Media.Brushes.Transparent;
            textEdit2.TextWrapping = TextWrapping.Wrap;
            textEdit2.MaxHeight = 175;
            textEdit2.VerticalScrollBarVisibility = ScrollBarVisibility.Auto;
            return textEdit2;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }

        private void OnUrlClick(object sender, RoutedEventArgs e)
        {
            try
            {
                var hyperlink = sender as Hyperlink;
                if (hyperlink != null)
                {
                    // Hands the URI to the shell, which opens it with the default handler; any
                    // failure is logged and swallowed so a click never throws into the UI.
                    Process.Start(hyperlink.NavigateUri.ToString());
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Error(ex.Message, ex);
            }
        }
    }
}
