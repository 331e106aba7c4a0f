using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Threading;
using System.Threading.Tasks;
using WSGSharp;

namespace BTSTypes
{
    // ReSharper disable once InconsistentNaming
    public partial class Operations
    {
		/// <summary>
		/// Class SendShareNotificationsRequest.
		/// Represents the "Send Share Notifications" operation.
		/// </summary>
		public class SendShareNotificationsRequest : IOperationRequest
        {

            /// <summary>
            /// Gets or sets the type of package that is to be shared.
            /// </summary>
            /// <value>The type of the package.</value>
            public BRIRIBEX.Model.Enum.PackageDirectionType PackageType { get; set; }
            /// <summary>
            /// Gets or sets the package id that is being shared.
            /// </summary>
            /// <value>The package id.</value>
            public Guid PackageId { get; set; }

            /// <summary>
            /// Gets or sets the ids of participants that are to be notified.
            /// </summary>
            /// <value>The participant ids.</value>
            public IEnumerable<Guid> ParticipantIdsToBeNotified { get; set; }

            /// <summary>
            /// Gets or sets the comment.
            /// </summary>
            /// <value>The comment.</value>
            public string Comment { get; set; }
        }
        public sealed partial class SendShareNotificationsOperationClass : ISendShareNotificationsOperationClass
        {
            private readonly Client m_client;

            public SendShareNotificationsOperationClass(Client client)
            {
                m_client = client;
            }

            public void Execute(string repositoryId, Guid packageId, string comment, BRIRIBEX.Model.Enum.PackageDirectionType packageType, IEnumerable<Guid> selectedIds)
            {
                var request = new SendShareNotificationsRequest
                {
                    PackageType = packageType,
                    PackageId = packageId,
                    ParticipantIdsToBeNotified = selectedIds,
                    Comment = comment
                };

                Execute(repositoryId, request, null);
            }

            public async Task ExecuteAsync(string repositoryId, Guid packageId, string comment, BRIRIBEX.Model.Enum.PackageDirectionType packageType, IEnumerable<Guid> selectedIds)
            {
                var request = new SendShareNotificationsRequest
                {
                    PackageType = packageType,
                    PackageId = packageId,
                    ParticipantIdsToBeNotified = selectedIds,
                    Comment = comment
                };
                await ExecuteAsync(repositoryId, request, null, default(CancellationToken)).ConfigureAwait(false);
            }

            private void Execute(string repositoryId, SendShareNotificationsRequest request, string authenticationToken)
            {
                m_client.Create<SendShareNotificationsRequest>(request, repositoryId: repositoryId, authenticationToken: authenticationToken);
            }
        }
    }
}
