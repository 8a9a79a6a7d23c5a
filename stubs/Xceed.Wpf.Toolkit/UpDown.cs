// Stand-in for the Xceed WPF Toolkit's DoubleUpDown and DateTimePicker: text boxes that parse and
// show their Value with the given format.
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")]

namespace Xceed.Wpf.Toolkit
{
    public class DoubleUpDown : TextBox
    {
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(nameof(Value), typeof(double?), typeof(DoubleUpDown),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((DoubleUpDown)d).ShowValue()));
        public static readonly DependencyProperty MinimumProperty = DependencyProperty.Register(nameof(Minimum), typeof(double?), typeof(DoubleUpDown));
        public static readonly DependencyProperty MaximumProperty = DependencyProperty.Register(nameof(Maximum), typeof(double?), typeof(DoubleUpDown));
        /// <summary>
        /// Increment is stored but never read. This stub has no spinner buttons, arrow keys or
        /// wheel handling, so Value changes only through typed text or a binding. The toolkit's
        /// DoubleUpDown steps Value by Increment.
        /// </summary>
        public static readonly DependencyProperty IncrementProperty = DependencyProperty.Register(nameof(Increment), typeof(double?), typeof(DoubleUpDown), new PropertyMetadata(1.0));
        public static readonly DependencyProperty FormatStringProperty = DependencyProperty.Register(nameof(FormatString), typeof(string), typeof(DoubleUpDown), new PropertyMetadata("", (d, e) => ((DoubleUpDown)d).ShowValue()));

        public double? Value { get => (double?)GetValue(ValueProperty); set => SetValue(ValueProperty, value); }
        public double? Minimum { get => (double?)GetValue(MinimumProperty); set => SetValue(MinimumProperty, value); }
        public double? Maximum { get => (double?)GetValue(MaximumProperty); set => SetValue(MaximumProperty, value); }
        public double? Increment { get => (double?)GetValue(IncrementProperty); set => SetValue(IncrementProperty, value); }
        public string FormatString { get => (string)GetValue(FormatStringProperty); set => SetValue(FormatStringProperty, value); }

        private void ShowValue() => Text = Value?.ToString(FormatString, CultureInfo.CurrentCulture) ?? "";

        protected override void OnTextChanged(TextChangedEventArgs e)
        {
            base.OnTextChanged(e);
            if (double.TryParse(Text, NumberStyles.Float, CultureInfo.CurrentCulture, out var v))
            {
                if (Minimum.HasValue && v < Minimum.Value) v = Minimum.Value;
                if (Maximum.HasValue && v > Maximum.Value) v = Maximum.Value;
                SetCurrentValue(ValueProperty, v);
            }
        }
    }

    public enum DateTimeFormat { Custom, FullDateTime, LongDate, LongTime, MonthDay, RFC1123, ShortDate, ShortTime, SortableDateTime, UniversalSortableDateTime, YearMonth, FullDateShortTime }

    /// <summary>
    /// Only a text box: this stub has no drop-down calendar or spinner, unlike the toolkit's
    /// DateTimePicker.
    /// </summary>
    public class DateTimePicker : TextBox
    {
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(nameof(Value), typeof(DateTime?), typeof(DateTimePicker),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((DateTimePicker)d).ShowValue()));
        public static readonly DependencyProperty FormatProperty = DependencyProperty.Register(nameof(Format), typeof(DateTimeFormat), typeof(DateTimePicker), new PropertyMetadata(DateTimeFormat.FullDateTime, (d, e) => ((DateTimePicker)d).ShowValue()));
        public static readonly DependencyProperty FormatStringProperty = DependencyProperty.Register(nameof(FormatString), typeof(string), typeof(DateTimePicker));

        public DateTime? Value { get => (DateTime?)GetValue(ValueProperty); set => SetValue(ValueProperty, value); }
        public DateTimeFormat Format { get => (DateTimeFormat)GetValue(FormatProperty); set => SetValue(FormatProperty, value); }
        public string FormatString { get => (string)GetValue(FormatStringProperty); set => SetValue(FormatStringProperty, value); }

        private string Pattern
        {
            get
            {
                var f = CultureInfo.CurrentCulture.DateTimeFormat;
                switch (Format)
                {
                    case DateTimeFormat.Custom: return FormatString;
                    case DateTimeFormat.FullDateShortTime: return f.LongDatePattern + " " + f.ShortTimePattern;
                    case DateTimeFormat.ShortDate: return f.ShortDatePattern;
                    case DateTimeFormat.LongDate: return f.LongDatePattern;
                    case DateTimeFormat.ShortTime: return f.ShortTimePattern;
                    case DateTimeFormat.LongTime: return f.LongTimePattern;
                    // MonthDay, RFC1123, SortableDateTime, UniversalSortableDateTime and YearMonth
                    // all fall back to the full date-time pattern in this stub, unlike the
                    // toolkit, which shows each in its own pattern.
                    default: return f.FullDateTimePattern;
                }
            }
        }

        private void ShowValue() => Text = Value?.ToString(Pattern, CultureInfo.CurrentCulture) ?? "";

        protected override void OnLostFocus(RoutedEventArgs e)
        {
            base.OnLostFocus(e);
            if (DateTime.TryParse(Text, CultureInfo.CurrentCulture, DateTimeStyles.None, out var v)) SetCurrentValue(ValueProperty, v);
            else if (string.IsNullOrWhiteSpace(Text)) SetCurrentValue(ValueProperty, null);
            ShowValue();
        }
    }
}
