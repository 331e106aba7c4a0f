/*
 * Reads reference-model records from a native buffer. Buffer maps each field to a Property id and
 * forwards to the base class's typed getters. Properties pairs a Buffer with one row index and
 * reads each field on demand without caching it, so the buffer must stay usable while a Properties
 * is in use.
 */
using System;

namespace ProjectWise
{
	namespace ReferenceModel
	{
		public sealed class Buffer : ProjectWise.Buffer
		{
			/// <summary>
			/// DOC_GUID is 1 although it is declared last; these are the ids passed to the native
			/// getters.
			/// </summary>
			public enum Property
			{
				MODEL_ID = 2,
				MODEL_NAME = 3,
				DESCRIPTION = 4,
				FLAGS = 5,
				DOC_GUID = 1	
			};


			internal unsafe Buffer(void* e) : base(e)
			{
			}

			public unsafe Guid GetDocGuid(uint ulIdx)
			{
				return GetGuidProperty((int)Buffer.Property.DOC_GUID, ulIdx);
			}

			public unsafe string GetModelName(uint ulIdx)
			{
				return GetStringProperty((int)Buffer.Property.MODEL_NAME, ulIdx);
			}

			public unsafe string GetDescription(uint ulIdx)
			{
				return GetStringProperty((int)Buffer.Property.DESCRIPTION, ulIdx);
			}

			public unsafe int GetModelId(uint ulIdx)
			{
				return GetNumericProperty((int)Buffer.Property.MODEL_ID, ulIdx);
			}

			public unsafe int GetModelFlags(uint ulIdx)
			{
				return GetNumericProperty((int)Buffer.Property.FLAGS, ulIdx);
			}
		}

		public class Properties
		{
			private readonly Buffer Buff;
			private readonly uint Idx;

			internal Properties(Buffer buffer, uint idx)
			{
				Buff = buffer;
				Idx = idx;
			}

			public DocumentId Document
			{
				get
				{
					return new DocumentId(Buff.GetDocGuid(Idx));
				}
			}

			public int Id
			{
				get
				{
					return Buff.GetModelId(Idx);
				}
			}

			public string Name
			{
				get
				{
					return Buff.GetModelName(Idx);
				}
			}

			public string Description
			{
				get
				{
					return Buff.GetDescription(Idx);
				}
			}

			public bool IsDefault
			{
				get
				{
					// Tests only the lowest flag bit: for example, flags 5 give true and flags 4
					// give false.
					return (0 != (Buff.GetModelFlags(Idx) & 1));
				}
			}
	    }
    }
}
