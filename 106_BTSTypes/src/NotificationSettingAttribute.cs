/*
 * Defines the attribute type that belongs to a NotificationSetting, and the class that creates and
 * deletes those attributes through the WSGSharp client. The attribute links to its setting over
 * the NotSet_Attrs relationship, which is marked TO_SERIALIZE. The Create overloads set the
 * setting reference by id and pass a selector of the fields to send, and the generic overload
 * stores its value with SetValue first. Delete, DeleteRequest and the owner update hook each use a
 * placeholder whose setting id is Guid.Empty, along with an expression naming the setting member.
 */
using System;
using WSGSharp;
using Newtonsoft.Json;
using BRIRIBEX.Model.Enum;
using System.Linq.Expressions;

namespace BTSTypes
{
    /// <summary>
    /// Adds only the owning NotificationSetting reference to the Attribute base, and the related
    /// collection is named NotifSetting.
    /// </summary>
    public class NotificationSettingAttribute : Attribute
    {
        // Many to one value relationship backing field

        [RelatedClass(
        "NotSet_Attrs",
        "NotifSetting",
        Direction.TO_SERIALIZE,
        false)]
        public NotificationSetting NotificationSetting { get; set; }    }

        /// <summary>
        /// Follows the same pattern as AccountAttributeClass and OwnerAttributeClass, keyed on
        /// NotificationSetting instead.
        /// </summary>
        public class NotificationSettingAttributeClass: OwnedClass<NotificationSettingAttribute>
        {
            public NotificationSettingAttributeClass(WSGSharp.Client client, string className) : base(client, className)
            {
            }
            // Creation methods
            public NotificationSettingAttribute Create(
                string repositoryId,
                string name,
                AttributeDataType dataType,
                string value,
                Guid notificationSettingId,
                string authenticationToken = null)
            {
                // The NotificationSetting holds only its Id, and the selector sends that reference
                // plus the name, the data type and the string value.
                return Create(repositoryId,
                    new NotificationSettingAttribute { NotificationSetting = new NotificationSetting { Id = notificationSettingId }, Name = name, DataType = dataType, Value = value },
                    x => new { x.NotificationSetting, x.Name, x.DataType, x.Value },
                    authenticationToken);
            }

            public NotificationSettingAttribute Create<T>(
                string repositoryId,
                string name,
                T value,
                Guid notificationSettingId,
                string authenticationToken = null)
            {
                var notificationsettingAttribute = new NotificationSettingAttribute { NotificationSetting = new NotificationSetting { Id = notificationSettingId }, Name = name };
                // DataType is left out of the initializer but still listed in the selector, so it
                // carries whatever SetValue leaves in it.
                notificationsettingAttribute.SetValue(value);

                return Create(repositoryId,
                    notificationsettingAttribute,
                    x => new { x.NotificationSetting, x.Name, x.DataType, x.Value },
                    authenticationToken);
            }
            
            public override void Delete(string repositoryId, Guid id, string authenticationToken = null)
            {
                // The record is identified by id.ToString(), and the Guid.Empty placeholder and
                // the NotificationSetting.Id expression are passed with it.
                m_client.Delete(
                    id.ToString(),
                    new NotificationSettingAttribute { NotificationSetting = new NotificationSetting { Id = Guid.Empty } },
                    x => x.NotificationSetting.Id,
                    repositoryId,
                    authenticationToken);
            }

            public override IDeleteRequestMessage<NotificationSettingAttribute> DeleteRequest(string repositoryId, Guid id)
            {
                // Builds the same delete as a request message instead of performing it, and takes
                // no authentication token.
                return m_client.DeleteRequest(
                    id.ToString(),
                    new NotificationSettingAttribute { NotificationSetting = new NotificationSetting { Id = Guid.Empty } },
                    x => x.NotificationSetting.Id,
                    repositoryId);
            }

            protected override void AddOwnerUpdateExpression(Guid id, IExpressionBuilder<NotificationSettingAttribute> exprBuilder)
            {
                var placeholder = new NotificationSettingAttribute { NotificationSetting = new NotificationSetting { Id = Guid.Empty } };

                // Adds the NotificationSetting member to the owner update expression, paired with
                // a placeholder whose id is empty.
                exprBuilder.Add(placeholder, x => x.NotificationSetting);
            }
        }
    }
