/*
 * Holds one Tag entity for TagAccessHelper, which registers this type with the WSG client under
 * the class name "Tag"; the fields here add to the Code, Id, Name and ScopeId it inherits from
 * BaseObject.
 */
using System;
using WSGSharp;

namespace Eb.Client.Objects
    {
    /// <summary>
    /// Sample implementation of the Tag WSG class contract.
    /// </summary>
	public class Tag : BaseObject
		{		
		public string ApprovalStatus { get; set; }
		public bool? ChangeControlled { get; set; }
		public string ClassCode { get; set; }
		public int? ClassId { get; set; }
		public string ClassName { get; set; }
		public string CopyOptions { get; set; }
		public DateTime? DateEffective { get; set; }
		public DateTime? DateObsolete { get; set; }
		public string Description { get; set; }
		public string FunctionVirtualItemDescription { get; set; }
		public string Guid { get; set; }
		public bool? HasPendingChange { get; set; }
		public bool? InDefaultScope { get; set; }
		public bool? InDefaultVisibleScope { get; set; }
		public bool? IsLatestApprovedRevision { get; set; }
		/// <summary>
		/// IsLatestRevision is a bool?, so a filter is written as x =&gt; x.IsLatestRevision ==
		/// true; a plain x =&gt; x.IsLatestRevision would not compile as a bool predicate.
		/// </summary>
		public bool? IsLatestRevision { get; set; }
		public bool? IsPrototype { get; set; }
		public bool? IsSuperseded { get; set; }
		public bool? IsTemplate { get; set; }
		public bool? IsUnderChange { get; set; }
		public string LinearGeometry { get; set; }
		public string OperationalStatus { get; set; }
		public int? PrimaryPhysicalItemId { get; set; }
		public string PrimaryPhysicalItemName { get; set; }
		/// <summary>
		/// Quantity is a nullable decimal, so an amount such as 2.5 or 0.1 is held exactly, without
		/// the binary rounding a double would apply, and null stands for no value.
		/// </summary>
		public decimal? Quantity { get; set; }
		public string Revision { get; set; }
		public int? RevisionSeq { get; set; }
		public string ScopeName { get; set; }
		public int? StateHint { get; set; }
		public int? TemplateId { get; set; }
		}
	}
