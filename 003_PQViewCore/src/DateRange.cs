using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace PQView.Core
{
    /// <summary>
    /// Class used to define time based ranges that are dynamically calculated
    /// </summary>
    [DataContract()]
    public class DateRange : IComparable<DateRange>
    {

        /// <summary>
        /// Enumeration defining date interval types
        /// </summary>
        public enum DateRangeType
        {
            /// <summary>
            /// All data in time range
            /// </summary>
            FullRange = 0,
            /// <summary>
            /// Starting from date
            /// </summary>
            From = 1,
            /// <summary>
            /// Up until the given date
            /// </summary>
            To = 2,
            /// <summary>
            /// From-To range
            /// </summary>
            FromTo = 3,


            /// <summary>
            /// Today
            /// </summary>
            Today = 10,
            /// <summary>
            /// Last 7 days
            /// </summary>
            ThisWeek = 11,
            /// <summary>
            /// Last 30 days
            /// </summary>
            ThisMonth = 12,
            /// <summary>
            /// Last 90 days
            /// </summary>
            ThisQuarter = 13,
            /// <summary>
            /// Last 365 days
            /// </summary>
            ThisYear = 14,

            /// <summary>
            /// Yesterday
            /// </summary>
            Yesterday = 100,
            /// <summary>
            /// Period before last one ThisWeek
            /// </summary>
            LastWeek = 101,
            /// <summary>
            /// Period before last one ThisMonth
            /// </summary>
            LastMonth = 102,
            /// <summary>
            /// Period before last one ThisQuarter
            /// </summary>
            LastQuarter = 103,
            /// <summary>
            /// Period before last one ThisYear
            /// </summary>
            LastYear = 104,

            /// <summary>
            /// Previous N Days 
            /// </summary>
            LastNDays = 201,
            /// <summary>
            /// Last N Weeks
            /// </summary>
            LastNWeeks = 202,
            /// <summary>
            /// Last N Months
            /// </summary>
            LastNMonths = 203,
            /// <summary>
            /// Last N Quarters
            /// </summary>
            LastNQuarters = 204,
            /// <summary>
            /// Last N Years
            /// </summary>
            LastNYears = 205,
        }

        #region INTERNAL CLASS PROPERTIES

        /// <summary>
        /// Range type
        /// </summary>
        [DataMember()]
        public DateRangeType Type { get; set; }

        /// <summary>
        /// Holds the date where the data range starts from, if overrided it specifies the boundary of the dynamic range
        /// </summary>
        [DataMember()]
        public DateTime From { get; set; }

        /// <summary>
        /// Holds the date where the data range ends, if overrided it specifies the boundary of the dynamic range
        /// </summary>
        [DataMember()]
        public DateTime To { get; set; }

        /// <summary>
        /// For types that need more info
        /// </summary>
        [DataMember()]
        public int N { get; set; }

        #endregion

        protected DateTime pFrom = DateTime.MaxValue;
        protected DateTime pTo = DateTime.MaxValue;

        #region CONSTRUCTORS / DESTRUCTORS
        /// <summary>
        /// Initializes an empty object
        /// </summary>
        public DateRange() { }

        /// <summary>
        /// Initializes the object as a From-To range
        /// </summary>
        /// <param name="_From">Start of the range</param>
        /// <param name="_To">End of the range</param>
        public DateRange(DateTime _From, DateTime _To)
        {
            this.Type = DateRangeType.FromTo;
            pFrom = _From;
            pTo = _To;
            From = _From;
            To = _To;
            N = 0;
            
        }
        #endregion

        #region FUNCTIONS

        #region TO DATES
        /// <summary>
        /// Holds the date where the data range starts, calculated from the range definition
        /// </summary>
        public DateTime FromDate
        {
            get
            {
                ToDates(ref pFrom, ref pTo);
                return pFrom;
            }
        }

        /// <summary>
        /// Holds the date where the data range ends, if overrided it specifies the boundary of the dynamic range
        /// </summary>
        public DateTime ToDate
        {
            get
            {
                ToDates(ref pFrom, ref pTo);
                return pTo;
            }
        }

        /// <summary>
        /// Converts the DateRange to concrete Dates, the Object properties From,To, and Type 
        /// </summary>
        public void ToDates(ref DateTime _fromDyn, ref DateTime _toDyn, bool OnlyPrevious = false)
        {
            _fromDyn = From.Date;
            _toDyn = To.Date;

            int n = N;
            // for relative types ignore N: the current period (Today counts no day back), or the
            // one period before it
            if ((int)Type >= 10 && (int)Type < 100)
            {
                n = (Type == DateRangeType.Today) ? 0 : 1;
            }
            else if ((int)Type >= 100 && (int)Type < 200)
            {
                n = 1;
                OnlyPrevious = true;
            }

            var now = DateTime.Now.Date;
            if (_toDyn > now) _toDyn = now;
            if (_fromDyn > now) _fromDyn = now;




            switch (Type)
            {
                
                case DateRangeType.FullRange:
                    _fromDyn = DateTime.MinValue.Date;
                    _toDyn = DateTime.MaxValue.Date;
                    break;
                case DateRangeType.From:
                    _toDyn = now;
                    if (_fromDyn > _toDyn) _fromDyn = _toDyn;
                    break;
                case DateRangeType.To:
                    _fromDyn = new DateTime(2000, 1, 1);
                    break;
                case DateRangeType.FromTo:
                    if (_fromDyn > _toDyn) _fromDyn = _toDyn;
                    break;

                // relative ranges (standard)
                case DateRangeType.Today:
                case DateRangeType.Yesterday:
                case DateRangeType.LastNDays:
                    _fromDyn = now.AddDays(-n);
                    _toDyn = OnlyPrevious ? now.AddDays(-1) : now;
                    break;
                case DateRangeType.ThisWeek:
                case DateRangeType.LastWeek:
                case DateRangeType.LastNWeeks:  // FIRST DAY OF THE WEEK MONDAY
                    if (OnlyPrevious)   // take the last week
                    {   // convert now to monday
                        int days; 
                        days = (7 - ((int)now.DayOfWeek)) % 7;  // days to invert to monday
                        _toDyn = now.AddDays(days - 7);
                        _fromDyn = (_toDyn.AddDays(1- 7 * n));
                    }
                    else
                    {
                        int days;
                        days = ((7 - ((int)now.DayOfWeek)) % (7)) + 1;
                        _toDyn = now;
                        _fromDyn = (_toDyn.AddDays(days - 7 * n));
                    }
                    break;
                case DateRangeType.ThisMonth:
                case DateRangeType.LastMonth:
                case DateRangeType.LastNMonths:
                    if (OnlyPrevious)
                    {
                        _toDyn = now.AddDays(0 - now.Day);
                        _fromDyn = _toDyn.AddDays(1 - _toDyn.Day).AddMonths(1 - n);
                    }
                    else
                    {
                        _toDyn = now;
                        _fromDyn = now.AddDays(1 - now.Day).AddMonths(1 - n); // on the first of the this month
                    }
                    break;
                case DateRangeType.ThisYear:
                case DateRangeType.LastYear:
                case DateRangeType.LastNYears:
                    if (OnlyPrevious)
                    {
                        _toDyn = now.AddDays(0 - now.DayOfYear);
                        _fromDyn = _toDyn.AddYears(-n).AddDays(1);
                    }
                    else
                    {
                        _toDyn = now;
                        _fromDyn = now.AddDays(1 - now.DayOfYear).AddYears(1 - n);
                    }
                    break;
                case DateRangeType.LastNQuarters:
                case DateRangeType.LastQuarter:
                case DateRangeType.ThisQuarter:
                    DateTime quarterStart = now.AddDays(1 - now.Day).AddMonths(-((now.Month - 1) % 3));
                    if (OnlyPrevious)
                    {
                        _toDyn = quarterStart.AddDays(-1);
                        _fromDyn = quarterStart.AddMonths(-3 * n);
                    }
                    else
                    {
                        _toDyn = now;
                        _fromDyn = quarterStart.AddMonths(3 - 3 * n); // on the first of this quarter
                    }
                    break;
            }

            // make sure time is ignored
            _fromDyn = _fromDyn.Date;
            _toDyn = _toDyn.Date;
            
        }
        #endregion

        public TimeSpan Delta { get { return To.Subtract(From); } }

        /// <summary>
        /// in-place merge of date ranges contained in the list (works on concretized ranges)
        /// IMPORTANT: date ranges are inclusive, don't try to merge (1/1/2017, 2/1/2017) but use (1/1/2017, 1/31/2017)
        /// </summary>
        /// <returns>Copy of input list merged</returns>
        public static List<DateRange> Merge(List<DateRange> input, TimeSpan? limit = null)
        {
            List<DateRange> result;
            DateRange first;
            try
            {
                if (input == null || input.Count == 0) return null;
                result = new List<DateRange>();
                input.Sort();

                first = input[0];
                for (int i = 0; i < input.Count; i++)
                {
                    if (input[i].FromDate > first.ToDate)
                    {
                        if (first.To != DateTime.MinValue)
                            result.Add(first);
                        first = new DateRange() { Type = DateRangeType.FromTo, To = input[i].To, From = input[i].From };
                    }
                    else if (input[i].ToDate > first.To)
                    {
                        first.To = input[i].ToDate;
                    }

                    if (i == input.Count - 1)
                        result.Add(first);
                }

                if (limit == null || limit.Value.TotalSeconds == 0) return result;
                // split the large ranges into smaller ones without overlaps (+1)
                DateTime _1, _2;
                bool Done = false;
                List<DateRange> splitInputW = new List<DateRange>();

                foreach (var d in result)
                {
                    if (d.Delta <= limit)   // small enough just add it
                    {
                        splitInputW.Add(d);
                        continue;
                    }

                    // split it
                    _1 = d.From;
                    Done = false;

                    while (!Done)
                    {
                        _2 = _1.Add(limit.Value);
                        if (_2 >= d.To)
                        {
                            _2 = d.To;
                            Done = true;
                        }

                        splitInputW.Add(new DateRange(_1, _2));
                        _1 = _2;
                    }
                }
                return splitInputW;
            }
            catch { }
            return null;
        }


        int IComparable<DateRange>.CompareTo(DateRange obj)
        {
            if (obj == null)
                return 1;
            var value1 = this.FromDate.CompareTo(obj.FromDate);

            if (value1 == 0)
                return this.ToDate.CompareTo(obj.ToDate);


            return value1;
        }

        /// <summary>
        /// Returns string rep for quick debugging
        /// </summary>
        public override string ToString()
        {
            return string.Format("{0}-{1} [{2}]", FromDate.ToShortDateString(), ToDate.ToShortDateString(), Enum.GetName(typeof(DateRangeType), Type));
        }

        /// <summary>
        /// True if the child range is part of this instance of DateRange
        /// </summary>
        /// <returns></returns>
        public bool Contains(DateRange dr)
        {
            if (dr == null)
                return false;
            return this.ToDate >= dr.ToDate && this.FromDate <= dr.FromDate;
        }


        #endregion

        public static bool DateIsInRange(DateTime d, DateTime rangeStart, DateTime rangeEnd)
        {
            return (d >= rangeStart) & (d <= rangeEnd);
        }

        public static bool DateRangesOverlap(DateTime r1Start, DateTime r1End, DateTime r2Start, DateTime r2End)
        {
            // check if start/end of any is part of the other range
            if (DateIsInRange(r1Start, r2Start, r2End) || DateIsInRange(r1End, r2Start, r2End) || DateIsInRange(r2Start, r1Start, r1End) || DateIsInRange(r2End, r1Start, r1End))
            {
                return true;
            }
            return false;
            
        }
    }

}
