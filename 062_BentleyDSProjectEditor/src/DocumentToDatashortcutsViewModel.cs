/*
 * Pairs a document's ODMA id with the data shortcut infos tied to it and an association flag; the
 * moniker is fetched from the DMS provider on first read and cached, and a null result is fetched
 * again on the next read.
 */
using CivilDataShortcut;
using System.Collections.Generic;
using System.Linq;

namespace Bentley.DSProjectEditor
{
	public class DocumentToDatashortcutsViewModel : PropertyObservable
	{
		public string Odmaid { get; set; }

		string _moniker;
		public string Moniker
		{
			get
			{
				if (_moniker == null)
				{
					_moniker = Dms.Provider.DocumentInfo.GetMoniker(Odmaid);
				}
				return _moniker;
			}
		}

		public List<DataShortcutInfo> Datashortcuts { get; set; }

		public bool HaveSchortcuts { get { return Datashortcuts.Any(); } }
		public bool IsAssociated { get; set; }
	}
}
