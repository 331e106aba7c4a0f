namespace PWRevitIntegr
{
  using Autodesk.Revit.DB;
  using Autodesk.Revit.UI;

  /// <summary>
  /// Class to control when custom command will be available in command list
  /// </summary>
  public class CustomCommandsEnabler : Autodesk.Revit.UI.IExternalCommandAvailability
  {
    /// <summary>
    /// The Class constructor.
    /// </summary>
    public CustomCommandsEnabler()
      : base()
    {
    }

    /// <summary>
    /// A member function of IExternalCommandAvailability 
    /// to enable custom command into the command list
    /// </summary>
    /// <param name="pAppData">Represents the global object. </param>
    /// <param name="pCategorySet">Contains elements from Revit model. </param>
    /// <returns> If returns false, this command will be disabled.
    /// If returns true this command will be enabled.</returns>
    public virtual bool IsCommandAvailable(UIApplication pAppData, CategorySet pCategorySet)
    {
      return true;
    }
  }

  /// <summary>
  /// Command to edit raster images
  /// </summary>
  public partial class ManageImages : CommandBase
  {
    public ManageImages() :
      base(33648, "ID_EDIT_RASTER_SYMBOLS")
    {//IDM_EDIT_RASTER_SYMBOLS
    }
  }

  /// <summary>
  /// Command to collaborate
  /// </summary>
  public partial class Collaborate : CommandBase
  {
    public Collaborate() :
      base(0xd329, "ID_COLLABORATE")
    {
    }
  }
}
