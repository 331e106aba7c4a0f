/*
 * Stores a due-date setting: an optional type, an optional fixed date and day counts. A null day
 * count becomes -1, and only ReminderNumDays can change after construction.
 */
using BRIRIBEX.Model.Enum;
using System;

namespace Bentley.Deliverables.Gateway.TransmittalTypes {
    public class PWScheduleEntry {
        public readonly ActiveDueDateType? Type;
        public readonly DateTime? Date;
        public readonly int NumDays;
        public int ReminderNumDays;

        public PWScheduleEntry(ActiveDueDateType? type, DateTime? date, int? numDays, int reminderNumDays = -1) {
            Type = type;
            Date = date;
            NumDays = numDays ?? -1;
            ReminderNumDays = reminderNumDays;
        }
    }
}
