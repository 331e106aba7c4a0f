/*
 * Audit record holding only the date and time a final response was made.
 */
using System;

namespace BRIRIBEX.Audit
{
    public class FinalResponse : ICalraLiaEntity
    {
        public DateTime RespondedDate { get; set; }
    }
}
