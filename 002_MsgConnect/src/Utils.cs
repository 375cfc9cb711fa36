/*
 * Small helpers used across the library: temporary file names, zeroed byte arrays, little-endian
 * 32-bit conversion, and conversion between DateTime and a double whose integer part counts days
 * and whose fraction is the time of day.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace MsgConnect
{
    public class Utils
    {
        /// <summary>
        /// Uses a new GUID's 36-character text, minus its first two characters and lowercased, as
        /// the name. The name is appended to BasePath directly, so BasePath must end with a
        /// separator, as TTempFileStream.GetFullName ensures.
        /// </summary>
        public static string GetTempFileName(string BasePath)
        {
            Guid g = Guid.NewGuid();
            string s = g.ToString();
            s.Trim();
            s = s.Substring(2, s.Length - 2);
            return BasePath + s.ToLower();
        }
        public static string GetTempDir()/*#returns the location of the temporary folder*/
        {
            return System.IO.Path.GetTempPath();
        }
        /// <summary>
        /// Returns a new array of size zeroed bytes; a negative size throws.
        /// </summary>
        public static byte[] MCMemAlloc(int size)
        {
            return (new byte[size]);
        }
        /// <summary>
        /// Reads four bytes in little-endian order: {0x01, 0x02, 0, 0} gives 0x0201 = 513.
        /// </summary>
        public static UInt32 BytesToUInt32(byte[] Array, int offset)
        {
            return (UInt32)(Array[offset] | Array[offset + 1] << 8 | Array[offset + 2] << 16 | Array[offset + 3] << 24);
        }
        /// <summary>
        /// Uses the same byte order as BytesToUInt32 but returns a signed value, so a top byte of
        /// 0xFF yields a negative number.
        /// </summary>
        public static int BytesToInt32(byte[] Array, int offset)
        {
            UInt32 result = (UInt32)(Array[offset] | Array[offset + 1] << 8 | Array[offset + 2] << 16);
            return ((int)result | Array[offset + 3] << 24);
        }
        public static void UInt32ToBytes(uint value, byte[] Array, int offset)
        {
            Array[offset + 3] = (byte)((uint)value >> 24);
            Array[offset + 2] = (byte)((value & 0xff0000) >> 16);
            Array[offset + 1] = (byte)((value & 0xff00) >> 8);
            Array[offset] = (byte)((uint)value & 0xff);
        }
        /// <summary>
        /// Cumulative days before each month of a non-leap year; entry 12 is the length of the
        /// year.
        /// </summary>
        public static System.Int32[] _afxMonthDays = { 0, 31, 59, 90, 120, 151, 181, 212, 243, 273, 304, 334, 365 };
        /// <summary>
        /// Counts days with the Gregorian leap rules, subtracts the fixed offset 693959, and adds
        /// the time of day as a fraction: noon adds 43200/86400 = 0.5.
        /// </summary>
        public static double FromDateTime(DateTime T)
        {
            int i;
            bool IsLeapYear = (((T.Year & 3) == 0) && ((T.Year % 100 != 0) || (T.Year % 400 == 0)));
            i =  (int) ( T.Year * 365 + (T.Year / 4) - (T.Year / 100) + (T.Year / 400) + _afxMonthDays[T.Month-1] + T.Day );
            // The Year/4 terms already include this year's leap day, which has not happened yet in
            // January or February.
            if (T.Month <= 2)
            {
                if (IsLeapYear)
                    i--;
            }
            i = i - 693959;
            
            double result = (int)i + (((double)T.Millisecond * 0.001) + ((double)T.Minute * 60) + T.Second + ((double)T.Hour * 3600)) / 86400;
            return result;
        }
        /// <summary>
        /// Inverse of FromDateTime. It splits the shifted day count into 400-year cycles of 146097
        /// days, centuries of 36524, 4-year cycles of 1461 and years of 365, tracking whether the
        /// current 4-year cycle starts with a leap year. The time of day comes from ms.
        /// </summary>
        public static DateTime ToDateTime(Int64 days, Int64 ms)
        {
            DateTime result;

            int year, month, day, hour, minute, second;
            Int64 totalDays, totalSeconds, fourYrCycles, centuries,
       fourCenturyCycles, temp, yearInCycle;
            bool leap4 = true;
            totalDays = (int)days + 693959L;
            totalSeconds = (int)(ms / 1000); /* total seconds in date */

            int dayOfWeek = (int)((totalDays - 1) % 7);

            fourCenturyCycles = (int)(totalDays / 146097);
            totalDays = totalDays % 146097;

            centuries = (int)((totalDays - 1) / 36524);
            if (centuries != 0)
            {
                totalDays = (totalDays - 1) % 36524;
                fourYrCycles = (int)((totalDays + 1) / 1461);

                if (fourYrCycles != 0)
                    temp = (int)((totalDays + 1) % 1461);
                else
                {
                    leap4 = false;
                    temp = (int)totalDays;
                }
            }
            else
            {
                fourYrCycles = (int)(totalDays / 1461);
                temp = (int)(totalDays % 1461);
            }

            if (leap4)
            {
                yearInCycle = (temp - 1) / 365;
                if (yearInCycle != 0)
                    temp = (temp - 1) % 365;
            }
            else
            {
                yearInCycle = temp / 365;
                temp = temp % 365;
            }
            year = (int)(fourCenturyCycles * 400 + centuries * 100 + fourYrCycles * 4 + yearInCycle);

            if ((yearInCycle == 0) && leap4 && (temp == 59))
            {
                month = 2;
                day = 29;
            }
            else
            {
                if ((yearInCycle == 0) && leap4 && (temp >= 60))
                    temp--;

                temp++;
                // temp >> 5 estimates the month as the day of the year over 32, which never lands
                // past the right month, and the loop moves forward. For example, day 45 gives
                // month 2, which holds since 45 ≤ 59, so the date is 14 February.
                month = (int)((temp >> 5) + 1);
                while (temp > _afxMonthDays[month])
                {
                    month++;
                }
                day = (int)(temp - _afxMonthDays[month - 1]);
            }

            // Hours are not wrapped at 24, so ms must be less than one day.
            if (totalSeconds == 0)
            {
                hour = minute = second = 0;
            }
            else
            {
                second = (int)((ms / 1000) % 60);
                minute = (int)((ms / 1000 / 60) % 60);
                hour = (int)(ms / 1000 / 3600);
            }
            result = new DateTime(year, month, day, hour, minute, second, (int)(ms - totalSeconds * 1000));

            return result;

        }
        /// <summary>
        /// Splits value into whole days and the fraction in milliseconds: 1.25 gives day 1 and
        /// 21600000 ms, which is 06:00.
        /// </summary>
        public static DateTime ToDateTime(double value)
        {
            return (ToDateTime((int)value, (Int64)(((double)value - (int)value) * 86400000)));
        }
    }
}
