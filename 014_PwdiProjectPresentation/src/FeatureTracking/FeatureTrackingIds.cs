/*
 * Exposes fixed feature names as static read-only properties. Each property stands for one tracked
 * action, such as creating or loading a project on ProjectWise or a share, or creating a location,
 * item or mapping.
 */
using PwdiProject;
using PwdiProjectPresentation.CreateProjectDialogs;
using System.Windows;

namespace  PwdiProjectPresentation.FeatureTracking
{
  internal class FeatureTrackingIds
  {
    public static string CreateProjectPW
    {
      get { return "CreateProjectPW"; }
    }

    public static string LoadProjectPW
    {
      get { return "LoadProjectPW"; }
    }
    public static string CreateProjectShare
    {
      get { return "CreateProjectShare"; }
    }

    public static string LoadProjectShare
    {
      get { return "LoadProjectShare"; }
    }

    public static string CreateLocation
    {
      get { return "CreateLocation"; }
    }

    public static string CreateItem
    {
      get { return "CreateItem"; }
    }
    public static string CreateMapping
    {
      get { return "CreateMapping"; }
    }
  }
}
