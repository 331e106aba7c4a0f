// The halves of the spatial extension whose bodies were native: the spatial library of the DMS server, the map
// definitions of folders (rows of the data source's table "mapdefinitions": folder id, map id, name, coordinate system
// GUID, key of the document holding the map definition file) and the spatial locations of documents and folders (rows of
// "spatiallocations": folder id, document id (0: the folder), coordinate system GUID, geometry GUID, source, geometry as
// hexadecimal WKB).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.InteropServices;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECOM.ProjectWiseProvider.Spatial;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using DMSServerExtension;

/// <summary>A module handle of a native library.</summary>
public struct HINSTANCE__
{
}

namespace DMSSpatialServerExtension
{
    internal static unsafe class SpatialNative
    {
        private const string DmsServerApi = "dmssrv";

        [DllImport(DmsServerApi)] internal static extern int aaApi_GetDatasourceSpatialType();
        [DllImport(DmsServerApi, CharSet = CharSet.Unicode)] internal static extern _DMSBUFFER* aaApi_SelectTableFiltered(string table, string filter);
        [DllImport(DmsServerApi)] internal static extern int aaApi_DmsDataBufferGetCount(_DMSBUFFER* buffer);
        [DllImport(DmsServerApi)] internal static extern int aaApi_DmsDataBufferGetNumericProperty(_DMSBUFFER* buffer, int propertyId, int index);
        [DllImport(DmsServerApi)] internal static extern char* aaApi_DmsDataBufferGetStringProperty(_DMSBUFFER* buffer, int propertyId, int index);
        [DllImport(DmsServerApi)] internal static extern void aaApi_DmsDataBufferFree(_DMSBUFFER* buffer);
        [DllImport("libdl.so.2")] internal static extern IntPtr dlopen(string fileName, int flags);

        /// <summary>The text of a row's column.</summary>
        internal static string Text(_DMSBUFFER* rows, int column, int row) => new string(aaApi_DmsDataBufferGetStringProperty(rows, column, row));
    }

    public unsafe partial class SpatialHelper
    {
        /// <summary>Loads the server's spatial library (the DMS server API, which serves the spatial tables).</summary>
        private static void LoadLibraryW()
        {
            if (null != s_geoapiLibrary)
                return;
            s_geoapiLibrary = (HINSTANCE__*)SpatialNative.dlopen("libdmssrv.so", 2);
            if (null == s_geoapiLibrary)
                throw new Exception("Spatial extension not found");
        }

        /// <summary>Whether the connection's data source is spatially enabled (of the spatial or the extended type).</summary>
        public static bool IsSpatiallyEnabledDatasource(RepositoryConnection connection)
        {
            int type = SpatialNative.aaApi_GetDatasourceSpatialType();
            return s_spatialDSType == type || s_extendedDSType == type;
        }
    }

    public partial class FolderBackgroundHandler
    {
        /// <summary>
        /// Fills a map definition instance with the folder's map definition: its id (also as extended data "ID"), name and
        /// coordinate system, and the document holding its file (extended data "SpatiallyLinkedDocument"); false where the
        /// folder has none.
        /// </summary>
        public static unsafe bool FillMapDefinitionInstance(RepositoryConnection connection, IECSchema schema, ulong dmsH, LoadModifiers modifiers, IECInstance instance, int folderId)
        {
            _DMSBUFFER* rows = SpatialNative.aaApi_SelectTableFiltered("mapdefinitions", "1=" + folderId.ToString(CultureInfo.InvariantCulture));
            try
            {
                if (SpatialNative.aaApi_DmsDataBufferGetCount(rows) <= 0)
                    return false;
                int mapId = SpatialNative.aaApi_DmsDataBufferGetNumericProperty(rows, 2, 0);
                instance.InstanceId = mapId.ToString(CultureInfo.InvariantCulture);
                instance.ExtendedDataValueSetter[MapDefinition.s_mapIDAttr] = mapId;
                SetIfDefined(instance, "Name", SpatialNative.Text(rows, 3, 0));
                SetIfDefined(instance, "CoordinateSystem", SpatialNative.Text(rows, 4, 0));
                SetIfDefined(instance, "FolderID", folderId.ToString(CultureInfo.InvariantCulture));
                string documentKey = SpatialNative.Text(rows, 5, 0);
                IECClass documentClass = schema?["DMSDocument"];
                if (!string.IsNullOrEmpty(documentKey) && null != documentClass)
                {
                    IECInstance document = documentClass.CreateInstance();
                    document.InstanceId = documentKey;
                    instance.ExtendedDataValueSetter["SpatiallyLinkedDocument"] = document;
                }
                return true;
            }
            finally
            {
                SpatialNative.aaApi_DmsDataBufferFree(rows);
            }
        }

        private static void SetIfDefined(IECInstance instance, string property, string value)
        {
            if (null != instance.ClassDefinition[property] && !string.IsNullOrEmpty(value))
                instance.SetAsString(property, value);
        }
    }

    public partial class RetrieveLocationsHandler
    {
        /// <summary>Gives each document or folder its spatial location (in the coordinate system asked for, where one is).</summary>
        protected virtual unsafe void RetrieveLocations(IList<IECInstance> instances, IList<ECOperation> operationSequence)
        {
            RetrieveSpatialLocation operation = (RetrieveSpatialLocation)operationSequence[0];
            foreach (IECInstance instance in instances)
            {
                m_executionData.BatchExecutionController.ThrowIfCanceled();
                int folderId, documentId = 0;
                if (instance.ClassDefinition.Name.Equals("DMSDocument"))
                    DmsUtilities.ParseDocumentKey(instance.InstanceId, out folderId, out documentId);
                else
                    folderId = int.Parse(instance.InstanceId, CultureInfo.InvariantCulture);
                _DMSBUFFER* rows = SpatialNative.aaApi_SelectTableFiltered("spatiallocations", string.Format(CultureInfo.InvariantCulture, "1={0};2={1}", folderId, documentId));
                try
                {
                    for (int i = 0; i < SpatialNative.aaApi_DmsDataBufferGetCount(rows); i++)
                    {
                        Guid srs = new Guid(SpatialNative.Text(rows, 3, i));
                        if (Guid.Empty != operation.srsGuid && srs != operation.srsGuid)
                            continue;
                        string wkb = SpatialNative.Text(rows, 6, i);
                        byte[] geometry = new byte[wkb.Length / 2];
                        for (int b = 0; b < geometry.Length; b++)
                            geometry[b] = byte.Parse(wkb.Substring(2 * b, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture);
                        SpatialLocation location = new SpatialLocation
                        {
                            srsGuid = srs,
                            geometryGuid = new Guid(SpatialNative.Text(rows, 4, i)),
                            locationSource = SpatialNative.aaApi_DmsDataBufferGetNumericProperty(rows, 5, i),
                            WKB = geometry,
                        };
                        SpatialLocationAccessor.SetIn(instance.ExtendedDataValueSetter, location);
                        break;
                    }
                }
                finally
                {
                    SpatialNative.aaApi_DmsDataBufferFree(rows);
                }
            }
        }
    }
}
