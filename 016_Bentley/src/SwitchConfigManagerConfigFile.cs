/*
 * Temporarily points the AppDomain at another configuration file. The constructor records the
 * current APP_CONFIG_FILE value, sets the new path and resets ConfigurationManager's cached state;
 * Dispose restores the recorded path and resets again. It is meant for a using block, so
 * configuration read inside the block comes from the alternate file.
 */
using System;
using System.Configuration;
using System.Reflection;
namespace Bentley
{
	/// <summary>
	/// Switches the environment to use an alternate config file for a while
	/// </summary>
	internal class SwitchConfigManagerConfigFile : IDisposable
	{
      #region Members
      private string m_originalConfigFile;
      private static string s_appConfigFile = "APP_CONFIG_FILE";
      #endregion

      private void 
      ResetConfig ()
      {
         Type managerType = typeof (ConfigurationManager);

         // Clearing these private static fields through reflection makes ConfigurationManager
         // initialize again and reread APP_CONFIG_FILE on its next access.
         FieldInfo field = managerType.GetField ("s_initState", BindingFlags.NonPublic | BindingFlags.Static);
         field.SetValue (null, 0);

         field = managerType.GetField ("s_configSystem", BindingFlags.NonPublic | BindingFlags.Static);
         field.SetValue (null, null);

         Type[] internalTypes = managerType.Assembly.GetTypes ();
         for (int i = 0; i < internalTypes.Length; ++i)
         {
            Type internalType = internalTypes [i];
            // ClientConfigPaths caches the resolved config paths in s_current, so that field is
            // cleared too.
            if (internalType.FullName == "System.Configuration.ClientConfigPaths")
            {
               field = internalType.GetField ("s_current", BindingFlags.NonPublic | BindingFlags.Static);
               field.SetValue (null, null);
            }
         }
      }

      public
      SwitchConfigManagerConfigFile (string configFilePath)
      {
         m_originalConfigFile = null;

         // With a null or empty path nothing changes and m_originalConfigFile stays null, so
         // Dispose restores nothing.
         if ((null != configFilePath) && (0 < configFilePath.Length))
         {
            m_originalConfigFile = AppDomain.CurrentDomain.GetData (s_appConfigFile).ToString ();
            AppDomain.CurrentDomain.SetData (s_appConfigFile, configFilePath);
            ResetConfig ();
         }
      }

      protected virtual void Dispose (bool disposing)
      {
         if (disposing)
         {
            if (!String.IsNullOrEmpty (m_originalConfigFile))
            {
               AppDomain.CurrentDomain.SetData (s_appConfigFile, m_originalConfigFile);
               ResetConfig ();
            }
         }
      }

      public void
      Dispose ()
      {
         Dispose (true);
         GC.SuppressFinalize (this);
      }
	}
}
