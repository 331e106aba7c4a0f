/*
 * Turns a value into SQL literal text: attrType picks the pattern, strings are quoted and their
 * quotes escaped, and formatting uses the invariant culture.
 */
using System;
using System.Globalization;

internal partial class Module1 {
  internal static string FormatSqlValue(int dbType, int attrType, object value) {
    string result = "{0}";
    switch (attrType) {
      case 5:
        result = "'{0}'";
        break;
      case 6:
      case 9:
        result = "'{0:yyyy-MM-dd HH:mm:ss}'";
        break;
    }
    object[] array;
    // When dbType is 1, an empty string becomes a quoted U+FEFF character instead of ''.
    if (dbType == 1 && attrType == 5 && value != null && value.Equals(string.Empty)) {
      array = new object[1];
      array[0] = "\uFEFF";
      return string.Format(CultureInfo.InvariantCulture, result, array);
    }
    if (attrType == 5 && value is string) {
      // Doubled quotes keep the literal closed, e.g. O'Brien becomes 'O''Brien'.
      value = ((string)value).Replace("'", "''");
    }
    array = new object[1];
    array[0] = value;
    return string.Format(CultureInfo.InvariantCulture, result, array);
  }
}
