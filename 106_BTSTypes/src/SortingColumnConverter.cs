namespace BTSTypes
{
    using System;
    using System.ComponentModel;
    using System.Globalization;

    /// <summary>
    /// Converts the string from UrlPath and create value to SortingColumn enum.
    /// </summary>
    /// <remarks> Have to convert the string to SortingColumn enum because there is no apostrophe "'" allowed in the enum naming</remarks> 
    class SortingColumnConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            if (sourceType == typeof(string))
            {
                return true;
            }
            return base.CanConvertFrom(context, sourceType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            if (value is string s)
            {
                if (s == "subject, code")
                {
                    return SortingColumn.Subject;
                }
                if (Enum.TryParse(s, true, out SortingColumn sortingColumn))
                {
                    return sortingColumn;
                }
            }
            return base.ConvertFrom(context, culture, value);
        }
    }
}
