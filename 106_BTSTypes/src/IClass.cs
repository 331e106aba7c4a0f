/*
 * Declares repository-scoped data access contracts for BtsEntity types: IClass<T> with listing,
 * single reads, updates and deletes, plus three interfaces that each carry a subset of those
 * members. Every operation has two forms. The direct form returns entities or nothing and accepts
 * an optional authentication token. The Request form returns a request message object and takes no
 * token. Filters, ordering and property selection are passed as LINQ expression trees rather than
 * compiled delegates, so an implementation can inspect them. The interfaces do not inherit from
 * one another, so a type must name each one it implements.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
	/// <summary>
	/// Full contract for one entity type. Every member takes a repository id first, and T must
	/// derive from BtsEntity, as ProjectSchedulingSettings and ProjectShareStorageSettings do.
	/// </summary>
	public interface IClass<T> where T : BtsEntity
	{
		#region GetAll

		/// <summary>
		/// A lambda returning bool, such as x =&gt; x.Flag, binds here rather than to the property
		/// selection overload, because a bool to bool conversion is better than bool to object.
		/// skipCount and topCount are uint, so negative values cannot be passed, and both default
		/// to 0.
		/// </summary>
		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, bool>> predicate,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		/// <summary>
		/// This is the only overload whose arguments after repositoryId are all optional, so
		/// GetAll(repo) resolves here with a null ordering. An ordering is written over the whole
		/// sequence, for example q =&gt; q.OrderBy(keySelector). A bare null as the second argument
		/// matches this overload and the two above equally, so it is ambiguous and must be cast.
		/// </summary>
		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression = null,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		/// <summary>
		/// Selects properties with an anonymous object, in the same shape as x =&gt; new {
		/// x.Settings } in ProjectShareStorageSettingsClass.Create. An anonymous type converts only
		/// to object, so such a lambda cannot bind to the predicate overloads.
		/// </summary>
		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		/// <summary>
		/// Selection comes before the filter. Swapping the two lambdas fails to compile when the
		/// selection builds an anonymous object, since that cannot convert to bool.
		/// </summary>
		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression, 
			Expression<Func<T, bool>> predicate,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression, 
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, bool>> predicate,
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		/// <summary>
		/// Takes selection, filter and ordering together. The six overloads above each take a
		/// subset of these three in the same relative order.
		/// </summary>
		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			Expression<Func<T, bool>> predicate,
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		#endregion GetAll

		#region GetAllRequest

		/// <summary>
		/// Request forms of the listing calls take no authentication token and return an
		/// IGetAllRequestMessage&lt;T&gt;. Unlike GetAll, none accepts an ordering alone or the
		/// repository id alone, so each needs a selection or a filter.
		/// </summary>
		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId, 
			Expression<Func<T, object>> propertyAccessExpression,
			uint skipCount = 0,
			uint topCount = 0);

		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId, 
			Expression<Func<T, object>> propertyAccessExpression, 
			Expression<Func<T, bool>> predicate,
			uint skipCount = 0,
			uint topCount = 0);

		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId, 
			Expression<Func<T, object>> propertyAccessExpression, 
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0);

		/// <summary>
		/// Carries selection, filter and ordering in the same order as the widest GetAll overload.
		/// </summary>
		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId, 
			Expression<Func<T, object>> propertyAccessExpression, 
			Expression<Func<T, bool>> predicate, 
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0);

		/// <summary>
		/// Filter-only request. As with GetAll, a bool-returning lambda binds here instead of to
		/// the selection overload.
		/// </summary>
		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId, 
			Expression<Func<T, bool>> predicate,
			uint skipCount = 0,
			uint topCount = 0);

		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId, 
			Expression<Func<T, bool>> predicate, 
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0);

		#endregion GetAllRequest

		#region Get

		/// <summary>
		/// Reads one entity by Guid. Every Get overload returns a single T rather than a sequence,
		/// even when keyed by a predicate.
		/// </summary>
		T Get(string repositoryId, Guid id, string authenticationToken = null);

		/// <summary>
		/// With a Guid key the property selection follows the id, whereas in the predicate-keyed
		/// overload it comes before the predicate.
		/// </summary>
		T Get(string repositoryId, Guid id, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null);

		T Get(string repositoryId, Expression<Func<T, bool>> predicate, string authenticationToken = null);

		T Get(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, string authenticationToken = null);

		#endregion Get

		#region GetRequest

		/// <summary>
		/// Request forms of Get take no authentication token and return
		/// ISingleItemRequestMessage&lt;T&gt;, the same message type that UpdateRequest returns.
		/// </summary>
		ISingleItemRequestMessage<T> GetRequest(string repositoryId, Guid id, Expression<Func<T, object>> propertyAccessExpression);

		ISingleItemRequestMessage<T> GetRequest(string repositoryId, Guid id);

		ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, bool>> predicate);

		/// <summary>
		/// A selection without an id or predicate has no direct Get counterpart, so the five
		/// GetRequest overloads outnumber the four Get overloads by this one.
		/// </summary>
		ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression);

		ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate);

		#endregion GetRequest

		#region Update

		/// <summary>
		/// Direct updates take the entity to write plus a property selection. This overload names
		/// the target Guid separately from the input object.
		/// </summary>
		T Update(string repositoryId, Guid id, T input, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null);

		/// <summary>
		/// Without a Guid, the input object is the only entity-specific argument available to
		/// identify the target.
		/// </summary>
		T Update(string repositoryId, T input, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null);

		/// <summary>
		/// Describes the change through an IExpressionBuilder&lt;T&gt; instead of an entity
		/// instance, so no T object or property selection is passed.
		/// </summary>
		T Update(string repositoryId, Guid id, IExpressionBuilder<T> exprBuilder, string authenticationToken = null);

		#endregion Update

		#region UpdateRequest

		/// <summary>
		/// UpdateRequest splits the single Update expression into inExpression and outExpression.
		/// The overloads without outExpression otherwise match these in argument order.
		/// </summary>
		ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, T input, 
			Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression);

		ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, T input, 
			Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression);
		
		ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, IExpressionBuilder<T> exprBuilder,
			Expression<Func<T, object>> outExpression);
		
		ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, T input,
			Expression<Func<T, object>> inExpression);
		
		ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, T input,
			Expression<Func<T, object>> inExpression);
		
		/// <summary>
		/// Builder-based request with no outExpression, matching the direct Update that takes a
		/// builder.
		/// </summary>
		ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, IExpressionBuilder<T> exprBuilder);

		#endregion UpdateRequest

		#region Delete

		/// <summary>
		/// Deletes by Guid or by entity instance and returns void, so a caller receives no result
		/// object from a direct delete.
		/// </summary>
		void Delete(string repositoryId, Guid id, string authenticationToken = null);

		void Delete(string repositoryId, T input, string authenticationToken = null);

		#endregion Delete

		#region DeleteRequest

		/// <summary>
		/// Delete request forms return IDeleteRequestMessage&lt;T&gt; and, like the other request
		/// forms, take no authentication token.
		/// </summary>
		IDeleteRequestMessage<T> DeleteRequest(string repositoryId, Guid id);

		IDeleteRequestMessage<T> DeleteRequest(string repositoryId, T input);

		#endregion DeleteRequest
	}

	/// <summary>
	/// Declares only the Guid-keyed Delete and DeleteRequest. It has no overload taking an entity
	/// instance, which IClass&lt;T&gt; and IDeleteClass&lt;T&gt; both have.
	/// </summary>
	public interface ICreateDeleteOwnedClass<T> where T : BtsEntity
	{
		#region Delete

		void Delete(string repositoryId, Guid id, string authenticationToken = null);

		#endregion Delete

		#region DeleteRequest

		IDeleteRequestMessage<T> DeleteRequest(string repositoryId, Guid id);
		#endregion DeleteRequest
	}

	/// <summary>
	/// Matches the listing, Get, GetRequest, Delete and DeleteRequest members of IClass&lt;T&gt;
	/// signature for signature but leaves out Update and UpdateRequest. Because it is a separate
	/// interface, an IClass&lt;T&gt; implementation does not satisfy it unless the class also lists
	/// it.
	/// </summary>
	public interface ICreateGetDeleteClass<T> where T : BtsEntity
	{
		#region GetAll

		/// <summary>
		/// Overload binding follows the same rules as in IClass&lt;T&gt;: a bool lambda picks the
		/// predicate form, and an anonymous-object lambda picks the selection form.
		/// </summary>
		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, bool>> predicate,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		/// <summary>
		/// As in IClass&lt;T&gt;, GetAll(repo) resolves here, and a bare null second argument is
		/// ambiguous.
		/// </summary>
		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression = null,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			Expression<Func<T, bool>> predicate,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, bool>> predicate,
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			Expression<Func<T, bool>> predicate,
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		#endregion GetAll

		#region GetAllRequest

		/// <summary>
		/// There is no token and no ordering-only overload here either, so each request needs a
		/// selection or a filter.
		/// </summary>
		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			uint skipCount = 0,
			uint topCount = 0);

		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			Expression<Func<T, bool>> predicate,
			uint skipCount = 0,
			uint topCount = 0);

		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0);

		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			Expression<Func<T, bool>> predicate,
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0);

		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId,
			Expression<Func<T, bool>> predicate,
			uint skipCount = 0,
			uint topCount = 0);

		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId,
			Expression<Func<T, bool>> predicate,
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0);

		#endregion GetAllRequest

		#region Get

		/// <summary>
		/// Single reads keep the IClass&lt;T&gt; parameter order, with the selection after a Guid
		/// but before a predicate.
		/// </summary>
		T Get(string repositoryId, Guid id, string authenticationToken = null);

		T Get(string repositoryId, Guid id, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null);

		T Get(string repositoryId, Expression<Func<T, bool>> predicate, string authenticationToken = null);

		T Get(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, string authenticationToken = null);

		#endregion Get

		#region GetRequest

		ISingleItemRequestMessage<T> GetRequest(string repositoryId, Guid id, Expression<Func<T, object>> propertyAccessExpression);

		ISingleItemRequestMessage<T> GetRequest(string repositoryId, Guid id);

		ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, bool>> predicate);

		ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression);

		ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate);

		#endregion GetRequest

		#region Delete

		/// <summary>
		/// Delete by Guid or by entity, identical to the IClass&lt;T&gt; pair.
		/// </summary>
		void Delete(string repositoryId, Guid id, string authenticationToken = null);

		void Delete(string repositoryId, T input, string authenticationToken = null);

		#endregion Delete

		#region DeleteRequest

		IDeleteRequestMessage<T> DeleteRequest(string repositoryId, Guid id);

		IDeleteRequestMessage<T> DeleteRequest(string repositoryId, T input);

		#endregion DeleteRequest
	}

	/// <summary>
	/// IClass&lt;T&gt; without Delete and DeleteRequest: listing, reads and updates only, again
	/// declared independently of the other interfaces.
	/// </summary>
	public interface ICreateGetUpdateClass<T> where T : BtsEntity
	{
		#region GetAll

		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, bool>> predicate,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		/// <summary>
		/// GetAll(repo) resolves to this overload here too, with ordering left null.
		/// </summary>
		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression = null,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			Expression<Func<T, bool>> predicate,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, bool>> predicate,
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		IEnumerable<T> GetAll(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			Expression<Func<T, bool>> predicate,
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0,
			string authenticationToken = null);

		#endregion GetAll

		#region GetAllRequest

		/// <summary>
		/// Request listing forms as in IClass&lt;T&gt;, each requiring a selection or a filter and
		/// taking no token.
		/// </summary>
		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			uint skipCount = 0,
			uint topCount = 0);

		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			Expression<Func<T, bool>> predicate,
			uint skipCount = 0,
			uint topCount = 0);

		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0);

		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId,
			Expression<Func<T, object>> propertyAccessExpression,
			Expression<Func<T, bool>> predicate,
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0);

		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId,
			Expression<Func<T, bool>> predicate,
			uint skipCount = 0,
			uint topCount = 0);

		IGetAllRequestMessage<T> GetAllRequest(
			string repositoryId,
			Expression<Func<T, bool>> predicate,
			Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
			uint skipCount = 0,
			uint topCount = 0);

		#endregion GetAllRequest

		#region Get

		/// <summary>
		/// Reads mirror IClass&lt;T&gt;, returning a single T per call.
		/// </summary>
		T Get(string repositoryId, Guid id, string authenticationToken = null);

		T Get(string repositoryId, Guid id, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null);

		T Get(string repositoryId, Expression<Func<T, bool>> predicate, string authenticationToken = null);

		T Get(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, string authenticationToken = null);

		#endregion Get

		#region GetRequest

		ISingleItemRequestMessage<T> GetRequest(string repositoryId, Guid id, Expression<Func<T, object>> propertyAccessExpression);

		ISingleItemRequestMessage<T> GetRequest(string repositoryId, Guid id);

		ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, bool>> predicate);

		ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression);

		ISingleItemRequestMessage<T> GetRequest(string repositoryId, Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate);

		#endregion GetRequest

		#region Update

		/// <summary>
		/// Updates accept the same three target forms as in IClass&lt;T&gt;: Guid with input, input
		/// alone, or Guid with an expression builder.
		/// </summary>
		T Update(string repositoryId, Guid id, T input, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null);

		T Update(string repositoryId, T input, Expression<Func<T, object>> propertyAccessExpression, string authenticationToken = null);

		T Update(string repositoryId, Guid id, IExpressionBuilder<T> exprBuilder, string authenticationToken = null);

		#endregion Update

		#region UpdateRequest

		/// <summary>
		/// Request update overloads pair inExpression with an optional trailing outExpression
		/// exactly as IClass&lt;T&gt; does.
		/// </summary>
		ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, T input,
			Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression);

		ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, T input,
			Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression);

		ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, IExpressionBuilder<T> exprBuilder,
			Expression<Func<T, object>> outExpression);

		ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, T input,
			Expression<Func<T, object>> inExpression);

		ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, T input,
			Expression<Func<T, object>> inExpression);

		ISingleItemRequestMessage<T> UpdateRequest(string repositoryId, Guid id, IExpressionBuilder<T> exprBuilder);

		#endregion UpdateRequest
	}

	/// <summary>
	/// Delete-only contract with both the Guid and entity-instance overloads, unlike
	/// ICreateDeleteOwnedClass&lt;T&gt;, which has only the Guid form.
	/// </summary>
	public interface IDeleteClass<T> where T : BtsEntity
	{
		#region Delete

		void Delete(string repositoryId, Guid id, string authenticationToken = null);

		void Delete(string repositoryId, T input, string authenticationToken = null);

		#endregion Delete

		#region DeleteRequest

		/// <summary>
		/// The request form returns IDeleteRequestMessage&lt;T&gt; without an authentication token.
		/// </summary>
		IDeleteRequestMessage<T> DeleteRequest(string repositoryId, Guid id);

		IDeleteRequestMessage<T> DeleteRequest(string repositoryId, T input);

		#endregion DeleteRequest
	}

}
