/*
 * Guards script calls on a CefSharp ChromiumWebBrowser so a script is only passed on when the
 * browser is not disposed, can run script in its main frame, and has a live main-frame JavaScript
 * context. The context flag is flipped by the render process handler's created and released
 * events, which the constructor subscribes to and Dispose unsubscribes from. Each entry point
 * checks CanRunJs first. If a check fails it logs a warning and returns false, or a failed
 * JavascriptResponse for evaluation, instead of calling the browser.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Threading.Tasks;
using Bentley.Deliverables.WebUI.Handlers;
using CefSharp;
using CefSharp.Wpf;
using Microsoft.Extensions.Logging;

namespace Bentley.Deliverables.WebUI.JSHelpers
{
	internal class JavascriptSafeExecutor : IDisposable, IJavascriptSafeExecutor
	{
		private readonly ILogger m_logger;
		private readonly ChromiumWebBrowser m_browser;
		private readonly RenderProcessMessageHandler m_renderProcessMessageHandler;
		/// <summary>
		/// Set only by main-frame context events; it starts false, so no script runs until the
		/// first main-frame context is created.
		/// </summary>
		private bool m_isJsContextReady;

		public JavascriptSafeExecutor(ILogger logger, ChromiumWebBrowser browser, RenderProcessMessageHandler renderProcessMessageHandler)
		{
			m_logger = logger;
			m_browser = browser;
			m_renderProcessMessageHandler = renderProcessMessageHandler;
#pragma warning disable S2372
			// These subscriptions tie the readiness flag to the context lifetime; Dispose must
			// remove them, or the handler keeps referencing this instance.
			m_renderProcessMessageHandler.OnJsContextCreated += OnJsContextCreated;
			m_renderProcessMessageHandler.OnJsContextReleased += OnJsContextReleased;
#pragma warning restore S2372
		}

		private void LogMethodStart(string logText)
		{
			m_logger.LogTrace(logText);
		}

		[SuppressMessage("Microsoft.Design", "CA1024: Use properties where appropriate",
			Justification = "Can cause errors if made into a Getter")]
		[SuppressMessage("Microsoft.Design", "CA1303: Used by web js team, resource file was not required")]
		[SuppressMessage("Globalization", "CA1304: Name used for print")]
		[SuppressMessage("Globalization", "CA1305: Name used for print")]
		public Task<JavascriptResponse> EvaluateJsAsync(string script, TimeSpan? timeout = null)
		{
			LogMethodStart("JavascriptSafeExecutor.EvaluateJs(script)");

			if (!CanRunJs())
			{
				m_logger.LogWarning("EvaluateJsAsync(), Javascript cannot be run at this time. Script: " + script);
				// Returns a completed task rather than throwing, so awaiting callers must check
				// Success.
				return Task.FromResult(new JavascriptResponse { Success = false, Message = "Javascript cannot be run at this time" });
			}

			return m_browser.EvaluateScriptAsync(script, timeout);
		}

		[SuppressMessage("Microsoft.Design", "CA1062: Validate arguments of public methods", Justification = "Can cause errors if made into a Getter")]
		public virtual bool ExecuteJsAsync(string method, params object[] args)
		{
			LogMethodStart("JavascriptSafeExecutor.ExecuteJsAsync(method, args)");

			if (!CanRunJs())
			{
				m_logger.LogWarning($"ExecuteJsAsync(), Javascript cannot be run at this time. Method: {method}, args: {args}");
				// False tells the caller the script was not queued; true only means it was handed
				// to the browser, not that it ran.
				return false;
			}
			m_browser.ExecuteScriptAsync(method, args);
			return true;
		}

		[SuppressMessage("Microsoft.Design", "CA1024: Use properties where appropriate",
			Justification = "Can cause errors if made into a Getter")]
		public virtual bool ExecuteJsAsync(string script)
		{
			LogMethodStart("JavascriptSafeExecutor.ExecuteJsAsync(script)");

			if (!CanRunJs())
			{
				m_logger.LogWarning("ExecuteJsAsync(), Javascript cannot be run at this time. Script: " + script);
				return false;
			}
			m_browser.ExecuteScriptAsync(script);
			return true;
		}

		/// <summary>
		/// The checks run in order: a disposed browser is logged as an error and the other two as
		/// warnings; the first failing check returns false.
		/// </summary>
		private bool CanRunJs()
		{
			LogMethodStart("JavascriptSafeExecutor.CanRunJs()");

			if (m_browser.IsDisposed)
			{
				m_logger.LogError("Trying to run Javascript, but browser is disposed!");
				return false;
			}

			if (!m_browser.CanExecuteJavascriptInMainFrame)
			{
				m_logger.LogWarning("Trying to run Javascript, but CanExecuteJavascriptInMainFrame is false");
				return false;
			}

			if (!m_isJsContextReady)
			{
				m_logger.LogWarning("Trying to run Javascript, but frame context is not ready");
				return false;
			}

			return true;
		}

		private void OnJsContextCreated(object sender, ContextEventArgs args)
		{
			LogMethodStart($"JavascriptSafeExecutor.OnJsContextCreated(), for frame: {args.Frame.Identifier}, isMain: {args.Frame.IsMain}, currentMainFrame: {m_browser.GetMainFrame().Identifier}");

			// Child frames raise their own context events; only the main frame's context changes
			// readiness.
			if (args.Frame.IsMain)
			{
				m_isJsContextReady = true;
			}
		}

		private void OnJsContextReleased(object sender, ContextEventArgs args)
		{
			LogMethodStart($"JavascriptSafeExecutor.OnJsContextReleased(), for frame: {args.Frame.Identifier}, isMain: {args.Frame.IsMain}, currentMainFrame: {m_browser.GetMainFrame().Identifier}");

			if (args.Frame.IsMain)
			{
				m_isJsContextReady = false;
			}
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		protected virtual void Dispose(bool disposing)
		{
			LogMethodStart($"JavascriptSafeExecutor.Dispose({disposing})");

			// With disposing false, nothing is unsubscribed.
			if (!disposing)
			{
				return;
			}

			m_renderProcessMessageHandler.OnJsContextCreated -= OnJsContextCreated;
			m_renderProcessMessageHandler.OnJsContextReleased -= OnJsContextReleased;
		}
	}
}
