/*
 * A two-level string map with no members of its own: each outer key maps to an inner name-value
 * dictionary.
 */
using System.Collections.Generic;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    class ViewParameters : Dictionary<string, Dictionary<string, string>>
    {

    }

}
