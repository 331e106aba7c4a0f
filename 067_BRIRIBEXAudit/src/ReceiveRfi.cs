/*
 * Audit record of an RFI package received by a project: the incoming package, its recipients, and
 * its questions with their files. The constructor creates Recipients, whose setter is private, so
 * callers add to that list rather than replace it. Questions has a public setter and starts null,
 * so readers must check it before use.
 */
using System;
using System.Collections.Generic;
using BRIRIBEX.Model.Enum;

namespace BRIRIBEX.Audit
{
    public class ReceiveRfi : ICalraLiaEntity
    {
        public ReceiveRfi()
        {
            Recipients = new List<Recipient>();
        }

        public IncomingRfi Package { get; set; }

        public ICollection<Recipient> Recipients { get; private set; }

        public ICollection<Question> Questions { get; set; }

        public class Recipient
        {
            public Guid Id { get; set; }
            public Guid ProjectParticipantId { get; set; }
            public Info.User User { get; set; }
            /// <summary>
            /// Role and the two flags below are nullable and omitted from the JSON when null, so a
            /// record may leave them unset.
            /// </summary>
            [Newtonsoft.Json.JsonPropertyAttribute(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
            public ProjectParticipantRole? Role { get; set; }
            [Newtonsoft.Json.JsonPropertyAttribute(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
            public bool? IsAckRequired { get; set; }
            [Newtonsoft.Json.JsonPropertyAttribute(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
            public bool? IsRespRequired { get; set; }
            [Newtonsoft.Json.JsonPropertyAttribute(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
            public string Comment { get; set; }
            /// <summary>
            /// Obsolete, so referencing it gives a compiler warning; it is also left out of the
            /// JSON when null.
            /// </summary>
            [Obsolete]
            [Newtonsoft.Json.JsonPropertyAttribute(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
            public string Email { get; set; }
        }
        /// <summary>
        /// A received question; SourceQuestionId is stored apart from Id, and QuestionFiles starts
        /// null because no constructor creates it.
        /// </summary>
        public class Question
        {
            public Guid Id { get; set; }
            public Guid SourceQuestionId { get; set; }
            public string Text { get; set; }
            public string FoundBy { get; set; }
            public DateTime? FoundDate { get; set; }
            public PackageQuestionPriority Priority { get; set; }
            public ICollection<CreatedFile> QuestionFiles { get; set; }
        }
    }
}
