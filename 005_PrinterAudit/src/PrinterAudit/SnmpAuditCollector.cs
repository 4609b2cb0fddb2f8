/*
 * Post-processes printer counters already stored in a PrinterAuditData, filling gaps, cleaning
 * values and reconciling totals. TryReadDevice is the entry point: unless cancelled, it runs
 * FillMissingCounter for each group in CounterGroups, then ApplyModelCorrections,
 * SanitizeCounters, AddScannerPages and ReconcileTotals, and each step changes the same auditData
 * instance in place. GetCounter, SetCounter and AddToCounter are the shared helpers that read
 * absent counters as a default, avoid creating zero entries and add to fields. AddScannerPages is
 * the only step that queries the device, through ReadCounterValue.
 */
using IXMEBEX.Fallback.Onsite.Common;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using IXMEBEX.Fallback.Onsite.Common.Models;
using AuditExport;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;

namespace PrinterAudit
{
	public sealed partial class SnmpAuditCollector : IDeviceProbe
	{
		/// <summary>
		/// The logger is the only instance state; TryReadDevice uses it for the cancellation and
		/// failure messages.
		/// </summary>
		internal SnmpAuditCollector(ILogger logger)
		{
			this.EventLogger = logger;
		}

		/// <summary>
		/// Derives at most one missing counter in a group from the others. It counts entries that
		/// are null or equal an embedded marker value, remembering the last index of each kind.
		/// When the gap count matches the expected count, the gap is computed from the remaining
		/// fields and written only if it passes a threshold.
		/// </summary>
		private static void FillMissingCounter(PrinterAuditData auditData, AuditField[] fields)
		{
			AuditField[] array = fields;
			for (int i = EmbeddedData.ReadInt32(3951); i < array.Length; i += EmbeddedData.ReadInt32(3955))
			{
				AuditField auditField = array[i];
				if (!auditData.IsSupported(auditField))
				{
					// One unsupported field among those visited abandons the whole group and
					// leaves auditData untouched.
					return;
				}
			}
			int num = EmbeddedData.ReadInt32(3959);
			uint num2 = (uint)EmbeddedData.ReadInt32(3963);
			int num3 = EmbeddedData.ReadInt32(3967);
			uint num4 = (uint)EmbeddedData.ReadInt32(3971);
			for (int j = EmbeddedData.ReadInt32(3975); j < fields.Length; j += EmbeddedData.ReadInt32(3991))
			{
				// The last null index wins, so with several gaps only the highest index is ever a
				// candidate.
				object obj = auditData[fields[j]];
				if (obj == null)
				{
					num = j;
					num2 += (uint)EmbeddedData.ReadInt32(3979);
				}
				else
				{
					// Equals compares against a boxed int, so a stored value of another numeric
					// type never counts as a marker.
					if (obj.Equals(EmbeddedData.ReadInt32(3983)))
					{
						num3 = j;
						num4 += (uint)EmbeddedData.ReadInt32(3987);
					}
				}
			}
			// Marker-valued entries stand in as the gap only when no entry is null, so real nulls
			// take priority.
			if (num2 == 0U && (int)num4 == EmbeddedData.ReadInt32(3995))
			{
				num2 = num4;
				num = num3;
			}
			if ((int)num2 == EmbeddedData.ReadInt32(3999))
			{
				int num5 = EmbeddedData.ReadInt32(4003);
				for (int k = EmbeddedData.ReadInt32(4007); k < fields.Length; k += EmbeddedData.ReadInt32(4011))
				{
					if (k != num)
					{
						// The unboxing cast needs each summed field to hold a boxed int; a null or
						// other type throws, and TryReadDevice's inner catch then skips every
						// later step.
						num5 += (int)auditData[fields[k]];
					}
				}
				int num6;
				// A gap at index 0 becomes the sum of the rest; any other gap becomes the field at
				// an embedded index minus that sum.
				if (num == 0)
				{
					num6 = num5;
				}
				else
				{
					num6 = (int)auditData[fields[EmbeddedData.ReadInt32(4015)]] - num5;
				}
				// A result at or below the embedded threshold is discarded and the gap stays as it
				// was.
				if (num6 > EmbeddedData.ReadInt32(4019))
				{
					auditData[fields[num]] = num6;
				}
			}
		}

		/// <summary>
		/// Cancellation is checked only once, before any work. The inner catch keeps a partly
		/// processed auditData when a step fails; the outer catch logs anything else. The normal
		/// path and the outer catch return the same embedded value.
		/// </summary>
		bool IDeviceProbe.TryReadDevice(IOnsiteSnmp snmp, string oidPrefix, PrinterAuditData auditData, int timeout, string deviceModel, string[] communities, Dictionary<PrinterAuditHelpers.RuntimeDataFile, byte[]> runtimeFiles, CancellationToken cancellationToken)
		{
			bool result;
			try
			{
				bool isCancellationRequested = cancellationToken.IsCancellationRequested;
				if (isCancellationRequested)
				{
					this.EventLogger.Log((LogLevel)EmbeddedData.ReadInt32(4023), EncodedStrings.DecodeString(12341), new object[0]);
					result = EmbeddedData.ReadInt32(4027) != 0;
				}
				else
				{
					if (auditData != null)
					{
						try
						{
							// The foreach casts each queued item to AuditField[]; groups are
							// filled before corrections and sanitizing, so those steps see the
							// derived values.
							foreach (AuditField[] fields in CounterGroups)
							{
								SnmpAuditCollector.FillMissingCounter(auditData, fields);
							}
							this.ApplyModelCorrections(auditData);
							SnmpAuditCollector.SanitizeCounters(auditData);
							// Scanner pages are added before ReconcileTotals so the reconciled
							// totals include them.
							this.AddScannerPages(snmp, oidPrefix, auditData, deviceModel);
							this.ReconcileTotals(auditData);
						}
						catch (Exception)
						{
						}
					}
					result = EmbeddedData.ReadInt32(4035) != 0;
				}
			}
			catch (Exception ex)
			{
				this.EventLogger.Log((LogLevel)EmbeddedData.ReadInt32(4031), string.Format(EncodedStrings.DecodeString(10312), ex), new object[0]);
				result = EmbeddedData.ReadInt32(4035) != 0;
			}
			return result;
		}

		/// <summary>
		/// Reads sixteen counters, treating absent ones as GetCounter's default, and builds three
		/// component sums; num5 feeds both of the first two. A total below its sum is raised to it
		/// only if IsSumConsistent accepts the total against the listed parts.
		/// </summary>
		private void ReconcileTotals(PrinterAuditData auditData)
		{
			int num = this.GetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4039));
			int num2 = this.GetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4043));
			int num3 = this.GetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4047));
			int num4 = this.GetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4051));
			int num5 = this.GetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4055));
			int num6 = this.GetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4059));
			int num7 = this.GetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4063));
			int num8 = this.GetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4067));
			int num9 = this.GetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4071));
			int num10 = this.GetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4075));
			int num11 = this.GetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4079));
			int num12 = this.GetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4083));
			int num13 = this.GetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4087));
			int num14 = this.GetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4091));
			int num15 = this.GetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4095));
			int num16 = this.GetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4099));
			// For parts 10, 20, 30, 0 and 5 the sum is 65; a stored total of 60 becomes 65 if
			// IsSumConsistent agrees, while a total of 70 stays as it is.
			int num17 = num6 + num2 + num3 + num4 + num5;
			int num18 = num11 + num8 + num9 + num10 + num5;
			int num19 = num16 + num13 + num14 + num15;
			if (num < num17)
			{
				int[] array = new int[EmbeddedData.ReadInt32(4103)];
				array[EmbeddedData.ReadInt32(4107)] = num2;
				array[EmbeddedData.ReadInt32(4111)] = num3;
				array[EmbeddedData.ReadInt32(4115)] = num4;
				array[EmbeddedData.ReadInt32(4119)] = num5;
				array[EmbeddedData.ReadInt32(4123)] = num6;
				if (this.IsSumConsistent(num, array))
				{
					num = num17;
				}
			}
			if (num7 < num18)
			{
				int[] array2 = new int[EmbeddedData.ReadInt32(4127)];
				array2[EmbeddedData.ReadInt32(4131)] = num11;
				array2[EmbeddedData.ReadInt32(4135)] = num8;
				array2[EmbeddedData.ReadInt32(4139)] = num9;
				array2[EmbeddedData.ReadInt32(4143)] = num10;
				array2[EmbeddedData.ReadInt32(4147)] = num5;
				if (this.IsSumConsistent(num7, array2))
				{
					num7 = num18;
				}
			}
			if (num12 < num19)
			{
				int[] array3 = new int[EmbeddedData.ReadInt32(4151)];
				array3[EmbeddedData.ReadInt32(4155)] = num16;
				array3[EmbeddedData.ReadInt32(4159)] = num13;
				array3[EmbeddedData.ReadInt32(4163)] = num14;
				array3[EmbeddedData.ReadInt32(4167)] = num15;
				if (this.IsSumConsistent(num12, array3))
				{
					num12 = num19;
				}
			}
			// All three totals are written only when the first equals the sum of the other two;
			// otherwise none is stored, even ones IsSumConsistent approved.
			if (num == num7 + num12)
			{
				this.SetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4171), num);
				this.SetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4175), num7);
				this.SetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4179), num12);
			}
		}

		protected int GetCounter(PrinterAuditData auditData, AuditField field)
		{
			// An absent counter reads as an embedded default; a present value that is not a boxed
			// int makes the cast throw.
			return (int)((auditData[field] == null) ? EmbeddedData.ReadInt32(4259) : auditData[field]);
		}

		protected void SetCounter(PrinterAuditData auditData, AuditField field, int value)
		{
			// A zero is not written into an absent field, so reconciling creates no entries the
			// device never reported; a present field is always overwritten, zero included.
			if (!(auditData[field] == null && value == 0))
			{
				auditData[field] = value;
			}
		}

		/// <summary>
		/// Each block passes one counter through PrinterAuditHelpers.SanitizeNumeric and is
		/// guarded, so unsupported or absent fields stay absent rather than being created.
		/// </summary>
		private static void SanitizeCounters(PrinterAuditData auditData)
		{
			if (auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4351)))
			{
				if (auditData[(AuditField)EmbeddedData.ReadInt32(4355)] != null)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4359)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4363)]);
				}
			}
			if (auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4367)))
			{
				if (auditData[(AuditField)EmbeddedData.ReadInt32(4371)] != null)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4375)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4379)]);
				}
			}
			if (auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4383)))
			{
				if (auditData[(AuditField)EmbeddedData.ReadInt32(4387)] != null)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4391)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4395)]);
				}
			}
			if (auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4399)))
			{
				if (auditData[(AuditField)EmbeddedData.ReadInt32(4403)] != null)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4407)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4411)]);
				}
			}
			if (auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4415)))
			{
				if (auditData[(AuditField)EmbeddedData.ReadInt32(4419)] != null)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4423)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4427)]);
				}
			}
			if (auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4431)))
			{
				if (auditData[(AuditField)EmbeddedData.ReadInt32(4435)] != null)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4439)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4443)]);
				}
			}
			if (auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4447)))
			{
				if (auditData[(AuditField)EmbeddedData.ReadInt32(4451)] != null)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4455)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4459)]);
				}
			}
			if (auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4463)))
			{
				if (auditData[(AuditField)EmbeddedData.ReadInt32(4467)] != null)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4471)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4475)]);
				}
			}
			if (auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4479)))
			{
				if (auditData[(AuditField)EmbeddedData.ReadInt32(4483)] != null)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4487)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4491)]);
				}
			}
			if (auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4495)))
			{
				if (auditData[(AuditField)EmbeddedData.ReadInt32(4499)] != null)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4503)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4507)]);
				}
			}
		}

		private void AddScannerPages(IOnsiteSnmp snmp, string oidPrefix, PrinterAuditData auditData, string deviceModel)
		{
			string value = EncodedStrings.DecodeString(12471);
			// A null deviceModel throws here; the caller's inner catch absorbs it, so
			// ReconcileTotals does not run.
			if (deviceModel.StartsWith(EncodedStrings.DecodeString(12526)))
			{
				object obj = this.ReadCounterValue(snmp, oidPrefix, (AuditField)EmbeddedData.ReadInt32(4511), value);
				if (obj != null)
				{
					if (auditData[(AuditField)EmbeddedData.ReadInt32(4515)] != null)
					{
						// Only the part of the device reading not already counted is added: a
						// reading of 500 against a stored 420 adds 80 to each of the four fields
						// if 80 passes the threshold.
						int num = (int)obj - (int)auditData[(AuditField)EmbeddedData.ReadInt32(4519)];
						if (num > EmbeddedData.ReadInt32(4523))
						{
							this.AddToCounter(auditData, num, (AuditField)EmbeddedData.ReadInt32(4527));
							this.AddToCounter(auditData, num, (AuditField)EmbeddedData.ReadInt32(4531));
							this.AddToCounter(auditData, num, (AuditField)EmbeddedData.ReadInt32(4535));
							this.AddToCounter(auditData, num, (AuditField)EmbeddedData.ReadInt32(4539));
						}
					}
				}
			}
		}

		/// <summary>
		/// Unsupported fields are never created; an absent supported field starts at amount.
		/// </summary>
		private void AddToCounter(PrinterAuditData auditData, int amount, AuditField field)
		{
			if (auditData.IsSupported(field))
			{
				if (auditData[field] != null)
				{
					auditData[field] = (int)auditData[field] + amount;
				}
				else
				{
					auditData[field] = amount;
				}
			}
		}

		private object ReadCounterValue(IOnsiteSnmp snmp, string oidPrefix, AuditField field, string oidSuffix)
		{
			object result = null;
			// snmp.Get sits outside the try, so a failing request reaches the caller, while a
			// failed conversion only yields null.
			ScanValue snmpVariable = snmp.Get(oidPrefix + oidSuffix);
			try
			{
				// The target type is taken from the field's position in AllKeys, so AllKeys and
				// FieldTypes must stay in the same order.
				result = AuditExport.ValueConverter.ConvertValue(snmpVariable.Value, PrinterAuditData.FieldTypes[Array.IndexOf<AuditField>(PrinterAuditData.AllKeys, field)]);
			}
			catch
			{
			}
			return result;
		}

		/// <summary>
		/// The static list of counter groups walked by TryReadDevice; each element must be an
		/// AuditField[] for the foreach cast.
		/// </summary>
		private static readonly Queue CounterGroups;

		private ILogger EventLogger;
	}
}
