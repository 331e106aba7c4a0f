namespace ProjectWise.Deliverables.Management.Client.Managed
{
	using System.Collections.Generic;
	using System.Linq;
	using System.Linq.Expressions;
	using BTSTypes;
	using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;

	#region Class TransmittalLibrary
	/// <summary>
	/// This library is used to access transmittals on the Connector end and contains methods
	/// using which transmittals can be synchronized between Deli Web and PW. The library communicates
	/// with WSG via web interface.
	/// </summary>
	public partial class TransmittalLibrary
	{
		/// <summary>
		/// Gets a list of issued RFIs from a transmittal management 
		/// </summary>
		/// <param name="transmittalUri">The unique id of the transmittal where RFIs are stored</param>
		/// <param name="logScope">Log scope for console or file logging on returns</param>
		public PWForwardedRFIInfo[] GetForwardedRFIs( ILogContext logScope, PackageId transmittalUri )
		{
			ILogContext pscScope = LogContextHelper.CreateTransmittalScope( logScope, "GetForwardedRFIs", transmittalUri ); 
			pscScope.Log( "Client.OutgoingRFIs.GetAll" );

			IEnumerable<OutgoingRFI> forwardRfis = 
				m_wsgClient.OutgoingRFIs.GetAll( transmittalUri.BentleyConnectKey,
					rfi => new
						{
							rfi, 
							Recipients = rfi.Recipients.Select( r => 
								new { r, ProjectLink = new { OrganizationName = r.ProjectLink.LinkedProjectInfo.OrganizationName, Name = r.ProjectLink.LinkedProjectInfo.Name } } ),
							Questions = rfi.Questions.Select( q => new
							{
								q, 
								Files = q.Files.Select( qf => new { Id = qf.Id, Name = qf.File.Name } ), 
								Answers = q.Answers.Select( qa => new
								{
									qa, 
									Files = qa.Files.Select( qaf => new { Id = qaf.Id, File = qaf.File, Bindings = qaf.File.Bindings } ), 
									TemplatableProperties = qa.TemplatableProperties.Select( p => new { p, Template = p.Template, Attributes = p.Template.Attributes } )
								} ),
								Templates = q.RecipientAnswerPropertyTemplates.Select( p => new { p, PredefinedValues = p.PredefinedValues, Attributes = p.Attributes } ),
							} ),
							TemplatableProperties = rfi.TemplatableProperties.Select( p => new { p, Id = p.Template.Id } ),
							TemplatablePropertyTemplates = rfi.TemplatablePropertyTemplates.Select( p => new { p, Attributes = p.Attributes, PredefinedValues = p.PredefinedValues } ),
						},
					rfi => ( rfi.ForwardedFromIncomingRfiId == transmittalUri.Id ) && 
						( ( rfi.IssueStatus == IssueStatus.CanceledByRecipient || rfi.IssueStatus == IssueStatus.Resolved || rfi.IssueStatus == IssueStatus.Superseded ) ) ); 

			return forwardRfis.Select( x => PWForwardedRFIInfo.From( transmittalUri.BentleyConnectKey, logScope, x ) ).ToArray();
		}
	}
	#endregion
}
