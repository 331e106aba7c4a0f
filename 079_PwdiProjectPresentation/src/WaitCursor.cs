using System;
using System.Windows.Input;

namespace PwdiProjectPresentation
{
	/// <summary>
	/// Control mouse cursor state
	/// </summary>
	public class WaitCursor : IDisposable
	{
		/// <summary>
		/// Implement the class Dispose interface
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
		}

		/// <summary>
		/// Fall back function after when the mouse state is changed
		/// </summary>
		private readonly Cursor _previousCursor;

		/// <summary>
		/// Constructor
		/// </summary>
		public WaitCursor()
		{
			_previousCursor = Mouse.OverrideCursor;
			Mouse.OverrideCursor = Cursors.Wait;
		}

		/// <summary>
		/// Set mouse pointer state
		/// </summary>
		/// <param name="disposing"></param>
		protected virtual void Dispose(bool disposing)
		{
			if (disposing)
			{
				Mouse.OverrideCursor = _previousCursor;
			}
		}
	} 

	/// <summary>
	/// Control mouse cursor state
	/// </summary>
	public class ChangeCursor : IDisposable
	{
		/// <summary>
		/// Implement the classes Dispose interface
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
		}

		/// <summary>
		/// Fall back function after when the mouse state is changed
		/// </summary>
		private readonly Cursor _previousCursor;

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="newCursor">new Cursor</param>
		public ChangeCursor(Cursor newCursor)
		{
			_previousCursor = Mouse.OverrideCursor;
			Mouse.OverrideCursor = newCursor;
		}

		/// <summary>
		/// Set mouse pointer state
		/// </summary>
		/// <param name="disposing"></param>
		protected virtual void Dispose(bool disposing)
		{
			if (disposing)
			{
				Mouse.OverrideCursor = _previousCursor;
			}
		}
	} 
}
