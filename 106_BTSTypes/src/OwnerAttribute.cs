/*
 * Defines an Attribute subtype that links to a single Owner through the Own_Attrs relationship,
 * marked TO_SERIALIZE on this side.
 */
using System;
using WSGSharp;
using Newtonsoft.Json;
using BRIRIBEX.Model.Enum;
using System.Linq.Expressions;

namespace BTSTypes
{
    public class OwnerAttribute: Attribute
    {

        // Many to one value relationship backing field
        [RelatedClass(
        "Own_Attrs",
        "Owner",
        Direction.TO_SERIALIZE,
        false)]
        public Owner Owner { get; set; }    }
}
