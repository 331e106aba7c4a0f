/*
 * Creates Account records through the WSGSharp client, either at once with Create or as a request
 * message with CreateRequest. Both methods build an Account from the email and the optional name
 * and surname. They choose the field selector by whether an owner id was given, so the Owner link
 * is sent only when one exists. The x => x argument passed last is the identity selector over the
 * entity.
 */
using System;
using WSGSharp;
using Newtonsoft.Json;
using System.Linq.Expressions;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
    public class AccountClass: Class<Account>
    {
        public AccountClass(WSGSharp.Client client, string className) : base(client, className)
        {
        }
        // Creation methods
        public Account Create(
            string repositoryId,
            string email,
            string name = null,
            string surname = null,
            Guid? ownerId = null,
            string authenticationToken = null)
        {
            // With no owner, Owner is left out of both the object and the selector. Name and
            // surname are still listed, so they are sent even when null.
            if (ownerId == null)
            {
                return Create(repositoryId,
                    new Account { Email = email, Name = name, Surname = surname},
                    x => new { x.Email, x.Name, x.Surname },
                    x => x,
                    authenticationToken);
            }
            else
            {
                // A null ownerId takes the other branch, so this cast to Guid cannot throw, and
                // the Owner carries only its Id.
                return Create(repositoryId,
                    new Account { Email = email, Name = name, Surname = surname, Owner = new Owner { Id=(Guid)ownerId } },
                    x => new { x.Email, x.Name, x.Surname, x.Owner },
                    x => x,
                    authenticationToken);
            }  
        }

        // Creation methods
        public ICreateRequestMessage<Account> CreateRequest(
            string repositoryId,
            string email,
            string name = null,
            string surname = null,
            Guid? ownerId = null)
        {
            // Uses the same owner branching as Create, but returns the base CreateRequest message
            // and takes no authentication token.
            if (ownerId == null)
            {
                return CreateRequest(repositoryId,
                    new Account { Name = name, Surname = surname, Email = email},
                    x => new { x.Name, x.Surname, x.Email },
                    x => x);
            }
            else
            {
                return CreateRequest(repositoryId,
                    new Account { Name = name, Surname = surname, Email = email, Owner = new Owner { Id = (Guid)ownerId } },
                    x => new { x.Name, x.Surname, x.Email, x.Owner },
                    x => x);
            }
        }

    }
}
