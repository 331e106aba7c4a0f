using System;
using System.Collections.Generic;

using Newtonsoft.Json;

namespace BTSTypes
{
	public class PWCorrespondenceStorageSettings
	{
		/// <summary>
		/// Subfolder pattern for generating incoming correspondence folder path like Company1/Name1 or NameCompany2
		/// </summary>
		public SubfoldersPattern incomingPattern { get; set; }

		/// <summary>
		/// Incoming correspondence path on project storage
		/// </summary>
		public string incomingPath { get; set; }

		/// <summary>
		/// Subfolder pattern for generating outgoing correspondence folder path like Company1/Name1 or NameCompany2
		/// </summary>
		public SubfoldersPattern outgoingPattern { get; set; }

		/// <summary>
		/// Outgoing correspondence path on project storage
		/// </summary>
		public string outgoingPath { get; set; }
	}

	public class PWDataStorage
	{
		/// <summary>
		/// Attribute name to retrieve object from project
		/// </summary>
		[ JsonIgnore ]
		public const string ATTRIBUTE_NAME = "PW_PROJ_STORAGE";

		/// <summary>
		/// Attribute name to retrieve storage path from project
		/// </summary>
		[ JsonIgnore ]
		public const string ATTRIBUTE_PATH = "PW_PROJ_PATH";
		
		/// <summary>
		/// Atribute path not set constant
		/// </summary>
		[ JsonIgnore ]
		public const string MISSING_PATH = "-";

		/// <summary>
		/// Default location for transmittal response documents 
		/// Relative to project storage
		/// </summary>
		public string projectForResponsesPath { get; set; }

		/// <summary>
		/// Default location for confidential transmittal response documents 
		/// Relative to project storage
		/// </summary>
		public string projectForConfidentialResponsesPath { get; set; }

		/// <summary>
		/// Subfolder pattern for generating Transmittal folder path like Company1/Name1 or NameCompany2
		/// </summary>
		public SubfoldersPattern subfoldersTr { get; set; }

		/// <summary>
		/// Defaults for external transmittal folder
		/// </summary>
		[ JsonIgnore ]
		[Obsolete( "Please use GetTransmittalFolder()" )]
		public string TrFolder => GetTransmittalFolder( "Transmittal responses" );

		/// <summary>
		/// Returns correct transmittal response folder path relative to project storage
		/// </summary>
		/// <param name="defaultPath"></param>
		public string GetTransmittalFolder( string defaultPath )
		{
			if ( string.IsNullOrEmpty( projectForResponsesPath ) )
			{
				return "\\" + defaultPath + "\\";
			}
			else
			{
				return "\\" + projectForResponsesPath ;
			}
		}

		/// <summary>
		/// Returns correct confidential transmittal response folder path relative to project storage
		/// </summary>
		public string GetConfidentialTransmittalFolder()
		{
			if ( string.IsNullOrEmpty( projectForConfidentialResponsesPath ) )
			{
				return "-";
			}
			else
			{
				return "\\" + projectForConfidentialResponsesPath;
			}
		}

		/// <summary>
		/// Defaults for confidential external transmittal folder
		/// </summary>
		[ JsonIgnore ]
		[Obsolete( "Please use GetConfidentialTransmittalFolder()" )]
		public string ConfTrFolder => GetConfidentialTransmittalFolder();

		/// <summary>
		/// Default location for submittal documents
		/// Relative to project storage
		/// </summary>
		public string projectForDocumentsPath { get; set; }

		/// <summary>
		/// Default location for confidential submittal documents
		/// Relative to project storage
		/// </summary>
		public string projectForConfidentialDocumentsPath { get; set; }

		/// <summary>
		/// Subfolder pattern for generating Submittal folder path like Company1/Name1 or NameCompany2
		/// </summary>
		public SubfoldersPattern subfoldersSb { get; set; } = SubfoldersPattern.CompanyName;

		/// <summary>
		/// Default submittal folder
		/// </summary>
		[ JsonIgnore ]
		[Obsolete( "Please use GetSubmittalFolder()" )]
		public string SbFolder => GetSubmittalFolder( "Submittal documents" );

		public string GetSubmittalFolder( string defaultPath )
		{
			if ( string.IsNullOrEmpty( projectForDocumentsPath ) )
			{
				return "\\" + defaultPath + "\\";
			}
			else
			{
				return "\\" + projectForDocumentsPath ;
			}
		}

		/// <summary>
		/// Returns correct confidential submittal folder path relative to project storage
		/// </summary>
		public string GetConfidentialSubmittalFolder()
		{
			if ( string.IsNullOrEmpty( projectForConfidentialDocumentsPath ) )
			{
				return "-";
			}
			else
			{
				return "\\" + projectForConfidentialDocumentsPath;
			}
		}

		/// <summary>
		/// Confidential submittal responses path
		/// </summary>
		[ JsonIgnore ]
		[Obsolete( "Please use GetConfidentialSubmittalFolder()" )]
		public string ConfSbFolder => GetConfidentialSubmittalFolder();

		/// <summary>
		/// Submittals respones column name with response status
		/// </summary>
		public string submittalsResponsesStatusCol { get; set; }

		/// <summary>
		/// Default location for outgoing RFI documents
		/// Relative to project storage
		/// </summary>
		public string projectForRFIDocumentsPath { get; set; }

		/// <summary>
		/// Subfolder pattern for generating Outgoing RFI folder path like Company1/Name1 or NameCompany2
		/// </summary>
		public SubfoldersPattern subfoldersIncRFI { get; set; }

		/// <summary>
		/// Default location for incoming RFI response documents
		/// Relative to project storage
		/// </summary>
		public string projectForRFIResponsesPath { get; set; }

		/// <summary>
		/// Subfolder pattern for generating incoming RFI response folder path like Company1/Name1 or NameCompany2
		/// </summary>
		public SubfoldersPattern subfoldersOutRFI { get; set; }

		/// <summary>
		/// Storage path settings for different types of correspondence
		/// </summary>
		public Dictionary< Guid, PWCorrespondenceStorageSettings > correspondenceSettingsByType { get; set; }

		/// <summary>
		/// Default outgoing RFI responses folder
		/// </summary>
		/// <param name="defaultPath"></param>
		/// <returns></returns>
		[ JsonIgnore ]
		[Obsolete( "Please use GetOutgoingRFIFolder()" )]
		public string OutRFIFolder => GetOutgoingRFIFolder( "Outgoing RFI responses" );

		/// <summary>
		/// Default outgoing RFI responses folder
		/// </summary>
		/// <param name="defaultPath"></param>
		/// <returns></returns>
		public string GetOutgoingRFIFolder( string defaultPath )
		{
			if ( string.IsNullOrEmpty( projectForRFIResponsesPath ) )
			{
				return "\\" + defaultPath + "\\";
			}
			else
			{
				return "\\" + projectForRFIResponsesPath;
			}
		}

		/// <summary>
		/// Default incoming RFI documents folder
		/// </summary>
		/// <param name="defaultPath"></param>
		/// <returns></returns>
		[ JsonIgnore ]
		[Obsolete("Please use GetIncomingRFIFolder()")]
		public string IncRFIFolder => GetIncomingRFIFolder( "Incoming RFI documents" );

		/// <summary>
		/// Default incoming RFI documents folder
		/// </summary>
		/// <param name="defaultPath"></param>
		/// <returns></returns>
		public string GetIncomingRFIFolder( string defaultPath )
		{
			if ( string.IsNullOrEmpty( projectForRFIDocumentsPath ) )
			{
				return "\\" + defaultPath + "\\";
			}
			else
			{
				return "\\" + projectForRFIDocumentsPath;
			}
		}
		
		/// <summary>
		/// Combined path to correspondence documents/response documents based on correspondence type and if this is Incoming or Outgoing correspondence
		/// </summary>
		/// <param name="typeId">Guid of correspondence type</param>
		/// <param name="isIncoming">True if this is incoming correspondence</param>
		/// <param name="defaultPath">Path to be used if there are no configure path characters on type or project</param>
		/// <returns>Combined path</returns>
		public string GetCorrespondenceStoragePath( Guid typeId, bool isIncoming, string defaultPath )
		{
			string storagePath = null;

			if ( correspondenceSettingsByType != null &&
				correspondenceSettingsByType.TryGetValue( typeId, out PWCorrespondenceStorageSettings storageSettings ) )
			{
				storagePath = isIncoming ? storageSettings.incomingPath : storageSettings.outgoingPath;
			}

			return string.IsNullOrEmpty( storagePath ) ?
				"\\" + defaultPath + "\\" :
				storagePath;
		}

		/// <summary>
		/// Generates attribute value string from object
		/// </summary>
		/// <returns></returns>
		public static string GetString( PWDataStorage obj )
		{
			return JsonConvert.SerializeObject( obj );
		}

		/// <summary>
		/// Generates object from attribute value string
		/// </summary>
		/// <param name="info">Attribute value string on project</param>
		/// <returns></returns>
		public static PWDataStorage GetObject( string info )
		{
			if ( string.IsNullOrEmpty( info ) )
			{
				return new PWDataStorage();
			}

			try
			{
				return JsonConvert.DeserializeObject< PWDataStorage >( info );
			}
			catch ( Exception )
			{
				return new PWDataStorage();
			}
		}
	}
}
