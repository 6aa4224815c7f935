using System;
using System.Globalization;
using belnetor.Mde.Next.Data;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Converters
{
  public class MdeDecimalConverter : IValueConverter
  {
    /// <summary>
    /// This is set by the last ConvertBack and read by the next Convert, so one instance must serve
    /// one input field.
    /// </summary>
    private bool _lastSeparator;

    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
      if (value == null) return null;
      var val = value as decimal?;
      var result = val?.ToString(CultureInfo.CurrentCulture);
      return _lastSeparator ? result + CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator : result;
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
    {
      var val = value as string;
      if (val == null) return null;
      // A trailing "." or "," (ToMdeDecimal takes either) is lost when the text becomes a decimal,
      // so it is remembered here. For example, "12," becomes 12, and Convert shows the separator
      // again so typing can continue.
      _lastSeparator = val.EndsWith(".") || val.EndsWith(",");
      return val.ToMdeDecimal();
    }
  }
}
