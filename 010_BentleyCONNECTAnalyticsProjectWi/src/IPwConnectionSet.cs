/*
 * Pairs a DMS and a TMS connection set in one disposable.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin
{
  using System;

  internal interface IPwConnectionSet : IDisposable
  {
    IConnectionSet DmsConnectionSet { get; }
    IConnectionSet TmsConnectionSet { get; }
  }
}
