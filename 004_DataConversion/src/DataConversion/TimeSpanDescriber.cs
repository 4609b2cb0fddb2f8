/*
 * Splits a duration in milliseconds into whole days, hours, minutes and seconds, producing a
 * compact text summary and a dictionary with one entry per unit. Every constructor reduces its
 * input to a millisecond count and then calls Init. Init cascades from days downward, with
 * AppendUnit passing each unit's fractional remainder into the next. Time under a second is
 * dropped, and an empty result becomes "0". Exceptions are logged and swallowed.
 */
using IXMEBEX.Edge.Common.Helpers;
using System;
using System.Collections.Generic;

namespace DataConversion
{
    internal class TimeSpanDescriber
    {
        #region Private Data
        private readonly long _timeMilliseconds;
        private Dictionary<string, string> _timeSpan;
        private readonly AppendedLogger _logger = AppendedLogger.GetLogger("EngineCycleData");
        private string formattedString = string.Empty;
        #endregion


        #region Construction
        public TimeSpanDescriber(DateTime endTime, DateTime beginTime)
        {
            try
            {
                // If the end time is earlier than the begin time, the count is negative, no unit
                // reaches 1, and the summary is "0".
                _timeMilliseconds = (endTime.Ticks - beginTime.Ticks) / TimeSpan.TicksPerMillisecond;
            }
            catch (Exception e)
            {
                _logger.Error(e.Message);
                _logger.Trace(() => e.StackTrace);
            }

            Init();
        }
        /// <summary>
        /// The cast truncates the fractional milliseconds of TotalMilliseconds.
        /// </summary>
        public TimeSpanDescriber(TimeSpan timeToConvert) : this((long)timeToConvert.TotalMilliseconds) { }
        public TimeSpanDescriber(long durationInMilliseconds)
        {
            _timeMilliseconds = durationInMilliseconds;
            Init();
        }
        public TimeSpanDescriber(int seconds, long durationInMilliseconds)
          : this(durationInMilliseconds + seconds * 1000L)
        { }
        public TimeSpanDescriber(int minutes, int seconds, long durationInMilliseconds)
          : this(seconds + minutes * 60, durationInMilliseconds)
        { }
        public TimeSpanDescriber(int hours, int minutes, int seconds, long durationInMilliseconds)
          : this(minutes + hours * 60, seconds, durationInMilliseconds)
        { }
        /// <summary>
        /// The chain folds each unit into the next smaller one; e.g. (1, 2, 3, 4, 5) becomes 26
        /// hours, then 1563 minutes, then 93784 seconds, then 93784005 ms.
        /// </summary>
        public TimeSpanDescriber(int days, int hours, int minutes, int seconds, long durationInMilliseconds)
          : this(hours + days * 24, minutes, seconds, durationInMilliseconds)
        { }

        #endregion

        public string Summary { get { return formattedString.Trim(); } }

        public Dictionary<string, string> FormattableObject
        {
            get { return _timeSpan; }
            private set { _timeSpan = value; }
        }

        #region Private Methods

        private void Init()
        {
            try
            {
                formattedString = "";
                // A fresh dictionary on each call means no keys are left over from earlier runs.
                FormattableObject = new Dictionary<string, string>();
                double numDays = TimeSpan.FromMilliseconds(_timeMilliseconds).TotalDays;
                AppendUnit(ref numDays, "D");
                // numDays now holds only the fraction left after AppendUnit subtracted the whole
                // days, so this converts that remainder to hours.
                double numHours = TimeSpan.FromDays(numDays).TotalHours;
                AppendUnit(ref numHours, "H");
                double numMinutes = TimeSpan.FromHours(numHours).TotalMinutes;
                AppendUnit(ref numMinutes, "M");
                double numSeconds = TimeSpan.FromMinutes(numMinutes).TotalSeconds;
                AppendUnit(ref numSeconds, "S");
                // Applies when every unit was below 1; it adds the key "0" with the value "0" so
                // neither output is empty.
                if (string.IsNullOrWhiteSpace(formattedString))
                {
                    FormattableObject.Add("0", "0");
                    formattedString = "0";
                }
            }
            catch (Exception e)
            {
                _logger.Error(e.Message);
                _logger.Trace(() => e.StackTrace);
            }
        }
        /// <summary>
        /// The ref parameter returns the fractional part to the caller, which converts it to the
        /// next unit. Amounts below 1 are left unchanged and nothing is appended.
        /// </summary>
        private void AppendUnit(ref double amount, string unit)
        {
            if (amount >= 1)
            {
                double whole = Math.Floor(amount);
                // Units are pluralised only above 1; e.g. 1 hour gives "H" and key "tH", while 3
                // hours gives "Hs" and key "tHs".
                var label = unit + (whole > 1 ? "s" : "");
                formattedString += string.Format("{0}{1}", whole, label);
                FormattableObject.Add("t" + label, string.Format("{0}", whole));
                amount = amount - whole;
            }
        }

        #endregion
    }
}
