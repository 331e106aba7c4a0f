/*
 * One due-date schedule entry: an optional due type and date, a day count, and a reminder day
 * count.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    using BRIRIBEX.Model.Enum;
    using System;

    public class PWScheduleEntry
    {
        public readonly ActiveDueDateType? Type;
        public readonly DateTime? Date;
        public readonly int NumDays;
        public int ReminderNumDays;

        public PWScheduleEntry(ActiveDueDateType? type, DateTime? date, int? numDays, int reminderNumDays = -1)
        {
            Type = type;
            Date = date;
            // A null numDays is stored as -1 because NumDays is a non-nullable int. An omitted
            // reminder count likewise defaults to -1.
            NumDays = numDays ?? -1;
            ReminderNumDays = reminderNumDays;
        }
    }
}
