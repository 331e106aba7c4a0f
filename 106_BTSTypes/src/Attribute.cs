/*
 * Stores one typed attribute as a name, a data type tag and a string value. Each typed SetValue
 * overload and its matching constructor write the value as an invariant-culture string and set
 * DataType to match. GetValue reverses this, parsing the string back with invariant culture, and
 * only when the requested type matches the stored tag. The generic SetValue dispatches to the
 * typed overloads, so the five types string, int, double, bool and DateTime are the only ones that
 * can be stored or read.
 */
using BRIRIBEX.Model.Enum;
using System;
using System.Globalization;

namespace BTSTypes
{
  public class Attribute : BtsEntity
  {
    public virtual string Name { get; set; }
    public virtual AttributeDataType DataType { get; set; }
    public virtual string Value { get; set; }

    public Attribute()
    {
    }

    public void SetValue(int value)
    {
      // Invariant culture keeps the stored text the same on every machine, so 1234 is always
      // "1234" with no group separator, and GetValue can parse it back.
      Value = value.ToString(CultureInfo.InvariantCulture);
      DataType = AttributeDataType.Integer;
    }

    public Attribute(int value)
    {
      SetValue(value);
    }

    public void SetValue(string value)
    {
      Value = value;
      DataType = AttributeDataType.String;
    }

    public Attribute(string value)
    {
      SetValue(value);
    }

    public void SetValue(double value)
    {
      Value = value.ToString(CultureInfo.InvariantCulture);
      DataType = AttributeDataType.Double;
    }

    public Attribute(double value)
    {
      SetValue(value);
    }

    public void SetValue(bool value)
    {
      Value = value.ToString(CultureInfo.InvariantCulture);
      DataType = AttributeDataType.Boolean;
    }

    public Attribute(bool value)
    {
      SetValue(value);
    }

    public void SetValue(DateTime value)
    {
      Value = value.ToString(CultureInfo.InvariantCulture);
      DataType = AttributeDataType.DateTime;
    }

    public Attribute(DateTime value)
    {
      SetValue(value);
    }

    /// <summary>
    /// Sets Value and DataType using specified value
    /// </summary>
    /// <param name="value">value</param>
    public void SetValue<T>(T value)
    {
      // Dispatch uses the static type argument, not the runtime type of value, so
      // SetValue<object>(5) or SetValue<long>(5) throws ArgumentException even though the value is
      // numeric.
      Type type = typeof(T);

      if (type == typeof(string))
      {
        SetValue((string)(object)value);
        return;
      }
      if (type == typeof(int))
      {
        SetValue((int)(object)value);
        return;
      }
      if (type == typeof(double))
      {
        SetValue((double)(object)value);
        return;
      }
      if (type == typeof(bool))
      {
        SetValue((bool)(object)value);
        return;
      }
      if (type == typeof(DateTime))
      {
        SetValue((DateTime)(object)value);
        return;
      }

      throw new ArgumentException();
    }

    /// <summary>
    /// Retrieves value using DataType
    /// </summary>
    /// <returns>value corresponding to DataType</returns>
    /// <exception cref="InvalidCastException"></exception>
    /// <typeparam name="T">value type</typeparam>
    /// <returns>value</returns>
    public T GetValue<T>()
    {
      // The requested type must equal the stored DataType exactly: after SetValue(3) the call
      // GetValue<double>() throws InvalidCastException and does not widen the int. A DataType
      // outside the five handled tags also ends in InvalidCastException.
      Type type = typeof(T);

      if (DataType == AttributeDataType.String)
      {
        if (type != typeof(string))
        {
          throw new InvalidCastException();
        }
        return (T)(object)Value;
      }
      if (DataType == AttributeDataType.Integer)
      {
        if (type != typeof(int))
        {
          throw new InvalidCastException();
        }
        return (T)(object)Convert.ToInt32(Value, CultureInfo.InvariantCulture);
      }
      if (DataType == AttributeDataType.Double)
      {
        if (type != typeof(double))
        {
          throw new InvalidCastException();
        }
        return (T)(object)Convert.ToDouble(Value, CultureInfo.InvariantCulture);
      }
      if (DataType == AttributeDataType.Boolean)
      {
        if (type != typeof(bool))
        {
          throw new InvalidCastException();
        }
        return (T)(object)Convert.ToBoolean(Value, CultureInfo.InvariantCulture);
      }
      if (DataType == AttributeDataType.DateTime)
      {
        if (type != typeof(DateTime))
        {
          throw new InvalidCastException();
        }
        return (T)(object)Convert.ToDateTime(Value, CultureInfo.InvariantCulture);
      }

      throw new InvalidCastException();
    }
  }
}
