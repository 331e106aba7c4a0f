/*
 * Marks a command as running for the lifetime of a using block: construction sets a shared static
 * flag and the view model's progress flag, and disposal clears both.
 */
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation
{
	public class InCommandState : System.IDisposable
	{
		public static bool Executing
		{
			get
			{
				return _processingCommand;
			}
		}

		public InCommandState(ProjectBrowserViewModel vm)
		{
			_processingCommand = true;
			_vm = vm;

			if (_vm != null)
			{
				_vm.CommandIsInProgress = true;
			}
		}

		public void Dispose()
		{
			_processingCommand = false;
			if (_vm != null)
			{
				_vm.CommandIsInProgress = false;
			}
		}

		private static bool _processingCommand;

		private readonly ProjectBrowserViewModel _vm;
	}
}
