/*
 * Builds a connected source from an XML configuration node. It reads the database type, server,
 * credentials, catalog and an audit-trail flag, and formats a DMS connection string from them. A
 * second SQL Server-style string is built only when a transmittalsServer child element exists. It
 * also reports one scheduled task name.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin
{

  using DataLayer.Dto;
  using System;
  using System.Collections.Generic;
  using System.Linq;
  using System.Xml;
  using UploadPluginCommon;

  public class UploadPlugin : IUploadPlugin
  {
    /// <summary>
    /// A missing child element gives an empty string rather than null, so the string.Format calls
    /// below never get null from this helper.
    /// </summary>
    static string GetPluginConfigText(XmlNode node, string name)
    {
      var elem = node.SelectSingleNode(name) as XmlElement;
      if (elem == null)
      {
        return "";
      }
      return elem.InnerText;
    }

    public IConnectedSource GetConnectedSource(XmlNode configuration)
    {
      if (configuration == null)
        throw new ArgumentNullException("configuration");

      string transmittalsConnStr = null;

      var dbType = GetPluginConfigText(configuration, "dbtype");
      DatabaseType dbTypeVal;
      // An empty or unparseable dbtype falls back to 0, the DatabaseType value zero. Enum.TryParse
      // also accepts numeric text, so a number such as "7" parses even if no member has that
      // value.
      var dbTypeInt = System.Enum.TryParse<DatabaseType>(dbType, out dbTypeVal) ? (int)dbTypeVal : 0;
      var sqlServerName = GetPluginConfigText(configuration, "server");
      var sqlUsername = GetPluginConfigText(configuration, "user");
      var sqlPassword = GetPluginConfigText(configuration, "password");
      var sqlCatalogname = GetPluginConfigText(configuration, "catalog");
      // Only "Y" in either case turns the audit trail on; a missing value or any other text leaves
      // it off.
      var sendAuditTrail = String.Equals("Y", GetPluginConfigText( configuration, "sendAuditTrail"), StringComparison.InvariantCultureIgnoreCase);

      var tmpDbType = ((DatabaseType)dbTypeInt);
      // The Oracle format has no Initial Catalog, so the catalog setting is ignored for Oracle.
      string dmsConnectionStr = tmpDbType == DatabaseType.Oracle ?
        string.Format("Data Source={0};User ID={1};Password={2};", sqlServerName, sqlUsername, sqlPassword) :
        string.Format("Data Source={0};Initial Catalog={1};User ID={2};Password={3};", sqlServerName, sqlCatalogname, sqlUsername, sqlPassword);

      var node = configuration.SelectSingleNode("transmittalsServer") as XmlElement;

      if (node != null)
      {
        var server = GetPluginConfigText(node, "server");
        var user = GetPluginConfigText(node, "user");
        var password = GetPluginConfigText(node, "password");
        var catalog = GetPluginConfigText(node, "catalog");

        transmittalsConnStr = string.Format("Data Source={0};Initial Catalog={1};User ID={2};Password={3};", server, catalog, user, password);
      }

      var foo = new ConnectedSource(
        (DatabaseType) dbTypeInt,
        dmsConnectionStr,
        sendAuditTrail,
        transmittalsConnStr
      );

      return foo;
    }

    public IList<string> GetScheduledTaskNames()
    {
      return new string[] { "collection" }.ToList();
    }
  }
}
