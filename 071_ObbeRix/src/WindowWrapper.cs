using System;
using System.Windows.Forms;

	/// <summary>
	/// This class provides a wrapper to help running .NET windows embedded 
	/// inside MicroStation using Win32 interface(s). Also, it simplifies 
	/// dealing with Win32 API calls that require an instance of IWin32Window.
	/// </summary>

internal class WindowWrapper : IWin32Window
{
	/// <summary>
	/// Default constructor - stores the Win32 HWND.
	/// </summary>
	/// <param name="handle">The Win32 HWND to be stored</param>
	public WindowWrapper(IntPtr handle)
	{
		_hwnd = handle;
	}

	/// <summary>
	/// Returns the Win32 HWND
	/// </summary>
	public virtual IntPtr Handle
	{
		get {return _hwnd;}
	}

	public IntPtr _hwnd;
}
