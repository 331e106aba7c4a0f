/*
 * An exception that carries a separate Details string beside its message, and keeps that string
 * when the exception is serialized and rebuilt.
 */
using System;
using System.Runtime.Serialization;
using System.Security.Permissions;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
	[Serializable]
	public class ExceptionForDisplay : Exception
	{
		public ExceptionForDisplay(string message, string details, Exception innerException)
			: base(message, innerException)
		{
			Details = details;
		}

		public ExceptionForDisplay(string message, Exception innerException)
			: base(message, innerException)
		{
		}

		/// <summary>
		/// Rebuilds Details from the "ExceptionDetails" entry written by GetObjectData, so both
		/// methods must use the same key.
		/// </summary>
		protected ExceptionForDisplay(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{
			// Provide any info to rebuild exception  
			Details = info.GetString("ExceptionDetails");
		}

		public ExceptionForDisplay(string message)
			: base(message)
		{
		}

		public string Details { get; set; }

		[SecurityPermission(SecurityAction.Demand, SerializationFormatter = true)]
		public override void GetObjectData(SerializationInfo info, StreamingContext context)
		{
			if (info == null) throw new ArgumentNullException("info");
			// Details is added before the base data, and a null Details is stored as null.
			info.AddValue("ExceptionDetails", Details);
			base.GetObjectData(info, context);
		}
	}
}
