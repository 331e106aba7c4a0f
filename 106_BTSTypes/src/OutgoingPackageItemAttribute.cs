/*
 * Stores a package item's attribute value as a single string and converts typed values to and from
 * that string. The SetValue overloads and their matching constructors write int, double, bool and
 * DateTime values with the invariant culture, so the stored text does not depend on the machine's
 * culture. The generic SetValue picks one of these overloads by type. GetValue parses the text
 * back, but only after checking that the linked template's DataType matches the requested type.
 * For that reason the template relation must be loaded before any read.
 */
using BRIRIBEX.Model.Enum;
using System;
using System.Globalization;
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingPackageItemAttribute : BtsEntity
    {
        [RelatedClass("OPItem_PckgItemAttrs", "OPItem", Direction.Forward, false)]
        public OutgoingPackageItem OutgoingPackageItem { get; set; }

        [RelatedClass("PckgItemAttrTmpl_PckgItemAttrs", "PckgItemAttrTmpl", Direction.Forward, false)]
        public OutgoingPackageItemAttributeTemplate PackageItemAttributeTemplate { get; set; }

        //polymorphic attribute
        public virtual string Value { get; set; }

        public OutgoingPackageItemAttribute() : base()
        { }

        public void SetValue(int value)
        {
            Value = value.ToString(CultureInfo.InvariantCulture);
        }

        public OutgoingPackageItemAttribute(int value) : this()
        {
            SetValue(value);
        }

        public void SetValue(string value)
        {
            Value = value;
        }

        public OutgoingPackageItemAttribute(string value) : this()
        {
            SetValue(value);
        }

        public void SetValue(double value)
        {
            // Under a culture that uses a comma as the decimal mark, 1.5 still becomes "1.5",
            // which matches the invariant parse in GetValue.
            Value = value.ToString(CultureInfo.InvariantCulture);
        }

        public OutgoingPackageItemAttribute(double value) : this()
        {
            SetValue(value);
        }

        public void SetValue(bool value)
        {
            // A true value is stored as "True", which Convert.ToBoolean in GetValue accepts.
            Value = value.ToString(CultureInfo.InvariantCulture);
        }

        public OutgoingPackageItemAttribute(bool value) : this()
        {
            SetValue(value);
        }

        public void SetValue(DateTime value)
        {
            // Invariant DateTime text uses the MM/dd/yyyy HH:mm:ss pattern, so fractions of a
            // second are not kept when the value is read back.
            Value = value.ToString(CultureInfo.InvariantCulture);
        }

        public OutgoingPackageItemAttribute(DateTime value) : this()
        {
            SetValue(value);
        }

        public void SetValue<T>(T value)
        {
            var type = typeof(T);

            // When T is object, the runtime type chooses the overload. For example,
            // SetValue<object>(3) goes to the int overload and stores "3". A null value in that
            // case makes value.GetType() throw NullReferenceException.
            SetValue(type == typeof(object) ? value.GetType() : type, value);
        }

        private void SetValue(Type type, object value)
        {
            // Only exact type matches are accepted. An int?, long, float or any other type falls
            // through to ArgumentException and leaves Value unchanged.
            if (type == typeof(string)) { SetValue((string)value); return; }
            if (type == typeof(int)) { SetValue((int)value); return; }
            if (type == typeof(double)) { SetValue((double)value); return; }
            if (type == typeof(bool)) { SetValue((bool)value); return; }
            if (type == typeof(DateTime)) { SetValue((DateTime)value); return; }

            throw new ArgumentException();
        }

        /// <summary>
        /// The template's DataType decides how the text is parsed, and T must be exactly the CLR
        /// type for that data type. A mismatch throws InvalidCastException before any parsing. For
        /// example, GetValue&lt;long&gt;() on an Integer template throws even when Value is "5".
        /// </summary>
        public virtual T GetValue<T>()
        {
            var type = typeof(T);

            // A missing template relation or a None data type throws, because no conversion can be
            // chosen.
            if (PackageItemAttributeTemplate == null || PackageItemAttributeTemplate.DataType == AttributeDataType.None)
                throw new Exception("Cant read attribute data type");

            switch (PackageItemAttributeTemplate.DataType)
            {
                case AttributeDataType.String:
                // File attributes share the string path, so their Value comes back unparsed.
                case AttributeDataType.File:
                    if (type != typeof(string)) //exception may be thrown by implicit cast
                        throw new InvalidCastException();

                    return (T)(object)Value;
                case AttributeDataType.Integer:
                    if (type != typeof(int))
                        throw new InvalidCastException();

                    // A null Value gives 0 here, not an exception; text that does not fit an int
                    // throws FormatException or OverflowException. The double, bool and DateTime
                    // cases behave the same way, giving 0, false or DateTime.MinValue for null.
                    return (T)(object)Convert.ToInt32(Value, CultureInfo.InvariantCulture);
                case AttributeDataType.Double:
                    if (type != typeof(double))
                        throw new InvalidCastException();

                    return (T)(object)Convert.ToDouble(Value, CultureInfo.InvariantCulture);
                case AttributeDataType.Boolean:
                    if (type != typeof(bool))
                        throw new InvalidCastException();

                    return (T)(object)Convert.ToBoolean(Value, CultureInfo.InvariantCulture);
                case AttributeDataType.DateTime:
                    if (type != typeof(DateTime))
                        throw new InvalidCastException();

                    return (T)(object)Convert.ToDateTime(Value, CultureInfo.InvariantCulture);
                default:
                    // Any other DataType value also throws InvalidCastException.
                    throw new InvalidCastException();
            }

        }
    }
}
