/*
 * Base for long-running import and export steps driven by a WizardForm, reporting back by sending
 * or posting custom window messages to the form's handle. SetParentForm must run first so the
 * handle is known. Derived classes override RunTheTask, RunPrepareData and OnSyncOperation. State
 * shared with them includes the abort flag, the worker thread, the saved session, the last error
 * text and the current object's result record.
 */
using System;
using System.Runtime.InteropServices;
using System.Resources;
using System.Windows.Forms;

using System.Threading;

using DranoTo;

namespace DmxImportExport
{
	public class OperationProcessor
	{
		public const int WM_USER					= 0x0400;
		/// <summary>
		/// The IDs are offsets from WM_USER, which keeps them out of the range Windows reserves for
		/// its own messages.
		/// </summary>
		public const int MSG_OPERATION_START		= WM_USER + 100;
		public const int MSG_OPERATION_DATA			= WM_USER + 102;
		public const int MSG_OPERATION_DONE			= WM_USER + 103;
		public const int MSG_OPERATION_STATUSMSG	= WM_USER + 104;
		public const int MSG_OPERATION_ABORT		= WM_USER + 105;
		public const int MSG_OPERATION_SYNCOPER		= WM_USER + 106;
		public const int MSG_OPERATION_SHOW_MSG		= WM_USER + 107;

		public const int OPERATION_SUCCESS				= 0;
		public const int OPERATION_FAILED				= 1;
		public const int OPERATION_FAILED_WITH_MESSAGE	= -1;

		/// <summary>
		/// Builds a resource key from an error code, so ERR_NO_ROOT_DEFINED (3) gives "Err_3".
		/// </summary>
		public const string ErrMsgFormatTxt	= "Err_{0}";

		public const int ERR_FILE_NOT_FOUND = 1;
		public const int ERR_NEED_ADMIN = 2;
        public const int ERR_NO_ROOT_DEFINED = 3;
		public const int ERR_EMPTY_PROJECT = 4;
        public const int ERR_NO_NAMEPATH_RETRIEVED = 5;
        
		[DllImport("USER32.dll", CharSet=CharSet.Unicode)]
		public static extern int SendMessage(IntPtr hWnd, int msg, int wParam, int lParam);

		[DllImport("USER32.dll", CharSet=CharSet.Unicode)]
		public static extern int PostMessage(IntPtr hWnd, int msg, int wParam, int lParam);

		public void SetParentForm(WizardForm form)
		{
			m_parentForm = form;

			// Reading Handle creates the window handle if it does not exist yet, and every later
			// PostMessage goes to this value.
			m_hwndBuddy = form.Handle;
		}

		public void Abort()
		{
			m_abort = true;
			// When a worker thread is alive, only the flag is set here and no abort message is
			// posted.
			if ( m_currentThread == null || !m_currentThread.IsAlive)
			{
				PostMessage(m_hwndBuddy,MSG_OPERATION_ABORT,0, 0);
			}
		}

		protected bool GetPWSession()
		{
			// The session is stored in m_currentSession for SetPWSession to make current again, so
			// this must run first or the value passed on is 0.
			return ImportExport.aaApi_GetCurrentSession2(ref m_currentSession);
		}

		protected bool SetPWSession()
		{
			return ImportExport.aaApi_SetCurrentSession2(m_currentSession);
		}

		public string GetLastErrorMsg()
		{
			return m_lastErrorMsg;
		}
		protected void SetLastErrorMsg()
		{
			IntPtr ptr = ImportExport.aaApi_GetLastErrorMessage();
			// A null pointer from the API gives an empty message rather than a marshalling call.
			if ( System.IntPtr.Zero == ptr )
			{
				m_lastErrorMsg = "";
				return;
			}

			m_lastErrorMsg = Marshal.PtrToStringAuto(ptr);
		}
		protected void SetLastErrorMsg(string errorDesc)
		{
			m_lastErrorMsg = errorDesc;
		}
		public virtual void RunTheTask()
		{
	    }

		public virtual void RunPrepareData()
		{

		}
		public KNSystem KnSystem
		{
			get {return m_knSystem;}
		}

		public virtual void OnSyncOperation(ref System.Windows.Forms.Message msg)
		{

		}

		protected IntPtr			m_hwndBuddy = System.IntPtr.Zero;
		protected string			m_lastErrorMsg = "";

		protected bool				m_abort = false;
		protected System.Threading.Thread	m_currentThread = null;
		protected KNSystem				m_knSystem = null;
		protected WizardForm		m_parentForm = null;
		protected ulong				m_currentSession = 0;

		/// <summary>
		/// This object is reused across objects through Reset instead of being replaced.
		/// </summary>
		public ImpExpInfo			m_currentObjInfo = new ImpExpInfo();

		public OperationProcessor()
		{
		}
	}
}
