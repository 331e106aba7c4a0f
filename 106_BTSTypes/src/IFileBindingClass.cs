/*
 * Adds file binding creation to the generic IClass<FileBinding> contract, in a direct form with an
 * optional authentication token and a request-message form without one.
 */
namespace BTSTypes
{
	using System;
	using WSGSharp;
	using BRIRIBEX.Model.Enum;
	using BTSTypes.Objects;

	public interface IFileBindingClass : IClass<FileBinding>
	{
		#region Create

		/// <summary>
		/// With the defaults, the binding is created as non-source at revision 0.
		/// </summary>
		FileBinding Create(
			string repositoryId,
			Guid fileId,
			string bindingUrl,
			FileSourceType bindingType,
			bool isSource = false,
			int revision = 0,
			string authenticationToken = null);

		#endregion Create

		#region CreateRequest

		ICreateRequestMessage<FileBinding> CreateRequest(
			string repositoryId,
			Guid fileId,
			string bindingUrl,
			FileSourceType bindingType,
			bool isSource = false,
			int revision = 0);

		#endregion CreateRequest
	}
}
