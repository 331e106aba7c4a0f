/*
 * Keeps a window hook around a render command. `WillStart` creates a `WinHooks` over the
 * `RenderDlgHook` only if that hook is not attached and no `WinHooks` exists yet. `Dispose`
 * unhooks and disposes both the handler's own `WinHooks` and the one held by the `RenderDlgHook`.
 * It then detaches the `RenderDlgHook` from its window and drops the reference to it.
 */
using ZalteRenPresentation;
using ProjectPlugin.Utils;
using System.Windows;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    class RenderHandler : CommandHandler
    {
        public RenderHandler()
        {
            _renderDlgHook = new RenderDlgHook();
        }

        public override bool? WillStart(object parameter)
        {
            using (new ScopesLogger())
            {
				// The null check keeps repeated starts from installing a second hook.
				if ( !_renderDlgHook.IsAttached && null == _winhook ) _winhook = new WinHooks( _renderDlgHook );
                return null;
            }
        }

        public override void Dispose()
        {
            using (new ScopesLogger())
            {
				if ( null != _winhook ) {
					_winhook.UnHook();
					_winhook.Dispose();
				}

                if (null != _renderDlgHook)
                {
                    if (null != _renderDlgHook.WinHook)
                    {
                        _renderDlgHook.WinHook.UnHook();
                        _renderDlgHook.WinHook.Dispose();
                    }
                    _renderDlgHook.Detach(_renderDlgHook.HookedWnd);
                    _renderDlgHook = null;
                }
            }
        }

        private RenderDlgHook _renderDlgHook;
        private WinHooks _winhook;
    }
}
