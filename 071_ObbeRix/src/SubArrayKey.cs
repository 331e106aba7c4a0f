/*
 * SortedList key pairing an array base name with an item index; CompareTo orders higher indexes
 * first, then names descending.
 */
using System;

class SubArrayKey : IComparable
{

	public SubArrayKey(string in_BaseName, int in_Index)
	{
		BaseName = in_BaseName;
		Index = in_Index;
	}

	#region IComparable Members

	public int CompareTo(object obj)
	{
		SubArrayKey key = obj as SubArrayKey;
		int ret = key.Index - Index;
		if (ret != 0)
			return ret;

		return key.BaseName.CompareTo(BaseName);
	}

	#endregion

	public string BaseName;
	public int Index;
}
