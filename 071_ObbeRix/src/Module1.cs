using System;
using System.Collections;

using Bentley.Interop.MicroStationDGN;
using UstnApplicationLinker;

/// <summary>
/// The add-in's native helpers that its managed classes call (their bodies were native; written here against the
/// MicroStation interop).
/// </summary>
internal static class Module1
{
	/// <summary>
	/// A design file's name without the part that names a model embedded in it ("file.dgn&lt;model&gt;" gives "file.dgn").
	/// </summary>
	internal static string RemovedEmbeddedFileNamePart(string in_fullName)
	{
		if (String.IsNullOrEmpty(in_fullName))
			return in_fullName;
		int embedded = in_fullName.IndexOf('<');
		return (0 < embedded) ? in_fullName.Substring(0, embedded) : in_fullName;
	}

	/// <summary>
	/// Reads the element property <paramref name="in_accessString"/> into a parameter of <paramref name="io_params"/>
	/// (by its access string, once). <paramref name="io_subArray"/>, where given, gets the keys this call read (an
	/// item of a property array). False when the element has no such property.
	/// </summary>
	internal static bool GetParameterFromHandler(PropertyHandler in_handler, string in_accessString, SortedList io_params,
												 SortedList io_subArray, ref object out_value)
	{
		if (null != io_subArray)
			io_subArray.Clear();
		if (null == in_handler || !in_handler.SelectByAccessString(in_accessString))
			return false;

		string value = in_handler.GetDisplayString();
		out_value = value;
		if (!io_params.ContainsKey(in_accessString))
		{
			Parameter param = new Parameter();
			param.Name = in_accessString;
			param.Value = value;
			param.Unit = "";
			io_params.Add(in_accessString, param);
		}
		if (null != io_subArray)
			io_subArray.Add(in_accessString, null);
		return true;
	}

	/// <summary>
	/// Withdraws the document's moniker from the running-object table, where the native add-in registered it for the
	/// linker; there is no running-object table here, so there is nothing to withdraw.
	/// </summary>
	internal static void UnregisterMoniker()
	{
	}
}
