/*
 * Arms the render dialog hook when the render command starts and tears it down on disposal. The
 * constructor creates one RenderDlgHook. WillStart wraps it in a WinHooks watcher unless the hook
 * is already attached or a watcher exists. Dispose releases both hooks and detaches the subclass.
 */
using PwdiProjectPresentation;
using ProjectPlugin.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
  internal class RenderHandler : CommandHandler
  {
    private RenderDlgHook _renderDlgHook;
    private WinHooks _winhook;

    public RenderHandler()
    {
      _renderDlgHook = new RenderDlgHook();
    }

    public override bool? WillStart(object parameter)
    {
      using (new ScopesLogger())
      {
        // This condition stops repeated command starts from stacking watchers.
        if (!_renderDlgHook.IsAttached && null == _winhook)
          _winhook = new WinHooks(_renderDlgHook);

        return null; // continue next handler, while this one is still attached
      }
    }

    public override void Dispose()
    {
      using (new ScopesLogger())
      {
        if (!ReferenceEquals(null, _winhook))
        {
          _winhook.UnHook();
          _winhook.Dispose();
        }
        if (!ReferenceEquals(null, _renderDlgHook))
        {
          if (null != _renderDlgHook.WinHook)
          {
            _renderDlgHook.WinHook.UnHook();
            _renderDlgHook.WinHook.Dispose();
          }
          // Detach uses the window that the hook subclassed.
          _renderDlgHook.Detach(_renderDlgHook.HookedWnd);
          _renderDlgHook = null;
        }
      }
    }
  }
}
