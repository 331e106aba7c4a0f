/*
 * Hooks the current AppDomain's assembly-resolve events so that two named assemblies the runtime
 * cannot find are loaded from the folder that holds this class's own assembly. Initialise creates
 * the single instance and attaches its two handlers, and Uninitialise detaches those same
 * delegates. For normal loads, each Assembly is cached on the instance. Reflection-only loads read
 * the file again on every request. Any other name, including the .resources satellites of both
 * assemblies, gets null.
 */
using System;
using System.Reflection;
using System.IO;

public class AssemblyResolver
{
    static AssemblyResolver Instance = null;

    /// <summary>
    /// Kept so that Uninitialise removes exactly the delegate instances that Initialise added.
    /// </summary>
    private static ResolveEventHandler m_pReflectionAssemblyResHandler = null;
    private static ResolveEventHandler m_pAssemblyResHandler = null;
    /// <summary>
    /// Filled on the first request and returned on every later one, so the file is loaded once per
    /// instance.
    /// </summary>
    private Assembly mgd = null;
    private Assembly ssmInterop = null;

    public static void Initialise()
    {
        Instance = new AssemblyResolver();
        m_pReflectionAssemblyResHandler = new ResolveEventHandler(Instance.CurrentDomain_ReflectionOnlyAssemblyResolve);
        m_pAssemblyResHandler = new ResolveEventHandler(Instance.CurrentDomain_AssemblyResolve);
        AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve += m_pReflectionAssemblyResHandler;
        AppDomain.CurrentDomain.AssemblyResolve += m_pAssemblyResHandler;
    }

    public static void Uninitialise()
    {
        Instance = null;
        AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve -= m_pReflectionAssemblyResHandler;
        AppDomain.CurrentDomain.AssemblyResolve -= m_pAssemblyResHandler;
        m_pReflectionAssemblyResHandler = null;
        m_pAssemblyResHandler = null;
    }

    private Assembly CurrentDomain_AssemblyResolve(Object sender, ResolveEventArgs args)
    {
        String path = null;
        Assembly result = null;

        if (args.Name.StartsWith("idodma24_3mgd") && !args.Name.StartsWith("idodma24_3mgd.resources"))
        {
            if (mgd == null)
            {
                path = Path.GetDirectoryName(GetType().Assembly.CodeBase);
                // CodeBase is a file URI, so GetDirectoryName leaves a leading "file:\" that is
                // cut off here to give a plain directory.
                path = path.Replace("file:\\", "");
                // Keeps the display name up to its first comma, e.g. "idodma24_3mgd,
                // Culture=neutral, ..." becomes "idodma24_3mgd.dll".
                String assemblyFile = args.Name.Substring(0, args.Name.IndexOf(',')) + ".dll";
                mgd = Assembly.LoadFile(Path.Combine(path, assemblyFile));
            }
            result = mgd;
        }
        else if (args.Name.StartsWith("Interop.ACSMCOMPONENTS24_3Lib") && !args.Name.StartsWith("Interop.ACSMCOMPONENTS24_3Lib.resources"))
        {
            if (ssmInterop == null)
            {
                path = Path.GetDirectoryName(GetType().Assembly.CodeBase);
                path = path.Replace("file:\\", "");
                String assemblyFile = args.Name.Substring(0, args.Name.IndexOf(',')) + ".dll";
                ssmInterop = Assembly.LoadFile(Path.Combine(path, assemblyFile));
            }
            result = ssmInterop;
        }
        // Null tells the runtime that this handler did not resolve the name, so lookup goes on as
        // if it were absent.
        return result;
    }

    private Assembly CurrentDomain_ReflectionOnlyAssemblyResolve(Object sender, ResolveEventArgs args)
    {
        if ((args.Name.StartsWith("idodma24_3mgd") && !args.Name.StartsWith("idodma24_3mgd.resources")) ||
            (args.Name.StartsWith("Interop.ACSMCOMPONENTS24_3Lib") && !args.Name.StartsWith("Interop.ACSMCOMPONENTS24_3Lib.resources")))
        {
            String path = Path.GetDirectoryName(GetType().Assembly.CodeBase).Replace("file:\\", "");
            String assemblyFile = args.Name.Substring(0, args.Name.IndexOf(',')) + ".dll";
            return Assembly.ReflectionOnlyLoadFrom(Path.Combine(path, assemblyFile));
        }
        return null;
    }
}
