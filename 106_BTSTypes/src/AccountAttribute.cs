/*
 * Defines an Attribute subtype that links to a single Account through the Acc_Attrs relationship,
 * marked TO_SERIALIZE on this side.
 */
using System;
using WSGSharp;
using Newtonsoft.Json;
using BRIRIBEX.Model.Enum;
using System.Linq.Expressions;

namespace BTSTypes
{
    public class AccountAttribute: Attribute
    {

        // Many to one value relationship backing field
        [RelatedClass(
        "Acc_Attrs",
        "Account",
        Direction.TO_SERIALIZE,
        false)]
        public Account Account { get; set; }    }
}
