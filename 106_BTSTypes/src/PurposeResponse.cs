/*
 * Response entry holding a name, a response type and a sequence number.
 */
using System;
using Newtonsoft.Json;
using WSGSharp;

namespace BTSTypes
{
	public class PurposeResponse : BtsEntity
	{
		public string Name { get; set; }

		public BRIRIBEX.Model.Enum.ResponseType Type { get; set; }

		public int SequenceNumber { get; set; }
	}
}
