using System.IO;
using Newtonsoft.Json;
using WSGSharp;

namespace BTSTypes
{
	/// <summary>
	/// Upload entry
	/// Defines item needed for preliminary upload of file 
	/// </summary>
	public class Upload : BtsEntity
	{
		/// <summary>
		/// Target system specific temporary file URI
		/// </summary>
		public string Uri { get; set; }

		/// <summary>
		/// Uploaded file name
		/// </summary>
		public string FileName { get; set; }
		
		[JsonIgnore]
		public System.Guid FileId
		{
			get
			{
				return File.Id;
			}
			set
			{
				throw new System.Exception( "FileId setter not supported" );
			}
		}

		/// <summary>
		/// BTS:File item construct from uploaded file
		/// </summary>
		public File File { get; set; }
	}

	public class UploadClass : IUploadClass
	{
		private readonly Client m_client;

		public UploadClass( Client client, string className )
		{
			m_client = client;
			client.RegisterType( typeof( Upload ), className );
		}

		/// <summary>
		/// Start of upload. Will allocate target system specific temporary upload address
		/// </summary>
		/// <param name="fileName">Uploaded file name</param>
		/// <param name="uri">Target system specific temporary file URI</param>
		/// <returns>Upload item Id</returns>
		public System.Guid StartUpload( string repositoryId, string fileName, out string uri, string authenticationToken = null )
		{
			var up = m_client.Create( new Upload { FileName = fileName },
				x => x.FileName,
				x => new { x.Id, x.Uri },
				repositoryId, authenticationToken, true );
			uri = up.Uri;
			return up.Id;
		}

		/// <summary>
		/// Commit uploaded file.
		/// </summary>
		/// <param name="Id">Upload item Id</param>
		/// <returns>Id of BTS:File</returns>
		public System.Guid CommitUpload( string repositoryId, System.Guid Id, string authenticationToken = null )
		{
			return m_client.Update( Id.ToString(),
				s_dummy, x => new { }, 
				x => x.File,
				repositoryId, authenticationToken ).FileId;
		}

		/// <summary>
		/// Commit uploaded file. Return FILE entreis.
		/// </summary>
		/// <param name="Id">Upload item Id</param>
		public Upload CommitUploadProper( string repositoryId, System.Guid Id, string authenticationToken = null )
		{
			return m_client.Update( Id.ToString(),
				s_dummy, x => new { }, 
				x => new { x.Id, x.FileName, x.Uri, x.File },
				repositoryId, authenticationToken );
		}

		/// <summary>
		/// Start of upload asynchronously. Will allocate target system specific temporary upload address
		/// </summary>
		/// <param name="fileName">Uploaded file name</param>
		/// <returns>Async result</returns>
		public ISingleItemRequestMessage< Upload > StartUploadRequest( string repositoryId, string fileName )
		{
			return m_client.CreateRequest( new Upload { FileName = fileName },
				x => x.FileName,
				x => new { x.Id, x.Uri },
				repositoryId, true );
		}

		/// <summary>
		/// Commit uploaded file asynchronously.
		/// </summary>
		/// <param name="Id">Upload item Id</param>
		/// <returns>Async result</returns>
		public ISingleItemRequestMessage< Upload > CommitUploadRequest( string repositoryId, System.Guid id )
		{
			return m_client.UpdateRequest( id.ToString(),
				s_dummy,
				x => new { },
				x => new { x.Id, x.FileName, x.Uri, x.File },
				repositoryId );
		}

		private static readonly Upload s_dummy = new Upload();
	}
}
