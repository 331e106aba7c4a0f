/*
 * Creates and deletes AccountAttribute records that belong to an Account, using the WSGSharp
 * client held by the base class. Both Create overloads build an attribute that points at its
 * account by id and pass it to the inherited Create, together with a selector listing the fields
 * to send. The generic overload stores its typed value with SetValue before sending the same
 * fields. Delete, DeleteRequest and the owner update hook each pass a placeholder whose Account.Id
 * is Guid.Empty, along with an expression naming the Account member.
 */
using System;
using WSGSharp;
using Newtonsoft.Json;
using BRIRIBEX.Model.Enum;
using System.Linq.Expressions;

namespace BTSTypes
{
    public class AccountAttributeClass: OwnedClass<AccountAttribute>
    {
        public AccountAttributeClass(WSGSharp.Client client, string className) : base(client, className)
        {
        }
        // Creation methods
        public AccountAttribute Create(
            string repositoryId,
            string name,
            AttributeDataType dataType,
            string value,
            Guid accountId,
            string authenticationToken = null)
        {
            // The base Create receives only the fields named in the anonymous-type selector, and
            // the Account carries just its Id.
            return Create(repositoryId,
                new AccountAttribute { Account = new Account { Id = accountId }, Name = name, DataType = dataType, Value = value },
                x => new { x.Account, x.Name, x.DataType, x.Value },
                authenticationToken);
        }

        public AccountAttribute Create<T>(
            string repositoryId,
            string name,
            T value,
            Guid accountId,
            string authenticationToken = null)
        {
            var accountAttribute = new AccountAttribute { Account = new Account { Id = accountId }, Name = name };
            // DataType is not set in this initializer, but the selector still sends it, so it
            // holds whatever SetValue leaves there.
            accountAttribute.SetValue(value);

            return Create(repositoryId,
                accountAttribute,
                x => new { x.Account, x.Name, x.DataType, x.Value },
                authenticationToken);
        }
        
        public override void Delete(string repositoryId, Guid id, string authenticationToken = null)
        {
            // The record to delete is identified by id.ToString(), and the Guid.Empty placeholder
            // and the Account.Id expression are passed with it.
            m_client.Delete(
                id.ToString(),
                new AccountAttribute { Account = new Account { Id = Guid.Empty } },
                x => x.Account.Id,
                repositoryId,
                authenticationToken);
        }

        public override IDeleteRequestMessage<AccountAttribute> DeleteRequest(string repositoryId, Guid id)
        {
            return m_client.DeleteRequest(
                id.ToString(),
                new AccountAttribute { Account = new Account { Id = Guid.Empty } },
                x => x.Account.Id,
                repositoryId);
        }

        protected override void AddOwnerUpdateExpression(Guid id, IExpressionBuilder<AccountAttribute> exprBuilder)
        {
            var placeholder = new AccountAttribute { Account = new Account { Id = Guid.Empty } };

            // Adds the Account member to the owner update expression, paired with a placeholder
            // whose account id is empty.
            exprBuilder.Add(placeholder, x => x.Account);
        }
    }
}
