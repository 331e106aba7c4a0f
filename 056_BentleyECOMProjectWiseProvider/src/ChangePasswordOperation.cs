using Bentley.ECObjects.Instance;
using System.Runtime.Serialization;

using Bentley.EC.Persistence.Operations;

namespace Bentley.ECOM.ProjectWiseProvider
{
    /// <summary>
    /// An operation that changes a user's password
    /// </summary>
    [DataContract]
    public class ChangePasswordOperation : PersistenceOperation
    {
        // Fields
        string m_oldPassword;

        string m_newPassword;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="oldPassword">old password</param>
        /// <param name="newPassword">new password</param>
        public ChangePasswordOperation(string oldPassword, string newPassword)
        {
                m_oldPassword = oldPassword;
                m_newPassword = newPassword;
        }

        /// <summary>
        /// Gets or sets the current password
        /// </summary>
        [DataMember]
        public string OldPassword
        {
            get { return m_oldPassword; }
            set { m_oldPassword = value; }
        }

        /// <summary>
        /// Gets or sets the new password
        /// </summary>
        [DataMember]
        public string NewPassword
        {
            get { return m_newPassword; }
            set { m_newPassword = value; }
        }
    }
}
