using System;

namespace ObbeRix
{
	public class PWDocLinker : DranoTo.CoreApplicationLinkerBase
	{
		/// <summary>
		/// The legacy object.
		/// </summary>
		protected DranoTo.KNLegacyObject m_legacyObj;
		
		/// <summary>
		/// Bitmap.
		/// </summary>
		protected System.Drawing.Bitmap m_bitmap;

		/// <summary>
		/// Windows icon (HICON).
		/// </summary>
		private IntPtr m_smallIcon;
		
		/// <summary>
		/// Windows icon (HICON).
		/// </summary>
		private IntPtr m_largeIcon;
		
		/// <summary>
		/// Constructor.
		/// </summary>
		public PWDocLinker()
		{
			bool bThrow = false;
			try
			{
				m_legacyObj = null;
				m_smallIcon = IntPtr.Zero;
				m_largeIcon = IntPtr.Zero;

				bThrow = true;
			}
			finally
			{
				if (!bThrow)
				{
					Dispose(true);
				}
			}
			return;
		}

		/// <summary>
		/// Returns the color to use in the KN object background.
		/// </summary>
		[System.Security.SecurityCritical]
		public override System.Drawing.Color GetBackgroundColor()
		{
			return System.Drawing.Color.LightGreen;
		}

		/// <summary>
		/// Gets the class name of the instantiated linker.
		/// </summary>
		[System.Security.SecurityCritical]
		public override string GetClassName()
		{
			return "ObbeRix.PWDocLinker";
		}
		
		/// <summary>
		/// Gets the name of the linker.
		/// </summary>
		[System.Security.SecurityCritical]
		public override string GetLinkerName()
		{
			return "PWDocLinker";
		}

		/// <summary>
		/// Queries whether the document is open in the application or not, in case the document was deleted
		/// (E.g. by removing the file, ...)
		/// </summary>
		[System.Security.SecurityCritical]
		public override bool IsDocumentOpen(DranoTo.KNDocument in_document)
		{
			return false;
		}

		/// <summary>
		/// Passes the object name/path to the linker
		/// </summary>
		[System.Security.SecurityCritical]
		public override bool SetSelectedObject(DranoTo.KNLegacyObject in_obj, System.Collections.ArrayList out_affectedDocument)
		{
			m_legacyObj = in_obj;

			//free the bitmap resource
			m_bitmap = null;
			return true;
		}


		/// <summary>
		/// Destroy icons for the linker.
		/// </summary>
		[System.Security.SecurityCritical]
		public override bool DestroyLinkerIcons()
		{
			//free the bitmap resource
			m_bitmap = null;
			return true;
		}


		/// <summary>
		/// to indicate whether need to check out to write
		/// </summary>
		[System.Security.SecurityCritical]
		public override bool WriteAccessRequired()
		{
			return false;
		}

		/// <summary>
		/// Returns the reference of the object, or the ID of its document
		/// when that document is not the logical document.
		/// </summary>
		protected string GetPWDocumentId(DranoTo.KNLegacyObject in_obj)
		{
			if (null == in_obj)
			{
				throw new ArgumentException();
			}

			string path = in_obj.Reference;

			// PW 10: Opened from datasource
			if (null != in_obj.Document
					&& "LOGICAL_DOCUMENT" != in_obj.Document.ID)
			{
				path = in_obj.Document.ID;
			}

			return path;
		}
	}
}
