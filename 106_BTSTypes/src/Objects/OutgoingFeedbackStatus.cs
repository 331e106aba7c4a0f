/*
 * Holds outgoing feedback state as independent settable flags plus an optional due date and
 * reminder day count, with no checks between them.
 */
namespace BTSTypes.Objects
{
    public class OutgoingFeedbackStatus
    {
        public bool IsRequired { get; set; }

        public bool IsCompleted { get; set; }

        public System.DateTime? DueDate { get; set; }

        public int? ReminderDaysCount { get; set; }

        public bool IsInProgress { get; set; }

        public bool HasRejectedDocuments { get; set; }
    }
}
