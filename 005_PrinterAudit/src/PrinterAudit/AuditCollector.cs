/*
 * Fills in one field of printer audit data that is empty, using other readings from the same data,
 * with every field index and threshold taken from EmbeddedData.ReadInt32 lookups. AuditCollector
 * exposes this through IDeviceProbe.TryReadDevice. That method checks for cancellation, runs
 * CalculateTonerTotals on the payload, and logs any exception from the calculation without passing
 * it on. CalculateTonerTotals tries three rules in a fixed order and stops at the first one that
 * writes a value.
 */
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using IXMEBEX.Fallback.Onsite.Common.Models;
using System;
using System.Collections.Generic;
using System.Threading;

namespace PrinterAudit
{
    internal sealed class AuditCollector : IDeviceProbe
    {
        private ILogger logger;

        internal AuditCollector(ILogger logger)
        {
            this.logger = logger;
        }

        /// <summary>
        /// Because the first two rules return as soon as they write, one call assigns at most one
        /// field. A field counts as empty when it is null or holds 0. The int casts assume the
        /// fields hold boxed ints; any other content throws InvalidCastException, which
        /// TryReadDevice catches.
        /// </summary>
        private static void CalculateTonerTotals(PrinterAuditData auditData)
        {
            // Rule one needs two readings that are both present and above their thresholds, plus
            // an empty destination. The destination then becomes their sum; for example, readings
            // of 300 and 200 write 500.
            if (auditData[(AuditField)EmbeddedData.ReadInt32(4551)] != null)
            {
                if ((int)auditData[(AuditField)EmbeddedData.ReadInt32(4555)] > EmbeddedData.ReadInt32(4559))
                {
                    if (auditData[(AuditField)EmbeddedData.ReadInt32(4563)] != null)
                    {
                        if ((int)auditData[(AuditField)EmbeddedData.ReadInt32(4567)] > EmbeddedData.ReadInt32(4571))
                        {
                            if ((auditData[(AuditField)EmbeddedData.ReadInt32(4575)] == null) || ((auditData[(AuditField)EmbeddedData.ReadInt32(4579)] != null) && ((int)auditData[(AuditField)EmbeddedData.ReadInt32(4583)] == 0)))
                            {
                                auditData[(AuditField)EmbeddedData.ReadInt32(4587)] = (int)auditData[(AuditField)EmbeddedData.ReadInt32(4591)] + (int)auditData[(AuditField)EmbeddedData.ReadInt32(4595)];
                                return;
                            }
                        }
                    }
                }
            }

            // Rule two runs only when rule one wrote nothing. If the destination is empty and a
            // single reading is present and above its threshold, that reading is copied, provided
            // a second empty-check also holds.
            if ((auditData[(AuditField)EmbeddedData.ReadInt32(4599)] == null) || ((auditData[(AuditField)EmbeddedData.ReadInt32(4603)] != null) && ((int)auditData[(AuditField)EmbeddedData.ReadInt32(4607)] == 0)))
            {
                if (auditData[(AuditField)EmbeddedData.ReadInt32(4611)] != null)
                {
                    if ((int)auditData[(AuditField)EmbeddedData.ReadInt32(4615)] > EmbeddedData.ReadInt32(4619))
                    {
                        if ((auditData[(AuditField)EmbeddedData.ReadInt32(4623)] == null) || ((auditData[(AuditField)EmbeddedData.ReadInt32(4627)] != null) && ((int)auditData[(AuditField)EmbeddedData.ReadInt32(4631)] == 0)))
                        {
                            auditData[(AuditField)EmbeddedData.ReadInt32(4635)] = (int)auditData[(AuditField)EmbeddedData.ReadInt32(4639)];
                            return;
                        }
                    }
                }
            }

            // Rule three needs two fields to be null, and a stored 0 does not count as null here.
            // It then copies one reading when that reading exceeds its threshold, and it needs no
            // return because it is the last rule.
            if (auditData[(AuditField)EmbeddedData.ReadInt32(4643)] == null)
            {
                if (auditData[(AuditField)EmbeddedData.ReadInt32(4647)] == null)
                {
                    if (auditData[(AuditField)EmbeddedData.ReadInt32(4651)] != null)
                    {
                        if ((int)auditData[(AuditField)EmbeddedData.ReadInt32(4655)] > EmbeddedData.ReadInt32(4659))
                        {
                            auditData[(AuditField)EmbeddedData.ReadInt32(4663)] = (int)auditData[(AuditField)EmbeddedData.ReadInt32(4667)];
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns false only when cancellation is already requested on entry. Every other path,
        /// including a failed calculation, returns true.
        /// </summary>
        bool IDeviceProbe.TryReadDevice(IOnsiteSnmp snmp, string snmpReadCommunity, PrinterAuditData onsitePayload, int timeout, string lastKnownModelNumber, string[] targetedSuppliesOidArray, Dictionary<PrinterAuditHelpers.RuntimeDataFile, byte[]> cachedData, CancellationToken cancellationToken)
        {
            try
            {
                // Checking cancellation first means a cancelled run leaves the payload untouched.
                if (cancellationToken.IsCancellationRequested)
                {
                    logger?.Log((LogLevel)EmbeddedData.ReadInt32(4671), EncodedStrings.DecodeString(12561), Array.Empty<object>());
                    return false;
                }
                // A null payload is skipped rather than treated as an error, so the method still
                // returns true.
                if (onsitePayload != null)
                {
                    CalculateTonerTotals(onsitePayload);
                }
            }
            catch (Exception ex)
            {
                // The exception text is formatted into the logged message, and control then falls
                // through to return true.
                logger?.Log((LogLevel)EmbeddedData.ReadInt32(4679), string.Format(EncodedStrings.DecodeString(10312), ex), Array.Empty<object>());
            }
            return true;
        }
    }
}
