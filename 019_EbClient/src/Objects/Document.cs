/*
 * Holds one Document entity for DocumentAccessHelper, which registers this type with the WSG
 * client under the class name "Document"; the fields here add to the Code, Id, Name and ScopeId it
 * inherits from BaseObject.
 */
using System;
using WSGSharp;

namespace Eb.Client.Objects
    {
    /// <summary>
    /// Sample implementation of the Document WSG class contract.
    /// </summary>
	public class Document : BaseObject
		{		
		public string ApprovalStatus { get; set; }
		/// <summary>
		/// Value-type properties are nullable, so a predicate has to compare them with a constant,
		/// as in x =&gt; x.ChangeControlled == true, because a bare bool? does not convert to the
		/// bool that the predicate returns.
		/// </summary>
		public bool? ChangeControlled { get; set; }
		public string ClassCode { get; set; }
		public int? ClassId { get; set; }
		public string ClassName { get; set; }
		public string ClassPath { get; set; }
		public string ClassSysType { get; set; }
		public string CopyOptions { get; set; }
		public DateTime? DateAdded { get; set; }
		public DateTime? DateChanged { get; set; }
		public DateTime? DateEffective { get; set; }
		public DateTime? DateObsolete { get; set; }
		public string FTR { get; set; }
		public string Guid { get; set; }
		public bool? InDefaultScope { get; set; }
		public bool? InDefaultVisibleScope { get; set; }
		public bool? IsCheckedOut { get; set; }
		public bool? IsLatestApprovedRevision { get; set; }
		public bool? IsLatestRevision { get; set; }
		public bool? IsSuperseded { get; set; }
		public bool? IsTemplate { get; set; }
		public bool? IsUnderChange { get; set; }
		public string Middle { get; set; }
		public string Remark { get; set; }
		public string Revision { get; set; }
		public int? RevisionStatus { get; set; }
		public string ScopeName { get; set; }
		public string State { get; set; }
		public string Synopsis { get; set; }
		public int? TemplateId { get; set; }
		}
	}
