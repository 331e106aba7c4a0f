/*
 * Wraps either a loaded data shortcut or a placeholder made from a project and model id, so
 * callers read the same properties whether or not the shortcut exists. Each getter prefers the
 * wrapped shortcut and otherwise falls back to the constructor values, the default type, the
 * missing-shortcut text or a generated Guid.
 */
using CivilDataShortcut;
using System;

namespace Bentley.DSProjectEditor
{
	public class DataShortcutInfo
	{
		public DataShortcutInfo(DataShortcut ds)
		{
			DataShortcut = ds;
		}

		public DataShortcutInfo(DataShortcutProject prj, int modelId)
		{
			_project = prj;
			_modelId = modelId;
		}

		public DataShortcut DataShortcut { get; private set; }
		public string ReferenceODMAID
		{
			get
			{
				if (DataShortcut != null)
					return DataShortcut.ReferenceODMAID;

				return string.Empty;
			}
		}

		int _modelId = -1;
		public int ModelId
		{
			get
			{
				if (DataShortcut != null)
					return DataShortcut.ModelId;

				return _modelId;
			}
		}

		DataShortcutProject _project;
		public DataShortcutProject Project
		{
			get
			{
				if (DataShortcut != null)
					return DataShortcut.Project;

				return _project;
			}
		}

		public DataShortcutType Type
		{
			get
			{
				if (DataShortcut == null)
					return default(DataShortcutType);
				return DataShortcut.Type;
			}
		}
		public string Name
		{
			get
			{
				if (DataShortcut == null)
					return Localisation.Missing_Data_Shortcut;
				return DataShortcut.Name;
			}
		}

		Guid _dsGuid = Guid.Empty;
		public Guid Guid
		{
			get
			{
				if (DataShortcut != null)
					return DataShortcut.Guid;
				// A placeholder gets a new Guid on first read and keeps it, so repeated reads
				// agree, but two placeholders for the same model get different Guids.
				if (Guid.Empty == _dsGuid )
					_dsGuid = Guid.NewGuid();
				return _dsGuid;
			}
		}
	}
}
