/*
 * Extension helpers that reach members by name through reflection: non-public instance fields and
 * methods, public static fields and methods, and public properties.
 */
using System.Reflection;


namespace ODMAManagedArx.MgdUtils
{
    //Class for accessing internals with reflection __only__ for the purpose of hacks.
	internal static class Reflection
	{
		internal static object GetField(this object obj, string fieldName)
		{
			return obj.GetType().InvokeMember(fieldName, BindingFlags.GetField | BindingFlags.NonPublic | BindingFlags.Instance, null, obj, new object[] { });
		}

		/// <summary>
		/// The static field is looked up on obj's runtime type, so the instance only selects the
		/// type, and only public static fields match.
		/// </summary>
		internal static object GetStaticField(this object obj, string fieldName)
		{
			return obj.GetType().InvokeMember(fieldName, BindingFlags.GetField | BindingFlags.Public | BindingFlags.Static, null, obj, new object[] { });
		}

		internal static object SetField(this object obj, string fieldName, object value)
		{
			return obj.GetType().InvokeMember(fieldName, BindingFlags.SetField | BindingFlags.NonPublic | BindingFlags.Instance, null, obj, new[] { value });
		}

		/// <summary>
		/// Type.GetProperty finds public properties only. An unmatched name leaves info null, so
		/// the next line throws.
		/// </summary>
		internal static object GetProperty(this object obj, string propertyName)
		{
			PropertyInfo info = obj.GetType().GetProperty(propertyName);
			return info.GetValue(obj, null);
		}

		internal static void SetProperty(this object obj, string propertyName, object value)
		{
			PropertyInfo info = obj.GetType().GetProperty(propertyName);
			info.SetValue(obj, value, null);
		}

		/// <summary>
		/// InvokeMember binds by name and by the count and types in parameters. If no non-public
		/// instance method matches, it throws MissingMethodException.
		/// </summary>
		internal static object CallPrivateMethod(this object obj, string methodName, object[] parameters)
		{
			return obj.GetType().InvokeMember(methodName, BindingFlags.InvokeMethod | BindingFlags.NonPublic | BindingFlags.Instance, null, obj, parameters);
		}

		internal static object CallStaticMethod(this object obj, string methodName, object[] parameters)
		{
			// The target is null because the method is static, and obj only supplies the type to
			// search.
			return obj.GetType().InvokeMember(methodName, BindingFlags.InvokeMethod | BindingFlags.Public | BindingFlags.Static, null, null, parameters);
		}
    }
}
