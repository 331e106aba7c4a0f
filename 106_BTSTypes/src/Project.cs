/*
 * Describes a project record: scalar settings such as Uri, Name, Code and the enable and review
 * flags, plus many linked records declared with RelatedClass. Most links are arrays, each named by
 * a relationship and a target class. The single-object links hold the stats, the scheduling
 * settings, the project manager, the document controller and the current DxMatrix. Some
 * relationship names reappear with Direction.Backward on the linked classes, for example
 * Proj_ProjInPckgStats on ProjectIncomingPackageStats and Proj_PckgItemAttrTmplsSet on
 * ProjectPackageItemAttributeTemplatesSet, each pointing back to Project.
 */
using System;
using System.Collections.Generic;
using WSGSharp;

namespace BTSTypes
{
	public class Project : BtsEntity
	{

		#region Properties

		public string Uri { get; set; }

		public string Name { get; set; }

		public bool IsEnabled { get; set; }

		public string Code { get; set; }

		public bool IsAnswerReviewRequired { get; set; }

		/// <summary>
		/// Not initialised here, so it stays null until assigned, and readers must handle null as
		/// well as an empty list.
		/// </summary>
		public List<Classification> Classifications { get; set; }

		public bool IsClassificationRequired { get; set; }

		#endregion Properties


		/// <summary>
		/// Element type of Classifications, holding one string value.
		/// </summary>
		public class Classification
		{
			public string Value { get; set; }
		}


		#region Project Info

		/// <summary>
		/// A plain property with no RelatedClass attribute, unlike the linked members below;
		/// ProjectInfo holds the project and organization identifiers as strings.
		/// </summary>
		public ProjectInfo ProjectInfo { get; set; }

		#endregion Project Info


		#region Project Attributes

		[RelatedClass("Proj_Attrs", "Attr")]
		public ProjectAttribute[] Attributes { get; set; }

		#endregion Project Attributes


		#region Project Participants

		[RelatedClass("Proj_ProjParts", "ProjParticipant")]
		public ProjectParticipant[] ProjectParticipants { get; set; }

		/// <summary>
		/// ProjectManager and DocumentController are single ProjectParticipant links, each declared
		/// Direction.Backward under its own relationship name and kept apart from the
		/// Proj_ProjParts array.
		/// </summary>
		[RelatedClass("ProjParticipant_Proj_ProjMngr", "ProjParticipant", Direction.Backward)]
		public ProjectParticipant ProjectManager { get; set; }

		[RelatedClass("ProjParticipant_Proj_DocCntrl", "ProjParticipant", Direction.Backward)]
		public ProjectParticipant DocumentController { get; set; }

		#endregion Project Participants


		#region Related Project ItemAttributeTemplatesSet

		[RelatedClass("Proj_PckgItemAttrTmplsSet", "PckgItemAttrTmplsSet")]
		public ProjectPackageItemAttributeTemplatesSet[] PackageItemAttributeTemplatesSets { get; set; }

		#endregion Related Project ItemAttributeTemplatesSet


		#region Related Project Purposes

		[RelatedClass("Proj_PckgPrpTmpl", "PckgPurpTmpl")]
		public ProjectPurpose[] Purposes { get; set; }

		#endregion Related Project Purposes


		#region Related Project Incoming Packages

		[RelatedClass("Proj_IPs", "IP")]
		public IncomingPackage[] IncomingPackages { get; set; }

		#endregion Related Project Incoming Packages


		#region Related Project Notification Settings

		[RelatedClass("Proj_NotSet", "NotifSetting")]
		public NotificationSetting[] NotificationSettings { get; set; }

		#endregion Related Project Notification Settings


		#region Related Project Numbering Settings

		[RelatedClass("Proj_ProjNumSet", "ProjNumSet")]
		public ProjectNumberingSetting[] NumberingSettings { get; set; }

		#endregion Related Project Numbering Settings


		#region Related Project Scheduling Settingss

		/// <summary>
		/// The type comes from the BTSTypes.Objects namespace, which this file does not import, so
		/// its name is written in full.
		/// </summary>
		[RelatedClass("Proj_ProjectSchedulingSettings", "ProjectSchedulingSettings")]
		public BTSTypes.Objects.ProjectSchedulingSettings SchedulingSettings { get; set; }

		#endregion Related Project Scheduling Settingss


		#region Related Project Outgoing Packages

		[RelatedClass("Proj_OPs", "OP")]
		public OutgoingPackage[] OutgoingPackages { get; set; }

		#endregion Related Project Outgoing Packages


		#region Related Project Project Links

		[RelatedClass("Proj_ProjLnkProj", "ProjLnkProj")]
		public ProjectLink[] ProjectLinks { get; set; }

		#endregion Related Project Project Links


		#region Related Project Cover Letter Templateds

		[RelatedClass("Proj_ProjCovLetTmpl", "ProjCovLetTmpl")]
		public ProjectCoverLetterTemplate[] CoverLetterTemplates { get; set; }

		#endregion Related Project Cover Letter Templateds


		#region Related Project Project Links And Invites

		[RelatedClass("Proj_ProjLnkProjOInvs", "ProjLnkProjOInv")]
		public ProjectLinkOrInvite[] ProjectLinksAndInvites { get; set; }

		#endregion Related Project Project Links And Invites


		#region Related Project Outgoing Package Stats

		/// <summary>
		/// OutStats and InStats are single objects, and their classes declare these same
		/// relationship names with Direction.Backward to reach this project.
		/// </summary>
		[RelatedClass("Proj_ProjOPStats", "ProjOPStats")]
		public ProjectOutgoingPackageStats OutStats { get; set; }

		#endregion Related Project Outgoing Package Stats


		#region Related Project Incoming Package Stats

		[RelatedClass("Proj_ProjInPckgStats", "ProjInPckgStats")]
		public ProjectIncomingPackageStats InStats { get; set; }

		#endregion Related Project Incoming Package Stats


		#region Related Project Distribution Matrixes

		/// <summary>
		/// Holds one DxMatrix rather than an array, and the link is declared Direction.Backward.
		/// </summary>
		[RelatedClass("Proj_DxM", "DxM", Direction.Backward)]
		public DxMatrix CurrentDxMatrix { get; set; }

		#endregion Related Project Distribution Matrixes


		#region Related Project Package Subtypes

		[RelatedClass("Proj_PckgSubtype", "PckgSubtype")]
		public PackageSubtype[] PackageSubtypes { get; set; }

		#endregion Related Project Package Subtypes
	}
}
