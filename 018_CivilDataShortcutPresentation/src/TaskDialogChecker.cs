/*
 * Decides whether a task dialog with a given window title should be closed, or its appearance
 * noted, by comparing it with titles read from compiled XAML resources. On first use it finds
 * loaded assemblies whose names start with the task-dialog resources prefix. From each it takes
 * the "standardtaskdialogs.baml" entries, loads them as ResourceDictionary objects and reads the
 * WindowTitle of two known entries. The titles go into two static maps keyed by resource id, which
 * are not reloaded once both exist.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Resources;
using System.Windows;
using System.Windows.Markup;

namespace CivilDataShortcut.Presentation
{
  public static class TaskDialogChecker
  {
    private const string additionaReferencesWindowId = @"DataShortcut.AdditionBrokenReferences";
    private const string referencesObjectNotFoundWindowId = @"DataShortcut.ReferencedObjectNotFound_Reference";

    /// <summary>
    /// Resource id to window title, for dialogs to close (NeedCancelTaskDialog) and dialogs to
    /// detect (CheckTaskDialogOccurrence).
    /// </summary>
    private static Dictionary<string, string> WindowNameToClose;
    private static Dictionary<string, string> WindowNameOccurrence;

    /// <summary>
    /// Opens only resources stored in the assembly itself. Each is read as a .resources file, and
    /// entries named exactly "standardtaskdialogs.baml" are collected as streams.
    /// </summary>
    public static List<Stream> GetBamlStreams(Assembly skinAssembly)
    {
      List<Stream> streams = new List<Stream>();

      string[] resourceNames = skinAssembly.GetManifestResourceNames();
  
      foreach (string resourceName in resourceNames)
      {
        ManifestResourceInfo mri = skinAssembly.GetManifestResourceInfo(resourceName);

        if (mri.ResourceLocation != ResourceLocation.ContainedInAnotherAssembly)
        {
          Stream resourceStreamGroup = skinAssembly.GetManifestResourceStream(resourceName);

          ResourceReader rr = new ResourceReader(resourceStreamGroup);

          try
          {
            foreach (DictionaryEntry entry in rr)
            {
              if (entry.Key.ToString() == @"standardtaskdialogs.baml")
              {
                streams.Add(entry.Value as Stream);
              }
            }
          }
          finally
          {
            rr.Close();
          }
        }
      }

      return streams;
    }

    /// <summary>
    /// On runtimes before version 4 this calls XamlReader's non-public LoadBaml. Otherwise it
    /// builds a Baml2006Reader and a XamlObjectWriter through reflection and copies nodes until
    /// Read returns false. The cast to T throws if the root object is of another type.
    /// </summary>
    public static T LoadBaml<T>(Stream stream)
    {
      if(Environment.Version.Major < 4)
      {
        Type xamlReader = typeof(XamlReader);
        MethodInfo load = xamlReader.GetMethod("LoadBaml", BindingFlags.Static | BindingFlags.NonPublic);
        ParserContext parserContext = new ParserContext();
        object[] args = new object[] { stream, parserContext, null, false };
        object result = load.Invoke(null, args);
        return (T)result;
      }

      Type baml2006ReaderType = ReflectionHelper.FindType(@"System.Windows.Baml2006.Baml2006Reader", @"PresentationFramework");
      Type xamlObjectWriterType = ReflectionHelper.FindType(@"System.Xaml.XamlObjectWriter", @"System.Xaml");
      Type xamlSchemaContextType = ReflectionHelper.FindType(@"System.Xaml.XamlSchemaContext", @"System.Xaml");
      // new Baml2006Reader(stream);
      object reader = baml2006ReaderType.GetConstructor(new Type[] { typeof(Stream) }).Invoke(new object[] { stream });
      // new XamlObjectWriter(reader.SchemaContext);
      object writer = xamlObjectWriterType.GetConstructor(new Type[] { xamlSchemaContextType }).Invoke(new object[] { ReflectionHelper.GetProperty(reader, "SchemaContext") });

      MethodInfo readMethod = baml2006ReaderType.GetMethod("Read");
      MethodInfo writeMethod = xamlObjectWriterType.GetMethod("WriteNode");

      while ((bool)readMethod.Invoke(reader, new object[] { }))
      {
        writeMethod.Invoke(writer, new object[] { reader });
      }

      return (T)ReflectionHelper.GetProperty(writer, "Result");
    }


    /// <summary>
    /// Both maps are created before loading starts. If LoadResources throws, they stay non-null,
    /// possibly partly filled, and later calls do not load again.
    /// </summary>
    private static void InitResources()
    {
      WindowNameToClose = new Dictionary<string, string>();
      WindowNameOccurrence = new Dictionary<string, string>();
      LoadResources();
    }

    private static void LoadResources()
    {
      Assembly[] assemblies = AppDomain.CurrentDomain.GetAssemblies();

      foreach (Assembly assembly in assemblies)
      {
        if (assembly.FullName.StartsWith(@"AeccUiTaskDialogContent.resources"))
        {

          List<Stream> streams = GetBamlStreams(assembly);


          foreach (Stream str in streams)
          {

            ResourceDictionary xamlResources = LoadBaml<ResourceDictionary>(str);

            // Dictionary.Add throws on a duplicate key, so a second stream holding the same id
            // ends the loading.
            if (xamlResources.Contains(additionaReferencesWindowId))
            {
              object temp = xamlResources[additionaReferencesWindowId];
              WindowNameToClose.Add(additionaReferencesWindowId, ReflectionHelper.GetProperty(temp, "WindowTitle").ToString());

            }
            if (xamlResources.Contains(referencesObjectNotFoundWindowId))
            {
              object temp = xamlResources[referencesObjectNotFoundWindowId];
              WindowNameOccurrence.Add(referencesObjectNotFoundWindowId, ReflectionHelper.GetProperty(temp, "WindowTitle").ToString());
            }
          }

        }
      }
    }

    public static bool NeedCancelTaskDialog(string windowName)
    {
      return NeedCancelTaskDialog(windowName, null);
    }

    /// <summary>
    /// Without a resource id, any stored close title equal to windowName counts. With an id, only
    /// the title stored under that id counts, and an unknown id gives false.
    /// </summary>
    public static bool NeedCancelTaskDialog(string windowName, string resourceId)
    {
      if (WindowNameToClose == null || WindowNameOccurrence == null)
      {
        InitResources();
      }

      if (string.IsNullOrEmpty(resourceId))
      {
        return WindowNameToClose.ContainsValue(windowName);
      }

      if (WindowNameToClose.ContainsKey(resourceId))
      {
        return windowName == WindowNameToClose[resourceId];
      }

      return false;
    }

    public static bool CheckTaskDialogOccurrence(string windowName, string resourceId)
    {
      if (WindowNameOccurrence == null || WindowNameToClose == null)
      {
        InitResources();
      }


      // Unlike NeedCancelTaskDialog, this needs a resource id: ContainsKey throws
      // ArgumentNullException on null.
      if (WindowNameOccurrence.ContainsKey(resourceId))
      {
        return windowName == WindowNameOccurrence[resourceId];
      }

      return false;
    }
  }
}
