/*
 * Creates Owner records through the WSGSharp client. Create sends a new Owner with an empty field
 * selector, so none of its properties are supplied.
 */
using WSGSharp;
using Newtonsoft.Json;
using System.Linq.Expressions;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
    public class OwnerClass: Class<Owner>
    {
        public OwnerClass(WSGSharp.Client client, string className) : base(client, className)
        {
        }
        // Creation methods
        public Owner Create(
            string repositoryId,
            string authenticationToken = null)
        {
            return Create(repositoryId,
                new Owner (),
                x => new { },
                authenticationToken);
        }
    }
}
