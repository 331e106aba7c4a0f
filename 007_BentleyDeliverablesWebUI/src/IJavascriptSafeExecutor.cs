namespace Bentley.Deliverables.WebUI
{
    public interface IJavascriptSafeExecutor
    {
        /// <summary>
        /// Wrapper function to safely execute a Javascript function from the browser using <see cref="Application.EmbeddedBrowser"/>.
        /// Covert all input parameters to valid javascript strings, and constructs and executes application scripts from a list of input
        /// parameters and a method name.
        /// </summary>
        /// <param name="methodName">The name of the javascript function to execute</param>
        /// <param name="args">Any amount of parameter arguments for the script</param>
        bool ExecuteJsAsync(string methodName, params object[] args);

        /// <summary>
        /// Public function to execute a javascript function in the browser, using the <see cref="Application.EmbeddedBrowser"/>.
        /// Validate the current state of the app, and browser to check if a script is eligible to run or not depending on the app state
        /// </summary>
        /// <param name="script">A valid javascript script to run</param>
        bool ExecuteJsAsync(string script);
    }
}
