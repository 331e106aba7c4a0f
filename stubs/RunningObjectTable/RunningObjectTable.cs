// Stand-in for the COM running object table (oleaut32's RegisterActiveObject, RevokeActiveObject, GetActiveObject)
// and for Visual Basic's GetObject(, Class) over it (Microsoft.VisualBasic.Interaction): Mono has no running object
// table, and its GetObject fails with error 429 for a class given without a path. The stand-in of an automation
// server (the Office applications') registers its running instance here under its ProgId when it starts, as the
// server does on Windows. This is a module of the global namespace, so a Visual Basic caller's unqualified
// GetObject finds it before the run-time library's and its calls stand unchanged; a path, or a class with no running
// instance, goes on to the run-time library's GetObject.
using System;
using System.Collections.Generic;
using Microsoft.VisualBasic.CompilerServices;

[StandardModule]
public static class RunningObjectTable
{
    static readonly Dictionary<string, object> s_active = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

    /// <summary>A server that starts registers its instance under its ProgId; the one registered last is found.</summary>
    public static void RegisterActiveObject(string progId, object instance)
    {
        lock (s_active)
            s_active[progId] = instance;
    }

    /// <summary>A server that quits takes its instance out again.</summary>
    public static void RevokeActiveObject(string progId, object instance)
    {
        lock (s_active)
            if (s_active.TryGetValue(progId, out object active) && active == instance)
                s_active.Remove(progId);
    }

    /// <summary>Visual Basic's GetObject: with the path left out, the running instance of the class.</summary>
    public static object GetObject(string PathName = null, string Class = null)
    {
        if (PathName == null && Class != null)
            lock (s_active)
                if (s_active.TryGetValue(Class, out object active))
                    return active;
        return Microsoft.VisualBasic.Interaction.GetObject(PathName, Class);
    }
}
