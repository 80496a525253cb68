using System;

namespace PQView.Core
{
    /// <summary>
    /// Calendar intervals of Periods.
    /// </summary>
    public enum IntervalType
    {
        Day,
        Week,
        Month,
        Quarter,
        Year
    }

    /// <summary>
    /// Calendar period helpers
    /// </summary>
    public class Periods
    {
        /// <summary>
        /// First day of the week
        /// </summary>
        public static DayOfWeek firstDayOfWeek = DayOfWeek.Monday;

        /// <summary>
        /// First day in the month
        /// </summary>
        /// <param name="dateTime">Day in the month</param>
        /// <returns>First day in given month</returns>
        public static DateTime FirstDayOfTheMonth(DateTime dateTime)
        {
            return new DateTime(dateTime.Year, dateTime.Month, 1);
        }

        /// <summary>
        /// Last day in the month
        /// </summary>
        /// <param name="dateTime">Day in the month</param>
        /// <returns>Last day in given month</returns>
        public static DateTime LastDayOfTheMonth(DateTime dateTime)
        {
            DateTime prviDanUMjesecu;

            prviDanUMjesecu = new DateTime(dateTime.Year, dateTime.Month, 1);
            return prviDanUMjesecu.AddMonths(1).AddDays(-1);
        }

        /// <summary>
        /// First day in the year
        /// </summary>
        /// <param name="dateTime">Day in the year</param>
        /// <returns>First day in the year</returns>
        public static DateTime FirstDayOfTheYear(DateTime dateTime)
        {
            return new DateTime(dateTime.Year, 1, 1);
        }

        /// <summary>
        /// Las day in the year
        /// </summary>
        /// <param name="dateTime">Day in the year</param>
        /// <returns>Last day in the year</returns>
        public static DateTime LastDayOfTheYear(DateTime dateTime)
        {
            DateTime prviDanUMjesecu;

            prviDanUMjesecu = new DateTime(dateTime.Year, 1, 1);
            return prviDanUMjesecu.AddYears(1).AddDays(-1);
        }
        
        /// <summary>
        /// First day of the quarter
        /// </summary>
        /// <param name="dateTime">Day in quarter</param>
        /// <returns>First day of the quarter</returns>
        public static DateTime FirstDayOfTheQuarter(DateTime dateTime)
        {
            int nQuarter;

            nQuarter = (int)Math.Floor((dateTime.Month-1)/3.0);
            return new DateTime(dateTime.Year, nQuarter * 3 + 1, 1);
        }

        /// <summary>
        /// Last day of the quarter
        /// </summary>
        /// <param name="dateTime">Day in quarter</param>
        /// <returns>Last day of the quarter</returns>
        public static DateTime LastDayOfTheQuarter(DateTime dateTime)
        {
            DateTime dDan;

            dDan = FirstDayOfTheQuarter(dateTime);

            return LastDayOfTheMonth(new DateTime(dDan.Year,dDan.Month + 2, 1));
        }
     
        /// <summary>
        /// First day of the week
        /// </summary>
        /// <param name="dateTime">Day in the wanted week</param>
        /// <param name="prviDan">First day of the week</param>
        /// <returns>First day of the week</returns>
        public static DateTime FirstDayOfTheWeek(DateTime dateTime, System.DayOfWeek prviDan)
        {   
            int nDan;
            

            nDan = (int)dateTime.DayOfWeek >= (int)prviDan ? ((int)dateTime.DayOfWeek - (int)prviDan) : ((int)dateTime.DayOfWeek - (int)prviDan  + 7);
            return dateTime.AddDays(-nDan);
        }

        /// <summary>
        /// Last day of the week
        /// </summary>
        /// <param name="dateTime">Day in the wanted week</param>
        /// <param name="prviDan">First day of the week</param>
        /// <returns>Last day of the week</returns>
        public static DateTime LastDayOfTheWeek(DateTime dateTime, System.DayOfWeek prviDan)
        {
            int nDan;
            DateTime dDan;

            nDan = (int)dateTime.DayOfWeek >= (int)prviDan ? ((int)dateTime.DayOfWeek - (int)prviDan) : ((int)dateTime.DayOfWeek - (int)prviDan  + 7);
            dDan = dateTime.AddDays(-nDan);
            return dDan.AddDays(6);
        }

        /// <summary>
        /// First day in the interval of given type
        /// </summary>
        /// <param name="intervalType">Interval type</param>
        /// <param name="dateTime">The day</param>
        /// <returns>First day in the interval</returns>
        public static DateTime FirstDayOfTheInterval(IntervalType intervalType, DateTime dateTime)
        {
            switch(intervalType)
            {
            case IntervalType.Day:
                return dateTime.Date;

            case IntervalType.Week:
                return Periods.FirstDayOfTheWeek(dateTime, Periods.firstDayOfWeek);

            case IntervalType.Month:
                return Periods.FirstDayOfTheMonth(dateTime);

            case IntervalType.Quarter:
                return Periods.FirstDayOfTheQuarter(dateTime);

            case IntervalType.Year:
                return Periods.FirstDayOfTheYear(dateTime);

            default:
                return dateTime.AddMilliseconds(0);
            }
        }

        /// <summary>
        /// Add 'x' number of intervals to the date given
        /// Added a function because Monthes can't be added as litteral days, each having different amount of days
        /// </summary>
        /// <param name="dateTime">The date.</param>
        /// <param name="intervalType">Type of the interval.</param>
        /// <param name="n">Number of intervals to add.</param>
        /// <returns>New date</returns>
        public static DateTime AddIntervals(DateTime dateTime, IntervalType intervalType, int n)
        {
            switch (intervalType)
            {
                case IntervalType.Day:
                    return dateTime.AddDays(n);

                case IntervalType.Week:
                    return dateTime.AddDays(n * 7);

                case IntervalType.Month:
                    return dateTime.AddMonths(n);

                case IntervalType.Quarter:
                    return dateTime.AddMonths(n * 3);

                case IntervalType.Year:
                    return dateTime.AddYears(n);

                default:
                    return dateTime.AddDays(0);
            }
        }

        /// <summary>
        /// Vraca prvi dan intervala tipa 'intervalType' u kom se nalazi datum 'dateTime',
        /// Nepotpuni intervali se izbacuju.  (Ako se prva nedelja 2007 sastoji od tri dana na 
        /// pr. 30.12-1.1. smatra se da je ona u 2006 godini.)
        /// </summary>
        /// <param name="intervalType">Tip intervala 'IGodina','IMjesec', ...</param>
        /// <param name="dateTime">Datum</param>
        /// <returns></returns>
        public static DateTime FirstDayOfTheFullInterval(IntervalType intervalType, DateTime dateTime)
        {
   
            // to je zadnji datum do kad traje interval
            DateTime _LastDayOfInterval = LastDayOfTheInterval(intervalType, dateTime, dateTime);
            DateTime _FirstDayOfInterval = FirstDayOfTheInterval(intervalType, dateTime);
            

            if (dateTime.Subtract(_FirstDayOfInterval).TotalDays > (_LastDayOfInterval.Subtract(dateTime).TotalDays + 1))
            {
                return _LastDayOfInterval.AddDays(1);
            }
            
            return _FirstDayOfInterval;
        }

        /// <summary>
        /// Vraca zadnji dan intervala tipa 'intervalType' u kome se nalazi datum 'dateTime',
        /// ako se interval ne zavrsava datumom 'dateTime' vraca zadnji dan pretohodnog intervala
        /// Nepotpuni intervali se izbacuju. (Ako posljednja nedelja 2007 se sastoji od tri dana na 
        /// pr. 30.12-01.01. smatra se da je ona u 2006 godini.)
        /// </summary>
        /// <param name="intervalType">Type of the interval.</param>
        /// <param name="dateTime">The date time.</param>
        /// <returns></returns>
        public static DateTime LastDayOfTheFullInterval(IntervalType intervalType, DateTime dateTime)
        {
            return FirstDayOfTheFullInterval(intervalType, dateTime.AddDays(1)).AddDays(-1);
        }

        /// <summary>
        /// Za prosljedeni datum vrati zadnji dan u intervalu tipa 'intervalType'.
        /// Za intervalType = IGodina, dDan = 12.07.2007.00:00:00 vratiture 31.12.2007. 00:00:00
        /// </summary>
        /// <param name="intervalType">Tip intervala.</param>
        /// <param name="dateTime">Datum.</param>
        /// <param name="dateKraj">Datum vracen za ostale tipove intervala.</param>
        /// <returns></returns>
        public static DateTime LastDayOfTheInterval(IntervalType intervalType, DateTime dateTime, DateTime dateKraj)
        {
            switch (intervalType)
            {
                case IntervalType.Day:
                    return dateTime.AddMilliseconds(0);

                case IntervalType.Week:
                    return Periods.LastDayOfTheWeek(dateTime, Periods.firstDayOfWeek);

                case IntervalType.Month:
                    return Periods.LastDayOfTheMonth(dateTime);

                case IntervalType.Quarter:
                    return Periods.LastDayOfTheQuarter(dateTime);

                case IntervalType.Year:
                    return Periods.LastDayOfTheYear(dateTime);

                default:
                    return dateKraj.AddMilliseconds(0);
            }
        }

        /// <summary>
        /// Vraca broj intervala tipa 'intervalType' koji se nalaze u intervalu (periodu) omedjenim datumima
        /// 'dOd' i 'dDo'
        /// </summary>
        /// <param name="intervalType">Tip intervala</param>
        /// <param name="dOd">Prvi dan perioda</param>
        /// <param name="dDo">Prvi dan nakon zavrsetka perioda</param>
        /// <returns></returns>
        public static int IntervalsInPeriod(IntervalType intervalType, DateTime dOd, DateTime dDo)
        {
            int nIntervala = 0;
            DateTime dPrviDanIntervalaKojiSadrziDatum = FirstDayOfTheInterval(intervalType, dOd);
            if (dPrviDanIntervalaKojiSadrziDatum < dOd)
                dPrviDanIntervalaKojiSadrziDatum = LastDayOfTheInterval(intervalType,
                                                                        dPrviDanIntervalaKojiSadrziDatum, dDo).AddDays(1);

            while (dPrviDanIntervalaKojiSadrziDatum < dDo)
            {
                nIntervala++;
                dPrviDanIntervalaKojiSadrziDatum = LastDayOfTheInterval(intervalType,
                                                                        dPrviDanIntervalaKojiSadrziDatum, dDo).AddDays(1);
            }

            return nIntervala;
        }

        /// <summary>
        /// Vraca (u nBrojPerioda) koliki je to interval opisanog tipa u datoj godini podatka o 
        /// navedenom datumu. (Za diperiodom kada pocinje prva preostala godina se preskace.)
        /// </summary>
        /// <param name="intervalType"></param>
        /// <param name="dOd"></param>
        /// <param name="nPeriod"></param>
        /// <param name="nGodina"></param>
        public static void IntervalInTheYear(IntervalType intervalType, DateTime dOd, ref int nPeriod, ref int nGodina)
        {
            nGodina = dOd.Year;
            DateTime dPrviDanIntervala = FirstDayOfTheInterval(intervalType, dOd);
            DateTime dZadnjiDanIntervala = LastDayOfTheInterval(intervalType, dOd, dOd);
            //  Da li se interval sastoji od dana iz dvije razlicite godine
            if (dPrviDanIntervala.Year != dZadnjiDanIntervala.Year) {
                nGodina = dPrviDanIntervala.Year;
                DateTime dDanUGodini = LastDayOfTheYear(dPrviDanIntervala);
                // Ako je veci dio intervala u slj.godini
                if (dZadnjiDanIntervala.Subtract(dDanUGodini).TotalDays > dDanUGodini.Subtract(dPrviDanIntervala).TotalDays)
                    nGodina++;
            }

            dPrviDanIntervala = FirstDayOfTheFullInterval(intervalType, new DateTime(nGodina, 1, 1));
            nPeriod = IntervalsInPeriod(intervalType, dPrviDanIntervala, FirstDayOfTheInterval(intervalType, dOd.Date)) + 1;
        }

        private bool LeapYear(int god)
        {
            return (god % 4 == 0) && (god % 100 != 0) || (god % 400 == 0);
        }
        
        /// <summary>
        /// Vraca u kojoj sedmisci (srijedi) za datum u periodu od pocetka do kraja.
        /// Uzimaju se u obz. i nepotpune sedmice.
        /// </summary>
        /// <param name="dDan">Datum.</param>
        /// <param name="dStart">Pocetak perioda.</param>
        /// <param name="dKraj">Kraj perioda.</param>
        /// <returns>-1 unfit</returns>
        public static int WeekInPeriod(DateTime dDan, DateTime dStart, DateTime dKraj)
        {
            try
            {
                if (dDan < dStart)
                    return -1;
                // prvi dan sedmice u kojoj je pocetak perioda
                DateTime dPrviDanSedm = FirstDayOfTheWeek(dStart, Periods.firstDayOfWeek);
                return (int)Math.Floor((dDan.Subtract(dStart).Days) / 7.0) + 1;
            }catch {
                return -1;
            }

        }

        /// <summary>
        /// Za dati datum vraca u kojoj je to srijedi.
        /// </summary>
        /// <param name="dDan">Datum.</param>
        public static int WeekInTheYear(DateTime dDan, bool bProvjeriNegativno = false)
        {         
            // prvi dan sedmice u kojoj je 4 januar
            DateTime dStart = FirstDayOfTheWeek(new DateTime(dDan.Year, 1, 4), Periods.firstDayOfWeek);

            DateTime dKraj = new DateTime(dDan.Year, 12, 31);
            
            int nresult = WeekInPeriod(dDan, dStart, dKraj);

            // workaround for issue of Weeks calculating into previous year
            // this means that starting from weekstart (Monday), it will calculate the week from
            // dates in the previous year where it is actually in the same year
            if (nresult < 1 && bProvjeriNegativno)
            {   // calculate the limit, should be max 53, and recaclulate
                dStart = FirstDayOfTheWeek(new DateTime(dDan.Year-1, 1, 4), Periods.firstDayOfWeek);
                dKraj = new DateTime(dDan.Year, 12, 31);
                nresult = WeekInPeriod(dDan, dStart, dKraj);
            }


            return nresult;
        }

        /// <summary>
        /// Kolio ima intervala tipa intervalType u intervalu tip. bigIntervalType koji poceije u datom datumu.
        /// </summary>
        /// <param name="intervalType"></param>
        /// <param name="bigIntervalType"></param>
        /// <param name="dOd"></param>
        /// <returns></returns>
        public static int IntervalsInInterval(IntervalType intervalType, IntervalType bigIntervalType, DateTime dOd)
        {
            switch (bigIntervalType)
            {
                case IntervalType.Day:
                    return IntervalsInPeriod(intervalType, dOd, dOd.AddDays(1));

                case IntervalType.Week:
                    return IntervalsInPeriod(intervalType, dOd, dOd.AddDays(7));

                case IntervalType.Month:
                    return IntervalsInPeriod(intervalType, dOd, dOd.AddMonths(1));

                case IntervalType.Quarter:
                    return IntervalsInPeriod(intervalType, dOd, dOd.AddMonths(12/4));

                case IntervalType.Year:
                    return IntervalsInPeriod(intervalType, dOd, dOd.AddYears(1));
          
                default:
                    return IntervalsInPeriod(intervalType, dOd, dOd.AddDays(7));
            }

        }
    }
    
}
