/*
 * Groups a private data layer with two connection scopes, Tray1 and Tray2, under one disposable
 * owner.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin
{
  using DataLayer;
  using DataLayer.Connection;
  using System;

  internal interface IConnectionSet : IDisposable
  {
    IPrivateDataLayer DataLayer { get; }
    IConnectionScope Tray1 { get; }
    IConnectionScope Tray2 { get; }
  }
}
