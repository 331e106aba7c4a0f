/*
 * Describes a due date as either a fixed Date, with NumDays set to -1, or a day count NumDays,
 * with Date left null, plus a reminder day count that defaults to -1.
 */
using System;
namespace TransmittalTypes
{
    public class PWScheduleEntry
    {
        public readonly DateTime? Date;
        public readonly int NumDays;
        public int ReminderNumDays;

        public PWScheduleEntry(DateTime? date, int reminderNumDays = -1)
        {
            Date = date;
            NumDays = -1;
            ReminderNumDays = reminderNumDays;
        }

        public PWScheduleEntry(int numDays, int reminderNumDays = -1)
        {
            NumDays = numDays;
            ReminderNumDays = reminderNumDays;
        }
    }
}
