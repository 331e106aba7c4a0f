/*
 * Wraps a native link-data buffer so that environment attribute rows and their column metadata can
 * be read by index, and builds attribute records either bound to such a buffer or detached from it
 * with plain values. Buffer checks its handle on every call and then forwards to a native
 * function. Row fields are addressed by negative Property ids and column metadata by the private
 * ColumnProperty codes. Column, Value and Properties each hold either a Buffer plus an index or
 * fields filled at construction, and on every read choose between the two by whether the buffer is
 * null. Attribute.Create builds the detached form from a link table's column list, and Moniker
 * separately owns a native moniker handle that its finalizer destroys.
 */
using System;
using System.Collections.Generic;
using _GUID = System.Guid;

namespace ProjectWise
{
	namespace EnvAttr
	{
		public sealed class Buffer : ProjectWise.Buffer
		{
			/// <summary>
			/// Codes for column metadata, passed to the ColumnProperty overloads; NativeType is 8
			/// although it is declared between Type (3) and Length (4), so the values do not follow
			/// declaration order.
			/// </summary>
			private enum ColumnProperty
			{
				TableId = 1,
				Id = 2,
				Type = 3,
				NativeType = 8,
				Length = 4,
				Name = 5,
				Format = 6,
				Description = 7
			};

			/// <summary>
			/// These negative ids go in the column argument of the row-value calls, next to
			/// ordinary column indexes that start at zero; for example GetProjectId(3) asks for
			/// column -2 of row 3.
			/// </summary>
			public enum Property
			{
				ProjectId = -2,
				DocumentId = -3,
				AttributeId = -4,
				CreatorId = -5,
				CreateTime = -6,
				UpdaterId = -7,
				UpdateTime = -8
			};


			internal unsafe Buffer(void* e) : base(e)
			{
			}


			/// <summary>
			/// Throws InvalidOperationException when the native handle is null, like every other
			/// accessor here.
			/// </summary>
			public unsafe int GetColumnCount()
			{
				void* e = Handle;
 
				if (e == (void*)0)
				{
					throw new System.InvalidOperationException();
				}

				return Module1.aaApi_GetLinkDataDataBufferColumnCount(e);
			}


			/// <summary>
			/// columnIdx is cast to int and passed as the column id, which is the same path the
			/// Property getters use with their negative ids.
			/// </summary>
			public unsafe string GetColumnValue(uint rowIdx, uint columnIdx)
			{
				return GetStringProperty((int)columnIdx, rowIdx);
			}

			public unsafe int GetProjectId(uint rowIdx)
			{
				return GetNumericProperty((int)Buffer.Property.ProjectId, rowIdx);
			}
			
			public unsafe int GetDocumentId(uint rowIdx)
			{
				return GetNumericProperty((int)Buffer.Property.DocumentId, rowIdx);
			}
			
			public unsafe int GetAttributeId(uint rowIdx)
			{
				return GetNumericProperty((int)Buffer.Property.AttributeId, rowIdx);
			}
			
			public unsafe int GetCreatorId(uint rowIdx)
			{
				return GetNumericProperty((int)Buffer.Property.CreatorId, rowIdx);
			}

			public unsafe int GetUpdaterId(uint rowIdx)
			{
				return GetNumericProperty((int)Buffer.Property.UpdaterId, rowIdx);
			}

			/// <summary>
			/// Times come back as native strings; Properties turns them into DateTime with
			/// DateTime.Parse.
			/// </summary>
			public unsafe string GetCreateTime(uint rowIdx)
			{
				return GetStringProperty((int)Buffer.Property.CreateTime, rowIdx);
			}

			public unsafe string GetUpdateTime(uint rowIdx)
			{
				return GetStringProperty((int)Buffer.Property.UpdateTime, rowIdx);
			}


			/// <summary>
			/// The column metadata getters take a column index, not a row index, and go through the
			/// ColumnProperty overloads.
			/// </summary>
			public unsafe int GetTableId(uint columnIdx)
			{
				return GetNumericProperty(Buffer.ColumnProperty.TableId, columnIdx);
			}
			
			public unsafe int GetColumnId(uint columnIdx)
			{
				return GetNumericProperty(Buffer.ColumnProperty.Id, columnIdx);
			}

			public unsafe int GetColumnType(uint columnIdx)
			{
				return GetNumericProperty(Buffer.ColumnProperty.Type, columnIdx);
			}

			public unsafe int GetColumnNativeType(uint columnIdx)
			{
				return GetNumericProperty(Buffer.ColumnProperty.NativeType, columnIdx);
			}

			public unsafe int GetColumnLength(uint columnIdx)
			{
				return GetNumericProperty(Buffer.ColumnProperty.Length, columnIdx);
			}

			public unsafe string GetColumnName(uint columnIdx)
			{
				return GetStringProperty(Buffer.ColumnProperty.Name, columnIdx);
			}

			public unsafe string GetColumnFormat(uint columnIdx)
			{
				return GetStringProperty(Buffer.ColumnProperty.Format, columnIdx);
			}
			
			public unsafe string GetColumnDescription(uint columnIdx)
			{
				return GetStringProperty(Buffer.ColumnProperty.Description, columnIdx);
			}


			/// <summary>
			/// Row-value overload: the native call takes the row index first and the column or
			/// Property id second.
			/// </summary>
			private unsafe int GetNumericProperty
			(
			int propertyId,
			uint index
			)
			{
				void* e = Handle;
 
				if (e == (void*)0)
				{
					throw new System.InvalidOperationException();
				}

				return Module1.aaApi_GetLinkDataDataBufferNumericColumnValue(e, (int)index, propertyId);
			}

			/// <summary>
			/// Column-metadata overload: the native call takes the property code first and the
			/// column index second, the reverse of the row-value overload.
			/// </summary>
			private unsafe int GetNumericProperty
			(
			Buffer.ColumnProperty propertyId,
			uint index
			)
			{
				void* e = Handle;
 
				if (e == (void*)0)
				{
					throw new System.InvalidOperationException();
				}

				return Module1.aaApi_GetLinkDataDataBufferNumericProperty(e, (int)propertyId, (int)index);
			}

			/// <summary>
			/// Builds a managed string from the native character pointer with the string(char*)
			/// constructor, which reads up to the terminating null.
			/// </summary>
			private unsafe string GetStringProperty
			(
			int propertyId,
			uint index
			)
			{
				void* e = Handle;
 
				if (e == (void*)0)
				{
					throw new System.InvalidOperationException();
				}
				return new string(Module1.aaApi_GetLinkDataDataBufferColumnValue(e, (int)index, propertyId));
			}

			private unsafe string GetStringProperty
			(
			Buffer.ColumnProperty propertyId,
			uint index
			)
			{
				void* e = Handle;
 
				if (e == (void*)0)
				{
					throw new System.InvalidOperationException();
				}
				return new string(Module1.aaApi_GetLinkDataDataBufferStringProperty(e, (int)propertyId, (int)index));
			}
		}

		/// <summary>
		/// Describes one column in one of two modes: bound to a Buffer and column index, re-reading
		/// the native value on each access, or detached, returning values stored at construction.
		/// </summary>
		public class Column
		{
			private readonly Buffer Buff;
			private readonly uint Idx;
			private int m_TableId;
			private int m_Id;
			private SQLDataType m_Type;
			private NativeSQLDataType m_NativeType;
			private int m_Length;
			private string m_Name;
			private string m_Format;
			private string m_Description;

			/// <summary>
			/// Detached form, used by Attribute.Create; Buff stays null, so every getter returns
			/// these stored fields.
			/// </summary>
			internal Column(int tableId, int Id, SQLDataType type, NativeSQLDataType nativeType, int length, string name, string format, string description)
			{
				m_TableId = tableId;
				m_Id = Id;
				m_Type = type;
				m_NativeType = nativeType;
				m_Length = length;
				m_Name = name;
				m_Format = format;
				m_Description = description;
			}

			/// <summary>
			/// Bound form: while buffer is non-null the m_ fields are left at their defaults and
			/// are never read.
			/// </summary>
			internal Column(Buffer buffer, uint idx)
			{
				Buff = buffer;
				Idx = idx;
			}

			public int TableId
			{
				get
				{
					Buffer buff = Buff;
					return (null != buff) ? buff.GetTableId(Idx) : m_TableId;
				}
			}

			public int Id
			{
				get
				{
					Buffer buff = Buff;
					return (null != buff) ? buff.GetColumnId(Idx) : m_Id;
				}
			}

			public SQLDataType Type
			{
				get
				{
					Buffer buff = Buff;
					// The raw integer from the buffer is cast to the enum without checking that it
					// names a defined member.
					return (null != buff) ? (SQLDataType)buff.GetColumnType(Idx) : m_Type;
				}
			}

			public NativeSQLDataType NativeType
			{
				get
				{
					Buffer buff = Buff;
					return (null != buff) ? (NativeSQLDataType)buff.GetColumnNativeType(Idx) : m_NativeType;
				}
			}

			public int Length
			{
				get
				{
					Buffer buff = Buff;
					return (null != buff) ? buff.GetColumnLength(Idx) : m_Length;
				}
			}

			public string Name
			{
				get
				{
					Buffer buff = Buff;
					return (null != buff) ? buff.GetColumnName(Idx) : m_Name;
				}
			}

			public string Format
			{
				get
				{
					Buffer buff = Buff;
					return (null != buff) ? buff.GetColumnFormat(Idx) : m_Format;
				}
			}

			public string Description
			{
				get
				{
					Buffer buff = Buff;
					return (null != buff) ? buff.GetColumnDescription(Idx) : m_Description;
				}
			}
		}

		/// <summary>
		/// One cell of an attribute record, bound to a buffer position or holding its own string;
		/// Col points at the describing Column.
		/// </summary>
		public class Value
		{
			private readonly Buffer Buff;
			private readonly uint RowIdx;
			private readonly uint ColIdx;
			private readonly Column Col;
			private string Val;
			private bool WasEdited;
			/// <summary>
			/// Set by every assignment to Data; it is internal so other code in the assembly can
			/// read or clear it, while WasEdited is never reset here.
			/// </summary>
			internal bool IsDirty;

			/// <summary>
			/// Detached form: both indexes are uint.MaxValue and are not used, because Buff is
			/// null.
			/// </summary>
			internal Value(Column col, string value)
			{
				Buff = null;
				RowIdx = uint.MaxValue;
				ColIdx = uint.MaxValue;
				Col = col;
				Val = value;
				IsDirty = false;
				WasEdited = false;
			}

			internal Value(Column col, Buffer buff, uint rowIdx, uint colIdx)
			{
				Buff = buff;
				RowIdx = rowIdx;
				ColIdx = colIdx;
				Col = col;
				Val = null;
				IsDirty = false;
				WasEdited = false;
			}

			public Column Column
			{
				get
				{
					return Col;
				}
			}

			public string Data
			{
				get
				{
					Buffer buff = Buff;
					// Three cases: with no buffer it returns Val; with a buffer and no edit it
					// reads the native cell on each call; with a buffer after an edit it returns
					// Val. For example, setting Data to null on a bound value makes later reads
					// return null instead of the buffer contents.
					return (null != buff) ? (!WasEdited ? buff.GetColumnValue(RowIdx, ColIdx) : Val) : Val;
				}
				set
				{
					// Any assignment marks the value dirty, even one that repeats the current
					// text.
					Val = value;
					IsDirty = true;
					WasEdited = true;
				}
			}
	    }

		/// <summary>
		/// One attribute record: row-level ids and times, plus the parallel arrays Cols and Vals,
		/// where Cols[i] describes Vals[i] as the name indexer assumes.
		/// </summary>
		public class Properties
		{
			private readonly Buffer Buff;
			private readonly uint Idx;
			private readonly Datasource Ds;
			private readonly Column[] Cols;
			private readonly Value[] Vals;
			/// <summary>
			/// Maps a column name to its position; it starts empty and is filled by the string
			/// indexer as names are looked up.
			/// </summary>
			private readonly Dictionary<string, int> ColNameToIdx;
			/// <summary>
			/// Holds a boxed int or null; null with no buffer makes AttributeId throw.
			/// </summary>
			internal System.ValueType m_attributeId;
			internal ProjectId m_project;
			internal DocumentId m_document;

			/// <summary>
			/// Detached record for one document; columns must not be null because its Length sizes
			/// the name cache.
			/// </summary>
			internal Properties(Datasource ds, ProjectId project, DocumentId document, Column[] columns, Value[] values)
			{
				Buff = null;
				Idx = 0;
				
				if (null == ds)
				{
					throw new ArgumentException();
				}
				Ds = ds;

				Cols = columns;
				Vals = values;

				ColNameToIdx = new Dictionary<string, int>(columns.Length);

				m_attributeId = null;

				m_project = project;
				m_document = document;
			}
			
			/// <summary>
			/// Bound record: project, document and attribute id are read from row idx of the
			/// buffer, so the stored fields are set to null.
			/// </summary>
			internal Properties(Datasource ds, Buffer buffer, uint idx, Column[] columns, Value[] values)
			{
				if (null == buffer)
				{
					throw new ArgumentException();
				}
				Buff = buffer;
				Idx = idx;

				if (null == ds)
				{
					throw new ArgumentException();
				}
				Ds = ds;

				Cols = columns;
				Vals = values;

				ColNameToIdx = new Dictionary<string, int>(columns.Length);

				m_attributeId = null;

				m_project = null;
				m_document = null;
			}

			public ProjectId Project
			{
				get
				{
					Buffer buff = Buff;
					// The buffer holds a local project id, which the datasource's project list
					// turns into a ProjectId.
					return (null != buff) ? Ds.Projects.MakeFromLocalId(buff.GetProjectId(Idx)) : m_project;
				}
			}

			public DocumentId Document
			{
				get
				{
					Buffer buff = Buff;
					// A document id of zero from the buffer yields null. Otherwise the local
					// project and document ids are packed into a DocItem and turned into a
					// GUID-based DocumentId by DocumentId.GuidsFromIds.
					if (null != buff)
					{
					int projectId = buff.GetDocumentId(Idx);
					
					if (0 == projectId)
					{
						return null;
					}

					// DocItem is a struct, so the new one-element array already holds a default
					// item whose fields can be set in place.
					DocItem[] docIent = new DocItem[1];
					docIent[0].ProjectId = Buff.GetProjectId(Idx);
					docIent[0].DocumentId = projectId;
					return new DocumentId(DocumentId.GuidsFromIds(Ds, docIent)[0]);
					}
					return m_document;
				}
			}

			public int AttributeId
			{
				get
				{
					Buffer buff = Buff;
					// Throws only for a detached record whose m_attributeId was never set.
					if (null == buff && null == m_attributeId)
					{
						throw new System.InvalidOperationException();
					}
					// The unboxing cast needs m_attributeId to hold a boxed int exactly; any other
					// boxed type throws InvalidCastException.
					return (null != buff) ? buff.GetAttributeId(Idx) : (int)m_attributeId;
				}
			}

			public int CreatorId
			{
				get
				{
					// Creator, updater and the two times are read only through Buff; there is no
					// stored fallback for detached records.
					return Buff.GetCreatorId(Idx);
				}
			}

			public int UpdaterId
			{
				get
				{
					return Buff.GetUpdaterId(Idx);
				}
			}

			public DateTime CreateTime
			{
				get
				{
					// DateTime.Parse uses the current culture, and text it cannot parse throws
					// FormatException.
					return DateTime.Parse(Buff.GetCreateTime(Idx));
				}
			}

			public DateTime UpdateTime
			{
				get
				{
					return DateTime.Parse(Buff.GetUpdateTime(Idx));
				}
			}

			/// <summary>
			/// Returns the internal array itself, so changes a caller makes to its elements show up
			/// in this record.
			/// </summary>
			public Column[] Columns
			{
				get
				{
					return Cols;
				}
			}

			public Value[] Values
			{
				get
				{
					return Vals;
				}
			}

			/// <summary>
			/// A cached name goes straight to its Vals entry. Otherwise Cols is scanned in order
			/// with a case-sensitive ordinal comparison, and the first match is cached and
			/// returned. Misses are not cached, so an unknown name rescans and throws
			/// IndexOutOfRangeException each time. For example, with columns "a" and "b", this["b"]
			/// scans to index 1, caches ("b", 1) and returns Vals[1].Data.
			/// </summary>
			public object this[string col]
			{
				get
				{
					int colIdx=0;

					if (ColNameToIdx.TryGetValue(col, out colIdx))
					{
						return Vals[colIdx].Data;
					}
					
					colIdx = 0;
					foreach (Column c in Cols)
					{
						if (c.Name == col)
						{
							// Add cannot hit a duplicate key here, because this line is reached
							// only after the cache lookup for col failed.
							ColNameToIdx.Add(col, colIdx);
							return Vals[colIdx].Data;
						}
						
						++colIdx;
					}
					
					throw new IndexOutOfRangeException();
				}
			}
			
			/// <summary>
			/// Reads by position; an out-of-range col throws from the array access.
			/// </summary>
			public object this[int col]
			{
				get
				{
					return Vals[col].Data;
				}
			}
	    }


		public partial class Attribute
		{
			/// <summary>
			/// Create leaves out the link-table column with exactly this name.
			/// </summary>
			private static string AttrNoColName = "a_attrno";
			/// <summary>
			/// False for records made by Create.
			/// </summary>
			private bool Exists;
			private readonly Datasource ds;
			private Properties Props;
			private readonly int tableId;

			/// <summary>
			/// Bit flags that can be combined with |; the two-argument Select passes Default.
			/// </summary>
			[Flags]
			public enum SelectFlags
			{
				Default = 0,
				Creator = 1,
				CreateTime = 2,
				Updater = 4,
				UpdateTime = 8
			};

			/// <summary>
			/// Private, so instances come from Create or Select; a null datasource or null
			/// properties throws ArgumentException.
			/// </summary>
			private Attribute(Datasource datasource, int tableId, Properties prop, bool exists)
			{
				if (null == datasource)
				{
					throw new ArgumentException();
				}
				ds = datasource;
				this.tableId = tableId;

				if (null == prop)
				{
					throw new ArgumentException();
				}
				Props = prop;

				Exists = exists;
			}

			/// <summary>
			/// Builds an in-memory attribute for doc on table tableId while the datasource is
			/// switched to active. The table's columns become detached Column objects, each paired
			/// with a Value whose Data is null, and the document's local project id supplies the
			/// record's project; Exists is false. For example, a table with columns a_attrno, name
			/// and size gives two columns, name and size.
			/// </summary>
			public static Attribute Create(Datasource datasource, DocumentId doc, int tableId)
			{
				// The switch object is disposed when the block exits, including when an exception
				// is thrown.
				using (new ActiveDatasourceSwitch(datasource.Handle))
				{
					ProjectWise.LinkTableCol.Properties[] cols = datasource.LinkTables.Select(tableId);

					int n = cols.Length;
					List<Column> columns = new List<Column>(n);
					List<Value> values = new List<Value>(n);

					for (int i = 0; i < n; ++i)
					{
						LinkTableCol.Properties p = cols[i];

						if (AttrNoColName == p.Name)
						{
							continue;
						}

						Column column = new Column(p.TableId,
							p.Id,
							(SQLDataType)p.Type,
							(NativeSQLDataType)p.SqlType,
							p.Length,
							p.Name,
							p.Format,
							p.Desc);
						columns.Add(column);
						values.Add(new Value(column, null));
					}

					
					// Everything up to the return runs inside the datasource switch.
					DocItem item = doc.GetMutableId(datasource);
					Properties p1 = new Properties(datasource, datasource.Projects.MakeFromLocalId(item.ProjectId), doc, columns.ToArray(), values.ToArray());
					return new Attribute(datasource, tableId, p1, false);

				}
			}

			public static Attribute Select(Datasource datasource, DocumentId doc, int tableId)
			{
				return Select(datasource, doc, tableId, SelectFlags.Default);
			}

			public Properties Properties
			{
				get
				{
					return Props;
				}
			}
		}

		
	}
	
	public partial class Moniker : ICloneable
	{
		/// <summary>
		/// CreateFlags ORs these with ResourceType into one native flag word; their values start at
		/// 8, so they do not overlap ResourceType's 1, 2 and 4 bits.
		/// </summary>
		[Flags]
		public enum ConversionFlags
		{
			Default = 0,
			DontValidate = 8,
			Visual = 16,
			UseExistingLogin = 32,
			HandleElementSelection = 64,
			HandleDocumentBookmarks = 128,
			SkipLocalPath = 256,
			SkipDatasource = 512
		};

		/// <summary>
		/// Document is 3 and FullDocument is 7.
		/// </summary>
		public enum ResourceType
		{
			UserSetting = 0,
			Location = 1,
			Name = 2,
			Description = 4,
			Document = Location | Name,
			FullDocument = Location | Name | Description,
			URL_TO_WINDOWS = 0x1000,
			WIPASiteReadOnly = 0x2000
		};

		private unsafe void* Handle
		{
			get
			{
				return _Handle;
			}
			set
			{
				_Handle = value;
			}
		}

		private unsafe void* _Handle;

		/// <summary>
		/// Destroys the native moniker when the handle is non-null; it is reached from
		/// Dispose(false), which the finalizer calls.
		/// </summary>
		private unsafe void DestroyHandle()
		{
			void* handle;

			handle = _Handle;
			if ((void*)0 != handle)
			{
				Module1.aaApi_DestroyMoniker(handle);
			}
		}
		
		/// <summary>
		/// Asks the native layer for the datasource's moniker and throws PwException when it
		/// returns null.
		/// </summary>
		public unsafe Moniker(Datasource ds)
		{
			void* handle;

			handle = Module1.aaApi_GetDatasourceMonikerByHandle(ds.Handle.ToPointer());
			{
				if ((void*)0 != handle)
					_Handle = handle;
				else
					throw new PwException();
			}
		}
		
		/// <summary>
		/// Converts through the batch CreateFrom with a one-element array, then takes over the
		/// result's handle through Assign.
		/// </summary>
		public Moniker
		(
		Datasource ds,
		DocumentId document
		)
		{
			DocumentId[] docs = new DocumentId[1];
			docs[0] = document;
			Moniker[] results = CreateFrom(ds, docs);

			Assign(results[0]);
		}

		public Moniker
		(
		Datasource ds,
		ProjectId project
		)
		{
			ProjectId[] projects = new ProjectId[1];
			projects[0] = project;
			Moniker[] results = CreateFrom(ds, projects);

			Assign(results[0]);
		}
		
		public Moniker
		(
		string moniker,
		Moniker.ResourceType resType,
		Moniker.ConversionFlags conversionOptions
		)
		{
			string[] monikers = new string[1];
			monikers[0] = moniker;
			Moniker[] results = CreateFrom(monikers, resType, conversionOptions);

			Assign(results[0]);
		}

		/// <summary>
		/// Takes ownership of an existing native handle; a null handle throws ArgumentException.
		/// </summary>
		public unsafe Moniker(void* handle)
		{
			_Handle = (void*)0;
			_Handle = handle;
			if ((void*)0 == handle)
			{
				throw new System.ArgumentException();
			}
		}

		/// <summary>
		/// Creates an empty native moniker; a null result throws PwException.
		/// </summary>
		public unsafe Moniker()
		{
			void* handle;

			_Handle = (void*)0;
			handle = Module1.aaApi_CreateMoniker();
			_Handle = handle;
			if ((void*)0 == handle)
			{
				throw new PwException();
			}
		}

		
		/// <summary>
		/// Moves the handle: zeroing tempMoniker's handle makes its DestroyHandle skip it, so only
		/// this instance destroys it.
		/// </summary>
		private unsafe void Assign(Moniker tempMoniker)
		{
			void* handle;
			handle = tempMoniker._Handle;
			tempMoniker._Handle = (void*)0;
			_Handle = handle;
		}

		/// <summary>
		/// For example, ResourceType.Document (3) with ConversionFlags.Visual (16) gives 19.
		/// </summary>
		private static uint CreateFlags
		(
		Moniker.ResourceType resType,
		Moniker.ConversionFlags conversionOptions
		)
		{
			return ((uint)resType) | ((uint)conversionOptions);
		}

		/// <summary>
		/// Copies the native moniker; if wrapping the copy throws, the copy is destroyed before the
		/// exception is rethrown.
		/// </summary>
		public virtual unsafe object Clone()
		{
			void* handle;
			handle = Module1.aaApi_CopyMoniker(_Handle);
			
			if ((void*)0 == handle)
			{
				throw new PwException();
			}
			
			try
			{
				return new Moniker(handle);
			}
			catch (Exception)
			{
				Module1.aaApi_DestroyMoniker(handle);
				throw;
			}
		}

		public unsafe void Clear()
		{
			// A return of 0 from the native clear is treated as failure.
			if (Module1.aaApi_ClearMoniker(_Handle) == 0)
			{
				throw new PwException();
			}
		}

		public static Moniker[] CreateFrom
		(
		string[] monikers
		)
		{
			return CreateFrom(
				monikers,
				ResourceType.UserSetting,
				ConversionFlags.Default);
		}

		public static Moniker[] CreateFrom
		(
		string[] monikers,
		Moniker.ConversionFlags conversionOptions
		)
		{
			return CreateFrom(
				monikers,
				ResourceType.UserSetting,
				conversionOptions);
		}
		
		public static Moniker[] CreateFrom
		(
		string[] monikers,
		Moniker.ResourceType resType
		)
		{
			return CreateFrom(
				monikers,
				resType,
				ConversionFlags.Default);
		}

		public string ToString
		(
		Moniker.ConversionFlags conversionOptions
		)
		{
			return ToString(Moniker.ResourceType.UserSetting, conversionOptions);
		}

		public string ToString
		(
		Moniker.ResourceType resType
		)
		{
			return ToString(resType, ConversionFlags.Default);
		}

		/// <summary>
		/// Runs the batch ToStrings on a one-element array and returns its only string.
		/// </summary>
		public string ToString
		(
		Moniker.ResourceType resType,
		Moniker.ConversionFlags conversionOptions
		)
		{
			Moniker[] monikers = new Moniker[1];
			monikers[0] = this;
			string[] strings = ToStrings(monikers, resType, conversionOptions);
			return strings[0];
		}

		public override string ToString()
		{
			return ToString(Moniker.ResourceType.UserSetting, Moniker.ConversionFlags.Default);
		}

		public static string[] ToStrings
		(
		Moniker[] monikers
		)
		{
			return ToStrings(
				monikers,
				ResourceType.UserSetting,
				ConversionFlags.Default);
		}

		public static string[] ToStrings
		(
		Moniker[] monikers,
		Moniker.ConversionFlags conversionOptions
		)
		{
			return ToStrings(
				monikers,
				ResourceType.UserSetting,
				conversionOptions);
		}
		
		public static string[] ToStrings
		(
		Moniker[] monikers,
		Moniker.ResourceType resType
		)
		{
			return ToStrings(
				monikers,
				resType,
				ConversionFlags.Default);
		}

		/// <summary>
		/// The native vector is read as its first two words, a begin pointer and an end pointer,
		/// and their difference gives the count. Counts above int.MaxValue are rejected. Each
		/// handle is then wrapped in a Moniker that takes ownership; for example, pointers three
		/// elements apart give an array of three.
		/// </summary>
		private static unsafe Moniker[] HandlesToObjects
		(
		NativeStd.cv* monikerHandles
		)
		{
			void** first = ((void***)monikerHandles)[0];
			void** last = ((void***)monikerHandles)[1];
			uint size = (uint)(last - first);
			if (size > 2147483647)
				throw new ArgumentException("monikerHandles.size");
			Moniker[] objs = new Moniker[(int)size];
			for (int i = 0; i < objs.Length; ++i)
				objs[i] = new Moniker(first[i]);

			return objs;
		}

		public unsafe ProjectId Project
		{
			get
			{
				_GUID* vPtr;

				// A null GUID pointer throws PwException; otherwise the GUID is read through
				// GuidAt.
				vPtr = Module1.aaApi_GetProjectGuidFromMoniker(_Handle);
				if ((void*)0 == vPtr)
				{
					throw new PwException();
				}
				return new ProjectId(Module1.GuidAt(vPtr));
			}
		}

		public unsafe DocumentId Document
		{
			get
			{
				_GUID* vPtr;

				vPtr = Module1.aaApi_GetDocumentGuidFromMoniker(_Handle);
				if ((void*)0 == vPtr)
				{
					throw new PwException();
				}
				return new DocumentId(Module1.GuidAt(vPtr));
			}
		}

		/// <summary>
		/// Each read wraps the native datasource handle in a new Datasource object.
		/// </summary>
		public unsafe Datasource Datasource
		{
			get
			{
				void* vPtr;

				vPtr = Module1.aaApi_GetDatasourceHandleFromMoniker(_Handle);
				if ((void*)0 == vPtr)
				{
					throw new PwException();
				}
				return new Datasource(vPtr);
			}
		}

		~Moniker()
		{
			Dispose(false);
		}

		/// <summary>
		/// Only the finalizer path, with disposing false, destroys the handle.
		/// </summary>
		[System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
		protected virtual void Dispose(bool disposing)
		{
			if (!disposing)
			{
				DestroyHandle();
			}
		}
	}
}
