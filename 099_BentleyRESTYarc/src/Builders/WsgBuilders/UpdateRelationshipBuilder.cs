/*
 * Builds the JSON body of a POST that edits the relationships of one existing instance, the one
 * whose id goes to the constructor. The fluent add methods append entries to an ordered list, each
 * with a nesting depth and a kind: new instance, existing instance, targeted existing link, or
 * deleted link. GenerateRequestBody writes the root instance with empty properties and changeState
 * "existing". WriteRelationships then turns the flat list into nested relationshipInstances arrays
 * by comparing each entry's depth with the previous one. Relationship class and direction come
 * from the type registry, looked up by parent type and related type.
 */
using Bentley.REST.Yarc.Contracts;
using Bentley.REST.Yarc.Helpers;
using Bentley.REST.Yarc.Interfaces;
using Bentley.REST.Yarc.Interfaces.Builders;
using Bentley.REST.Yarc.Interfaces.Contracts;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;

namespace Bentley.REST.Yarc.Builders.WsgBuilders
{
	internal class UpdateRelationshipBuilder<TRepoEntity> : WsgRequestBuilder<TRepoEntity>, IUpdateRelationshipBuilder<TRepoEntity>
		where TRepoEntity : IWsgRepositoryEntity, new()
	{
		private readonly List<IRelationship> m_relationshipList = new List<IRelationship>();

		private readonly string m_repoEntityId;

		private readonly IWsgContractWriter _contractWriter;

		public override HttpMethod RequestMethod { get; } = HttpMethod.Post;

		public UpdateRelationshipBuilder(WsgRepositoryContext context, WsgUrlTargetter chainTargetter, string id) : base(context, chainTargetter)
		{
			// Becomes the instanceId of the root instance object that all relationship entries
			// hang from.
			m_repoEntityId = id;
			// Runs before any add method can be called, and each add method also registers a
			// related class name with this same converter.
			Converter.ExpectChangeset();
			_contractWriter = new WsgContractWriter();
		}

		#region Context
		public System.Collections.Generic.Dictionary<string, string> RequestOptions { get; set; }


		public override string GenerateRequestBody()
		{
			StringBuilder requestBodyBuilder = new StringBuilder();

			// Text goes straight into requestBodyBuilder, which is read only after the using block
			// has closed the writer.
			using (JsonWriter writer = new JsonTextWriter(new StringWriter(requestBodyBuilder)))
			{
				writer.Formatting = Formatting.Indented;

				writer.WriteStartObject();

				writer.WritePropertyName("instance");

				writer.WriteStartObject();

				writer.WritePropertyName("instanceId");
				writer.WriteValue(m_repoEntityId);

				writer.WritePropertyName("schemaName");
				writer.WriteValue(Registry.GetEntitySchemaName(RepoEntityType));

				writer.WritePropertyName("className");
				writer.WriteValue(Registry.GetEntityName(RepoEntityType));

				// The root's properties are always written as an empty object, so the body carries
				// only relationship edits for it.
				writer.WritePropertyName("properties");

				writer.WriteStartObject();

				writer.WriteEndObject();

				// The relationshipInstances array sits inside the instance object, between
				// properties and changeState.
				WriteRelationships(writer);

				writer.WritePropertyName("changeState");
				writer.WriteValue("existing");

				writer.WriteEndObject();

				// Options are written only when set; the instance object has already closed, so
				// they sit at the top level beside "instance".
				if (RequestOptions != null)
				{
					_contractWriter.WriteRequestOptions(writer, RequestOptions);
				}

				writer.WriteEndObject();
			}

			return requestBodyBuilder.ToString();
		}

		private void WriteRelationships(JsonWriter writer)
		{
			// Entries are written in insertion order, and each one leaves its relationship object
			// and its relatedInstance object open so that a deeper entry can nest inside. Example
			// with depths 0, 1, 1, 0: entry 0 opens at the top. Entry 1 opens a nested
			// relationshipInstances array inside entry 0's relatedInstance. Entry 2 closes entry 1
			// and sits beside it. Entry 3 closes entry 2, the nested array and entry 0, then opens
			// at the top. The code after the loop ends entry 3 and the outer array.
			writer.WritePropertyName("relationshipInstances");
			writer.WriteStartArray();

			// The top of this stack is the parent type used for the relationship lookup; it starts
			// with the root entity type and gains one type per level descended.
			Stack<Type> relatedPropertyParent = new Stack<Type>();
			relatedPropertyParent.Push(typeof(TRepoEntity));
			// Holds the depth of the entry written last; each entry may be at most one level
			// deeper than the one before, and a bigger jump falls through to the throw.
			int currentExpectedDepth = 0;

			for (int i = 0; i < m_relationshipList.Count; i++)
			{
				IRelationship currentRelated = m_relationshipList.ElementAt(i);

				if (currentExpectedDepth + 1 == currentRelated.NestDepth)
				{
					// The previous entry becomes the parent; its relatedInstance is still open, so
					// the new array lands inside it.
					relatedPropertyParent.Push(m_relationshipList.ElementAt(i - 1).RelatedInstanceType);

					writer.WritePropertyName("relationshipInstances");
					writer.WriteStartArray();
				}
				else if (currentExpectedDepth > currentRelated.NestDepth)
				{
					// Closes the previous entry's relatedInstance and relationship objects.
					writer.WriteEndObject();
					writer.WriteEndObject();
					
					// Each level climbed closes the nested array plus the parent's relatedInstance
					// and relationship objects, and drops that parent from the stack; going from
					// depth 2 back to 0 runs this twice.
					for (int j = 0; j < (currentExpectedDepth - currentRelated.NestDepth); j++)
					{
						writer.WriteEndArray();
						writer.WriteEndObject();
						writer.WriteEndObject();

						relatedPropertyParent.Pop();
					}
				}
				else if (currentExpectedDepth == currentRelated.NestDepth)
				{
					// At the same depth the previous sibling's two objects are closed, except
					// before the very first entry, which has nothing open yet.
					if (i > 0)
					{
						writer.WriteEndObject();
						writer.WriteEndObject();
					}
				}
				else
				{
					//Shouldn't hit this
					throw new Exception();
				}

				// Relationship class and direction come from the registry, matched between the
				// current parent type and this entry's related type.
				Attributes.Wsg.WsgRelationshipAttribute relationshipInfo = Registry.GetMatchingRelationship(relatedPropertyParent.Peek(), currentRelated.RelatedInstanceType);

				writer.WriteStartObject();


				// This schemaName is the root entity's schema at every depth, not the parent's.
				writer.WritePropertyName("schemaName");
				writer.WriteValue(Registry.GetEntitySchemaName(RepoEntityType));


				writer.WritePropertyName("className");
				writer.WriteValue(relationshipInfo.RelationshipClass);

				writer.WritePropertyName("direction");
				writer.WriteValue(relationshipInfo.RelationshipDirection == Attributes.Wsg.WsgRelationshipAttribute.Direction.Forward ? "forward" : "backward");

				writer.WritePropertyName("properties");
				writer.WriteStartObject();
				writer.WriteEndObject();

				// Deleted entries write "deleted", targeted-only existing entries write
				// "existing", and new entries and non-targeted existing ones write "new".
				writer.WritePropertyName("changeState");
				if (currentRelated is IDeletedRelationship)
				{
					writer.WriteValue("deleted");
				}
				else if (currentRelated is IExistingRelationship && ((IExistingRelationship)currentRelated).TargettedOnly)
				{
					writer.WriteValue("existing");
				}
				else
				{
					writer.WriteValue("new");
				}

				writer.WritePropertyName("relatedInstance");
				writer.WriteStartObject();

				// Only existing and deleted entries carry an instanceId; a new instance is sent
				// without one.
				if (currentRelated is IExistingRelationship)
				{
					writer.WritePropertyName("instanceId");
					writer.WriteValue((currentRelated as IExistingRelationship).RelatedInstanceId);
				}
				else if (currentRelated is IDeletedRelationship)
				{
					writer.WritePropertyName("instanceId");
					writer.WriteValue((currentRelated as IDeletedRelationship).RelatedInstanceId);
				}

				writer.WritePropertyName("schemaName");
				writer.WriteValue(Registry.GetEntitySchemaName(currentRelated.RelatedInstanceType));

				writer.WritePropertyName("className");
				writer.WriteValue(Registry.GetEntityName(currentRelated.RelatedInstanceType));

				// New instances have their held object's properties serialized by the JSON helper;
				// every other kind gets an empty properties object.
				if (currentRelated is INewRelationship)
				{
					JsonHelper.SerializeProperties(writer, currentRelated.RelatedInstanceType, ((INewRelationship)currentRelated).RelatedInstance, Registry);
				}
				else
				{
					writer.WritePropertyName("properties");
					writer.WriteStartObject();
					writer.WriteEndObject();
				}

				writer.WritePropertyName("changeState");
				// The related instance is "new" only for new entries; targeted, linked and deleted
				// entries all point at an existing instance.
				writer.WriteValue(currentRelated is INewRelationship ? "new" : "existing");

				// Both objects opened for this entry stay open; the next iteration or the code
				// after the loop closes them.
				currentExpectedDepth = currentRelated.NestDepth;
			}

			// Unwinds the levels still open: each pass closes one entry's two objects and the
			// array holding that entry. Example ending at depth 2 after depths 0, 1, 2: two passes
			// close entries 2 and 1 with their arrays, leaving entry 0 for the block below.
			if (currentExpectedDepth != 0)
			{
				for (int i = 0; i < currentExpectedDepth; i++)
				{
					writer.WriteEndObject();
					writer.WriteEndObject();

					writer.WriteEndArray();
				}
			}

			// Closes the last depth-0 entry; with no entries nothing was opened, so only the empty
			// outer array is written.
			if (m_relationshipList.Count > 0)
			{
				writer.WriteEndObject();
				writer.WriteEndObject();
			}
			writer.WriteEndArray();
		}
		#endregion

		#region Builders
		public IUpdateRelationshipBuilder<TRepoEntity> TargetExistingRelationship<TRelatedEntity>(string relatedEntityId, int nestingOrder = 0) where TRelatedEntity : IWsgRepositoryEntity, new()
		{
			// Registers the related class with the converter, then queues an entry marked
			// TargettedOnly. It is written as an existing relationship to an existing instance, so
			// deeper entries added after it nest under that link.
			Converter.AddRelatedNestedInstanceClassName<TRelatedEntity>();
			m_relationshipList.Add(new ExistingRelationship() { RelatedInstanceId = relatedEntityId, RelatedInstanceType = typeof(TRelatedEntity), NestDepth = nestingOrder, TargettedOnly = true });

			return this;
		}

		public IUpdateRelationshipBuilder<TRepoEntity> AddRelationshipToNew<TRelatedEntity>(TRelatedEntity related, int nestingOrder) where TRelatedEntity : IWsgRepositoryEntity, new()
		{
			// A null entity is ignored: nothing is registered or queued, and the builder comes
			// back unchanged.
			if (related == null)
			{
				return this;
			}

			Converter.AddRelatedNestedInstanceClassName<TRelatedEntity>();
			m_relationshipList.Add(new NewRelationship() { RelatedInstance = related, RelatedInstanceType = typeof(TRelatedEntity), NestDepth = nestingOrder });

			return this;
		}

		public IUpdateRelationshipBuilder<TRepoEntity> AddRelationshipsToNew<TRelatedEntity>(IEnumerable<TRelatedEntity> related, int nestingOrder) where TRelatedEntity : IWsgRepositoryEntity, new()
		{
			if (related == null)
			{
				return this;
			}

			// The class name is registered once per call, even for an empty sequence, and every
			// item gets the same depth.
			Converter.AddRelatedNestedInstanceClassName<TRelatedEntity>();
			foreach (TRelatedEntity currentRelated in related)
			{
				m_relationshipList.Add(new NewRelationship() { RelatedInstance = currentRelated, RelatedInstanceType = typeof(TRelatedEntity), NestDepth = nestingOrder });
			}

			return this;
		}

		public IUpdateRelationshipBuilder<TRepoEntity> AddRelationshipToExisting<TRelatedEntity>(string relatedEntityId, int nestingOrder) where TRelatedEntity : IWsgRepositoryEntity, new()
		{
			Converter.AddRelatedNestedInstanceClassName<TRelatedEntity>();
			// TargettedOnly is false here, so this writes a "new" relationship to an existing
			// instance.
			m_relationshipList.Add(new ExistingRelationship() { RelatedInstanceId = relatedEntityId, RelatedInstanceType = typeof(TRelatedEntity), NestDepth = nestingOrder, TargettedOnly = false });

			return this;
		}

		public IUpdateRelationshipBuilder<TRepoEntity> AddRelationshipsToExisting<TRelatedEntity>(IEnumerable<string> relatedEntityIds, int nestingOrder) where TRelatedEntity : IWsgRepositoryEntity, new()
		{
			// A null id sequence is ignored in the same way as a null entity.
			if (relatedEntityIds == null)
			{
				return this;
			}

			Converter.AddRelatedNestedInstanceClassName<TRelatedEntity>();
			foreach (string currentRelated in relatedEntityIds)
			{
				m_relationshipList.Add(new ExistingRelationship() { RelatedInstanceId = currentRelated, RelatedInstanceType = typeof(TRelatedEntity), NestDepth = nestingOrder, TargettedOnly = false });
			}

			return this;
		}

		public IUpdateRelationshipBuilder<TRepoEntity> DeleteRelationshipToExisting<TRelatedEntity>(string relatedEntityId, int nestingOrder = 0) where TRelatedEntity : IWsgRepositoryEntity, new()
		{
			Converter.AddRelatedNestedInstanceClassName<TRelatedEntity>();
			// Written as a "deleted" relationship whose related instance is "existing" with this
			// id.
			m_relationshipList.Add(new DeletedRelationship() { RelatedInstanceId = relatedEntityId, RelatedInstanceType = typeof(TRelatedEntity), NestDepth = nestingOrder });

			return this;
		}

		public IUpdateRelationshipBuilder<TRepoEntity> DeleteRelationshipsToExisting<TRelatedEntity>(IEnumerable<string> relatedEntityIds, int nestingOrder = 0) where TRelatedEntity : IWsgRepositoryEntity, new()
		{
			if (relatedEntityIds == null)
			{
				return this;
			}

			Converter.AddRelatedNestedInstanceClassName<TRelatedEntity>();
			foreach (string currentRelated in relatedEntityIds)
			{
				m_relationshipList.Add(new DeletedRelationship() { RelatedInstanceId = currentRelated, RelatedInstanceType = typeof(TRelatedEntity), NestDepth = nestingOrder });
			}

			return this;
		}
		#endregion

		#region Item Classes
		private interface IRelationship
		{
			Type RelatedInstanceType { get; set; }
			/// <summary>
			/// Zero is top level; the writer compares this with the previous entry's depth to open
			/// or close nested arrays.
			/// </summary>
			int NestDepth { get; set; }
		}

		private interface INewRelationship : IRelationship
		{
			/// <summary>
			/// Held untyped and passed to the JSON helper together with RelatedInstanceType.
			/// </summary>
			object RelatedInstance { get; set; }
		}

		private interface IExistingRelationship : IRelationship
		{
			string RelatedInstanceId { get; set; }
			/// <summary>
			/// True makes the relationship's changeState "existing" rather than "new".
			/// </summary>
			bool TargettedOnly { get; set; }
		}

		private interface IDeletedRelationship : IRelationship
		{
			string RelatedInstanceId { get; set; }
		}

		private class NewRelationship : INewRelationship
		{
			public object RelatedInstance { get; set; }
			public Type RelatedInstanceType { get; set; }
			public int NestDepth { get; set; }
		}

		private class ExistingRelationship : IExistingRelationship
		{
			public Type RelatedInstanceType { get; set; }
			public int NestDepth { get; set; }
			public string RelatedInstanceId { get; set; }
			public bool TargettedOnly { get; set; }
		}

		private class DeletedRelationship : IDeletedRelationship
		{
			public Type RelatedInstanceType { get; set; }
			public int NestDepth { get; set; }
			public string RelatedInstanceId { get; set; }
		}
		#endregion
	}
}
