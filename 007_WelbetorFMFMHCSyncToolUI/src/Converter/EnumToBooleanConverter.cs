/*
 * Maps an enum property to a radio button's checked state and back, with the enum member's name
 * passed as the binding parameter. Convert compares the bound value with the member parsed from
 * that name, and ConvertBack turns a check into that member.
 */
using System;
using System.Windows.Data;
using System.Windows;

namespace Welbetor.FM.FMHCSyncTool.UI.Converter
{
    public class EnumToBooleanConverter :IValueConverter
    {

        public object Convert(object value, Type targetType, object param, System.Globalization.CultureInfo culture)
        {
            string checkValue = param as string;
            if (checkValue == null)
            {
                // Without a name string there is nothing to compare, so UnsetValue makes the
                // binding fall back to its default instead of showing a state.
                return DependencyProperty.UnsetValue;
            }
            if (!Enum.IsDefined(value.GetType(), value))
            {
                return DependencyProperty.UnsetValue;
            }
            
            // Example: bound value Mode.B (1) with parameter "B" parses to 1 and gives true, while
            // parameter "A" gives false. The name is parsed against the value's own enum type, so
            // it must be a member of that type.
            object enumValue = Enum.Parse(value.GetType(), checkValue);
            if ((int)enumValue == (int)value)
            {
                return true;
            }
            return false;           
        }
       

        public object ConvertBack(object value, Type targetType, object param, System.Globalization.CultureInfo culture)
        {
            string checkValue = param as string;
            if (checkValue == null)
            {
                return DependencyProperty.UnsetValue;
            }
            // Only a check sets the named member; the uncheck of the other radio button of the
            // group leaves the source as it is.
            if (!(value is bool) || !(bool)value)
            {
                return Binding.DoNothing;
            }
            // The enum type comes from targetType, the type of the bound source property.
            return Enum.Parse(targetType, checkValue);
        }
    }
}
