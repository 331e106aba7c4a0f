namespace PWRevitIntegr
{
  using System;
  using Autodesk.Revit.Attributes;

  using DS;
  using System.Diagnostics;
  using System.Runtime.ExceptionServices;
  using System.Runtime.InteropServices;

  /// <summary>
  /// The External Application interface implementation.
  /// This is a user command to Switch DMS in Off mode
  /// </summary>
  [Regeneration(RegenerationOption.Manual), Transaction(TransactionMode.Manual)]
  public partial class SwitchDMSOFF : Autodesk.Revit.UI.IExternalCommand, IDisposable
  {
    /// <summary>
    /// The class constructor.
    /// </summary>
    public SwitchDMSOFF()
      : base()
    {
      Logger.WriteTrace("CMD STARTED: " + this.GetType().Name);
    }

    /// <summary>
    /// The Class destructor.
    /// </summary>
    ~SwitchDMSOFF()
    {
      this.Dispose(false);
    }

    /// <summary>
    /// Disposes the instance of the class.
    /// </summary>
    /// <param name="bDisposingManagedResources">
    /// Specifies whether or not managed resources have to be disposed.
    /// </param>
    [HandleProcessCorruptedStateExceptions]
    protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool bDisposingManagedResources)
    {
      if (!bDisposingManagedResources)
      {
        OnCommandEnded();
      }
    }

    /// <summary>
    /// A member function implementing IDisposable.Dispose().
    /// </summary>
    public void Dispose()
    {
      this.Dispose(true);
      GC.SuppressFinalize(this);
    }

    /// <summary>
    /// Implements what to do when command is finished.
    /// </summary>
    private void OnCommandEnded()
    {
      Logger.WriteTrace("CMD ENDED: " + this.GetType().Name);
    }

    /// <summary>
    /// Implements what to do when command is started.
    /// </summary>
    private void OnCommandStarted()
    {
    }

  };
}
