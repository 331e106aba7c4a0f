/*
 * PwProjectModel holds a fixed project GUID and an editable, nullable linked id; it raises
 * PropertyChanged when that id changes and reports whether the id differs from a committed value.
 * NativeCallbackHolder stores an unmanaged function pointer together with the page pointer to pass
 * it. The WPF interop helpers let an HwndSource hosted in a native dialog share that dialog's
 * keyboard handling. HwndSourceHookProxy answers dialog messages, tabs into the WPF content when
 * focus arrives by Tab, and forwards ancestor mnemonics. The extension methods route native key
 * and char messages into the source's IKeyboardInputSink, and MyKeyboardInputSite hands Tab
 * navigation back to the parent dialog once WPF runs out of tab stops.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Input;
using System.Windows.Interop;
using Bentley;
using Bentley.NativeLogging;
using ConnectProjectsIntegration.Ui;
using static ConnectProjectsIntegration.Ui.Utils.Logging;
namespace ConnectProjectsIntegration.Main
{
	#region PwProjectModel
	internal partial class PwProjectModel : IBentleyConnectAssociate, INotifyPropertyChanged
	{
		public virtual event PropertyChangedEventHandler PropertyChanged;
		[SpecialName]
		protected virtual void raise_PropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			// Copying the delegate to a local before the null test means a handler removed by
			// another thread between the test and the call cannot cause a call through null.
			PropertyChangedEventHandler handler = PropertyChanged;
			
			if (handler != null) handler(sender, e);
		}
		
		private Guid m_pwProjectGuid = default(Guid);
		private Guid? m_connectProjectId = default(Guid?);
		private Guid? m_committedConnectProjectId = default(Guid?);
		
		public virtual Guid PwProjectGuid => m_pwProjectGuid;
		
		public virtual Guid? ConnectProjectId
		{
			get
			{
				return m_connectProjectId;
			}
			set
			{
				// Nullable equality compares both HasValue and the value, so assigning the same
				// GUID, or null over null, raises no event.
				if (!(m_connectProjectId.Equals(value)))
				{
					m_connectProjectId = value;
					raise_PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs("ConnectProjectId"));
				}
			}
		}
		
		
		/// <summary>
		/// The model counts as modified only when the current id differs from the committed one;
		/// null against null is unmodified, while null against any GUID is modified.
		/// </summary>
		public virtual bool IsModified()
		{
			return !(ConnectProjectId.Equals(m_committedConnectProjectId));
		}
		
		/// <summary>
		/// Being private, the constructor can only be called from members of this class.
		/// </summary>
		private PwProjectModel(Guid pwProjectGuid)
		{
			m_pwProjectGuid = pwProjectGuid;
		}
	}
	#endregion
}
#region NativeCallbackHolder
internal unsafe class NativeCallbackHolder
{
	/// <summary>
	/// An unmanaged function pointer that receives the sender, the event args and the stored page
	/// pointer.
	/// </summary>
	private delegate*<object, PropertyChangedEventArgs, ConnectProjectsIntegration.Main.AdapterProjectPropertyPage*, void> m_callback = default(delegate*<object, PropertyChangedEventArgs, ConnectProjectsIntegration.Main.AdapterProjectPropertyPage*, void>);
	private ConnectProjectsIntegration.Main.AdapterProjectPropertyPage* m_pCallbackParam = default(ConnectProjectsIntegration.Main.AdapterProjectPropertyPage*);
	
	public NativeCallbackHolder(delegate*<object, PropertyChangedEventArgs, ConnectProjectsIntegration.Main.AdapterProjectPropertyPage*, void> callback, ConnectProjectsIntegration.Main.AdapterProjectPropertyPage* pCallbackParam)
	{
		this.m_callback = callback;
		this.m_pCallbackParam = pCallbackParam;
	}
	
	public void SetCallback(delegate*<object, PropertyChangedEventArgs, ConnectProjectsIntegration.Main.AdapterProjectPropertyPage*, void> callback, ConnectProjectsIntegration.Main.AdapterProjectPropertyPage* pCallbackParam)
	{
		this.m_callback = callback;
		this.m_pCallbackParam = pCallbackParam;
	}
	
	public void ClearCallback()
	{
		// Both the function pointer and its argument are cleared together, so the pair never holds
		// a callback without its matching parameter.
		this.m_callback = null;
		this.m_pCallbackParam = null;
	}
}
#endregion
namespace ConnectProjectsIntegration.Main.LoggingUtils
{
	#region LoggingProvider
	internal partial class LoggingProvider : ILoggingProvider
	{
		/// <summary>
		/// The cast maps by numeric value, so it relies on each MessageSeverity member sharing its
		/// number with the matching SEVERITY member.
		/// </summary>
		private static SEVERITY ConvertToSEVERITY(MessageSeverity severity) => (SEVERITY)severity;
		
		public LoggingProvider()
		{
		}
	}
	#endregion
}
namespace ConnectProjectsIntegration.Main.WpfInteropUtils
{
	#region MyKeyboardInputSite
	internal unsafe class MyKeyboardInputSite : IKeyboardInputSite
	{
		private const uint WM_NEXTDLGCTL = 0x0028;
		
		private IKeyboardInputSink m_sink;
		private HWND__* m_parentHwnd;
		
		public MyKeyboardInputSite(HWND__* parentHwnd)
		{
			m_parentHwnd = parentHwnd;
		}
		
		public virtual IKeyboardInputSink Sink
		{
			get
			{
				return m_sink;
			}
			set
			{
				m_sink = value;
			}
		}
		
		[return: MarshalAs(UnmanagedType.U1)]
		public virtual bool OnNoMoreTabStops(TraversalRequest request)
		{
			// Only Next and Down count as forward; Previous, Up, Left, Right, First and Last all
			// send focus backward.
			bool forward = (request.FocusNavigationDirection == FocusNavigationDirection.Next) || (request.FocusNavigationDirection == FocusNavigationDirection.Down);
			// With lParam 0, WM_NEXTDLGCTL reads wParam as a flag: 0 moves to the next dialog
			// control and 1 to the previous one. Because the message is posted, the move happens
			// after this call returns.
			Module1.PostMessageW(m_parentHwnd, WM_NEXTDLGCTL, (uint)(forward ? 0 : 1), 0);
			return true;
		}
		
		public virtual void Unregister()
		{
			Sink = null;
		}
	}
	#endregion
	#region HwndSourceExtensions
	internal static unsafe class HwndSourceExtensions
	{
		private const int WM_KEYDOWN = 0x0100;
		private const int WM_KEYUP = 0x0101;
		private const int WM_CHAR = 0x0102;
		private const int WM_DEADCHAR = 0x0103;
		private const int WM_SYSKEYDOWN = 0x0104;
		private const int WM_SYSKEYUP = 0x0105;
		private const int WM_SYSCHAR = 0x0106;
		private const int WM_SYSDEADCHAR = 0x0107;
		
		[return: MarshalAs(UnmanagedType.U1)]
		public static bool HandleKeyboardInput(this HwndSource hwndSource, tagMSG* pMsg)
		{
			if ((pMsg != null) && (hwndSource != null))
			{
				// Only messages addressed to the source's own window are handled here; messages
				// for other windows go through HandleAncestorKeyboardMnemonic instead.
				if ((IntPtr)pMsg->hwnd != hwndSource.Handle)
				{
					return false;
				}
				
				MSG msg = Module1.ConvertNativeMessage(pMsg);
				ModifierKeys modifiers = Module1.GetModifierKeys();
				switch ((int)pMsg->message)
				{
					case WM_KEYDOWN:
					case WM_KEYUP:
					case WM_SYSKEYDOWN:
					case WM_SYSKEYUP:
						// Key messages are offered as accelerators, and true means WPF consumed
						// the message.
						if (((IKeyboardInputSink)hwndSource).TranslateAccelerator(ref msg, modifiers))
						{
							return true;
						}
						
						break;
					case WM_CHAR:
					case WM_DEADCHAR:
					case WM_SYSCHAR:
					case WM_SYSDEADCHAR:
						if (((IKeyboardInputSink)hwndSource).TranslateChar(ref msg, modifiers))
						{
							return true;
						}
						
						// A system character (for example Alt plus a letter) that TranslateChar
						// rejects is offered as a mnemonic next.
						if (WM_SYSCHAR == msg.message || WM_SYSDEADCHAR == msg.message)
						{
							if (((IKeyboardInputSink)hwndSource).OnMnemonic(ref msg, modifiers))
							{
								return true;
							}
						}
						
						break;
				}
				
				return false;
			}
			
			return false;
		}
		
		[return: MarshalAs(UnmanagedType.U1)]
		public static bool HandleAncestorKeyboardMnemonic(this HwndSource hwndSource, tagMSG* pOriginalMessage)
		{
			if (hwndSource != null && pOriginalMessage != null)
			{
				// This is the inverse of HandleKeyboardInput: it skips the source's own messages
				// and acts only on messages sent to other windows.
				if ((IntPtr)pOriginalMessage->hwnd == hwndSource.Handle)
				{
					return false;
				}
				
				MSG msg = Module1.ConvertNativeMessage(pOriginalMessage);
				ModifierKeys modifiers = Module1.GetModifierKeys();
				// Only system keys and system characters are considered, so plain typing in
				// another window never reaches the WPF content.
				switch ((int)pOriginalMessage->message)
				{
					case WM_SYSKEYDOWN:
					case WM_SYSKEYUP:
						if (((IKeyboardInputSink)hwndSource).TranslateAccelerator(ref msg, modifiers))
						{
							return true;
						}
						
						break;
					case WM_SYSCHAR:
					case WM_SYSDEADCHAR:
						if (((IKeyboardInputSink)hwndSource).OnMnemonic(ref msg, modifiers))
						{
							return true;
						}
						
						break;
				}
				
				return false;
			}
			
			return false;
		}
	}
	#endregion
	#region HwndSourceHookProxy
	internal unsafe class HwndSourceHookProxy
	{
		private const int WM_SETFOCUS = 0x0007;
		private const int WM_GETDLGCODE = 0x0087;
		private const int WM_MY_KEYBOARDFOCUS = 0x4203;
		private const int DLGC_WANTCHARS = 0x0080;
		private const int VK_TAB = 0x09;
		private const int VK_SHIFT = 0x10;
		
		private HwndSource m_hwndSource;
		
		public HwndSourceHookProxy(HwndSource target)
		{
			m_hwndSource = target;
		}
		
		public IntPtr WindowProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
		{
			switch (msg)
			{
				case WM_GETDLGCODE:
					handled = true;
					// DLGC_WANTCHARS makes the dialog manager pass character messages to this
					// window instead of using them for navigation.
					return (IntPtr)DLGC_WANTCHARS;
				case WM_SETFOCUS:
					// The high bit of GetKeyState marks a key that is down; for example 0xFF80
					// shifted right by 15 gives 1.
					if (0 != ((ushort)Module1.GetKeyState(VK_TAB) >> 15))
					{
						// Shift held with Tab means backward entry, so focus goes to the last WPF
						// element; a plain Tab goes to the first.
						FocusNavigationDirection direction = ((0 != ((ushort)Module1.GetKeyState(VK_SHIFT) >> 15)) ? (FocusNavigationDirection.Last) : (FocusNavigationDirection.First));
						TraversalRequest request = new System.Windows.Input.TraversalRequest(direction);
						IKeyboardInputSink sink = m_hwndSource;
						sink.TabInto(request);
						sink.TabInto(request);
					}
					break;
				case WM_MY_KEYBOARDFOCUS:
					// For this message, lParam carries a pointer to the original native message.
					tagMSG* pMessage = (tagMSG*)lParam.ToPointer();
					bool result = HwndSourceExtensions.HandleAncestorKeyboardMnemonic(m_hwndSource, pMessage);
					handled = true;
					return (IntPtr)(result ? (int)BentleyTrueFalse.True : (int)BentleyTrueFalse.False);
			}
			
			// Messages not handled above return zero and leave handled unchanged, so normal window
			// processing continues.
			return IntPtr.Zero;
		}
	}
	#endregion
}
