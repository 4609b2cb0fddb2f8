/*
 * Base class for named self-checks. Each subclass reports through an abstract boolean method
 * whether its target is in the expected state, and it can override a verification hook that fails
 * by throwing through Assert. Check turns one subclass into one of three statuses, catching and
 * logging any exception. CheckAll runs several checks, logs a summary grouped by status, and
 * returns the worst status.
 */
using System;
using System.Linq;
using NLog;

namespace IXMEBEX.Edge.Common
{
    public abstract class ObfuscationCheck
    {
        protected ObfuscationCheck()
        {
        }

        /// <summary>
        /// Serves as the dictionary key in CheckAll and as ToString, so names must be unique among
        /// checks run together.
        /// </summary>
        public abstract string FriendlyName { get; }

        public static ObfuscationStatus CheckAll(ILogger log, params ObfuscationCheck[] obfuscationChecks)
        {
            if (obfuscationChecks.Length == 0)
                return ObfuscationStatus.ObfuscationOk;

            // ToDictionary throws ArgumentException on duplicate FriendlyName values. Every Check
            // runs here, before any summary is logged.
            var statusDict = obfuscationChecks.ToDictionary(key => key.FriendlyName, value => value.Check(log));

            if (statusDict.All(x => x.Value == ObfuscationStatus.ObfuscationOk))
            {
                log.Debug("Obfuscation OK: " + string.Join(", ", statusDict.Keys));
            }
            else
            {
                var broken = statusDict.Where(x => x.Value == ObfuscationStatus.ObfuscationBroken);
                if (broken.Any())
                    log.Error("OBFUSCATION PROBLEMS DETECTED IN " + string.Join(", ", broken.Select(x => x.Key)));
                var notObfuscated = statusDict.Where(x => x.Value == ObfuscationStatus.NotObfuscated);
                if (notObfuscated.Any())
                    log.Error("RELEASE BUILD CONTAINS NON-OBFUSCATED ASSEMBLIES: " +
                              string.Join(", ", notObfuscated.Select(x => x.Key)));
            }

            // Max picks the worst result because the status enum is declared in order of severity,
            // from success to the failure status for exceptions. Reordering its members changes
            // which status wins.
            return statusDict.Values.Max();
        }

        protected abstract bool IsObfuscated();

        /// <summary>
        /// The hook runs only after the abstract method returns true, and a false result returns
        /// the middle status. An exception from either call is logged and reported as the last
        /// status.
        /// </summary>
        public ObfuscationStatus Check(ILogger logger)
        {
            try
            {
                if (!IsObfuscated())
                    return ObfuscationStatus.NotObfuscated;
                IsObfuscationWorking();
                return ObfuscationStatus.ObfuscationOk;
            }
            catch (Exception ex)
            {
                logger.Error(string.Format("Obfuscation failure in {0}: {1}", FriendlyName, ex));
                return ObfuscationStatus.ObfuscationBroken;
            }
        }

        public override string ToString()
        {
            return FriendlyName;
        }

        /// <summary>
        /// Does nothing by default, so a subclass that does not override it passes whenever the
        /// abstract method returns true.
        /// </summary>
        protected virtual void IsObfuscationWorking()
        {
        }

        /// <summary>
        /// Throws the nested exception on a false condition; Check catches it and maps it to the
        /// failure status.
        /// </summary>
        protected void Assert(bool condition, string errorMessage)
        {
            if (!condition)
                throw new ObfuscationException(errorMessage);
        }

        #region Nested type: ObfuscationException
#pragma warning disable MA0048 // File name must match type name
        public class ObfuscationException : Exception
        {
            public ObfuscationException(string message)
                : base(message)
            {
            }
        }
#pragma warning restore MA0048
        #endregion

        #region Nested type: ObfuscationStatus
#pragma warning disable MA0048 // File name must match type name
        /// <summary>
        /// CheckAll compares these members with Max, so their declared order matters.
        /// </summary>
        public enum ObfuscationStatus
        {
            ObfuscationOk,
            NotObfuscated,
            ObfuscationBroken
        }
#pragma warning restore MA0048
        #endregion
    }
}
