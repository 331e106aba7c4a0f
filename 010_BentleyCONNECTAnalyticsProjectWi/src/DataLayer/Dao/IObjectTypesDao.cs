/*
 * Declares the lookup or creation of object type records by name. A single name returns a numeric
 * id; a hooked table collection returns a map from name to id.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
  using Connection;
  using System;
  using System.Collections.Generic;
  using Tables;

  internal interface IObjectTypesDao
  {
    UInt64 EnsureObjectTypeRecord(
      IScopedConnection connection, 
      string objectTypeName
    );

    IDictionary<string, UInt64> EnsureObjectTypeRecords(
      IScopedConnection connection,
      HookedTableCollection tableCollection
    );
  }
}
