using System;
using DmsApi;
using DmsApi.Dto;
using Dms = DmsApi.Interfaces.Dms;
namespace ProjectPlugin.Utils
{
    internal static class ClassicIntegration
    {
        internal static OpenResult TryOpenDocument(string odmaid, bool readOnly, bool failIfDisabled = true)
        {
            if (failIfDisabled && !IsEnabled)
            {
                return OpenResult.IntegrationIsDisabled;
            }
            try
            {
                if (IntegrationServices.Basic.IsConnected)
                {
                    string currentDatasource = IntegrationServices.Basic.WorkingDirectory;
                    string remoteDataSourced = IntegrationServices.Basic.GetLocalPathByOdmaid(odmaid);
                    if (String.IsNullOrEmpty(remoteDataSourced)) return OpenResult.CannotResolveDocument;
                    string remoteDir = remoteDataSourced.GetWorkingFolderLwr();
                    if (!String.Equals(currentDatasource.ToLower(), remoteDir)) return OpenResult.ConnectedToOtherDatasource;
                }
                IntegrationServices.Basic.OpenDocument(odmaid, readOnly);
            }
            catch( Exception e)
            {
                Dms.Provider.WriteError("Cannot open document in revit integration cause:" + e.Message);
                return OpenResult.Fail;
            }
            return OpenResult.Ok;
        }

        /// <summary>
        /// provides the status of the classic integration, if enabled or not
        /// </summary>
        internal static bool IsEnabled
        {
            get
            {
                return IntegrationServices.Basic.IntegrationEnabled;
            }
        }
        /// <summary>
        /// class allow dusable the revit integration. Classic integration use the given odmaid for open. Then
        /// we don't need any ummid
        /// </summary>
        /// <example>
        /// 
        /// // code example how to use Disable connector for Cw Admin
        /// using(new ClassicIntegration.Disable())
        /// {
        ///     // all the code here will working with ummid and without integration
        /// } 
        /// </example>
        internal class Disable : IDisposable
        {
            private readonly bool _oldIsEnabled;
            internal Disable()
            {
                _oldIsEnabled = IntegrationServices.Basic.IntegrationEnabled;
                IntegrationServices.Basic.IntegrationEnabled = false;
            }

            public void Dispose()
            {
                IntegrationServices.Basic.IntegrationEnabled = _oldIsEnabled;
            }
        }
    }
}
