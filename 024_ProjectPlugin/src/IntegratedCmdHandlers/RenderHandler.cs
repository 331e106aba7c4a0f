/*
 * Installs a window hook that watches for the render dialog when the render command is about to
 * start, creating it only when the RenderDlgHook is not yet attached and no hook exists. Dispose
 * releases that hook, if created, and the dialog hook.
 */
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Editors;
using PwdiProject;
using ProjectPlugin.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
  internal class RenderHandler : CommandHandler
  {
    /// <summary>
    /// A single RenderDlgHook is created with the handler and reused across command starts.
    /// </summary>
    private RenderDlgHook _renderDlgHook;
    private WinHooks _winhook;

    public RenderHandler()
    {
      _renderDlgHook = new RenderDlgHook();
    }
    public override bool? WillStart(object parameter)
    {
      using var _ = new ScopesLogger();

      if (!_renderDlgHook.IsAttached && null == _winhook)
        _winhook = new WinHooks(_renderDlgHook);
      return null;
    }
    public override void Dispose()
    {
      using var _ = new ScopesLogger();

      if (null != _winhook)
        _winhook.Dispose();
      _renderDlgHook.Dispose();
    }
  }
}
