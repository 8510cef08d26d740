/*
 * Builds the seven days of the current week, Sunday first, as pairs of DayOfWeek value and name.
 */
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Class that hold the days of week
    /// E.g used in WeekDay buttons component
    /// </summary>
    public class cls_DaysOfTheWeek
    {
        public List<cls_DaysOfTheWeek_Day> Days { get; set; }

        public cls_DaysOfTheWeek()
        {
            Days = new List<cls_DaysOfTheWeek_Day>();

            // DayOfWeek counts Sunday as 0, so subtracting it lands on the latest Sunday. On a
            // Wednesday (3) the start is three days back; on a Sunday it is today.
            DateTime startOfTheWeek = DateTime.Today.AddDays((int)System.DateTime.Today.DayOfWeek * -1);

            for (int i = 0; i < 7; i++)
            {
                DateTime dayOfTheWeek = startOfTheWeek.AddDays(i);

                // The name comes from the enum's ToString, so it is the English member name
                // whatever the culture.
                cls_DaysOfTheWeek_Day newDay = new cls_DaysOfTheWeek_Day()
                {
                    DayOfWeekNo = dayOfTheWeek.DayOfWeek,
                    DayOfWeekName = dayOfTheWeek.DayOfWeek.ToString(),
                };

                Days.Add(newDay);
               
            }


        }

    }

    public class cls_DaysOfTheWeek_Day
    {
        public DayOfWeek DayOfWeekNo { get; set; }

        public String DayOfWeekName { get; set; }
    }
}
