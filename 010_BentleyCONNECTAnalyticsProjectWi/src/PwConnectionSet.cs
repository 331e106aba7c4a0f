/*
 * Holds two connection sets and disposes both when it is disposed.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin
{
  using DataLayer;

  internal class PwConnectionSet : IPwConnectionSet
  {
    public PwConnectionSet(IConnectionSet dmsConnectionSet, IConnectionSet tmsConnectionSet)
    {
      DmsConnectionSet = dmsConnectionSet;
      TmsConnectionSet = tmsConnectionSet;
    }

    public IConnectionSet DmsConnectionSet { get; private set; }
    public IConnectionSet TmsConnectionSet { get; private set; }

    public void Dispose()
    {
      // Each using block disposes its set at the end and clears the property inside, so a second
      // Dispose sees null and does nothing.
      using (DmsConnectionSet)
        DmsConnectionSet = null;
      using (TmsConnectionSet)
        TmsConnectionSet = null;
    }
  }
}
