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
		internal SnmpAuditCollector(ILogger logger)
		{
			this.EventLogger = logger;
		}

		private static void FillMissingCounter(PrinterAuditData auditData, AuditField[] fields)
		{
			AuditField[] array = fields;
			for (int i = EmbeddedData.ReadInt32(3951); i < array.Length; i += EmbeddedData.ReadInt32(3955))
			{
				AuditField auditField = array[i];
				if (!auditData.IsSupported(auditField))
				{
					return;
				}
			}
			int num = EmbeddedData.ReadInt32(3959);
			uint num2 = (uint)EmbeddedData.ReadInt32(3963);
			int num3 = EmbeddedData.ReadInt32(3967);
			uint num4 = (uint)EmbeddedData.ReadInt32(3971);
			for (int j = EmbeddedData.ReadInt32(3975); j < fields.Length; j += EmbeddedData.ReadInt32(3991))
			{
				object obj = auditData[fields[j]];
				bool flag = obj == null;
				if (flag)
				{
					num = j;
					num2 += (uint)EmbeddedData.ReadInt32(3979);
				}
				else
				{
					bool flag2 = obj.Equals(EmbeddedData.ReadInt32(3983));
					if (flag2)
					{
						num3 = j;
						num4 += (uint)EmbeddedData.ReadInt32(3987);
					}
				}
			}
			bool flag3 = num2 == 0U && (int)num4 == EmbeddedData.ReadInt32(3995);
			if (flag3)
			{
				num2 = num4;
				num = num3;
			}
			bool flag4 = (int)num2 == EmbeddedData.ReadInt32(3999);
			if (flag4)
			{
				int num5 = EmbeddedData.ReadInt32(4003);
				for (int k = EmbeddedData.ReadInt32(4007); k < fields.Length; k += EmbeddedData.ReadInt32(4011))
				{
					bool flag5 = k != num;
					if (flag5)
					{
						num5 += (int)auditData[fields[k]];
					}
				}
				int num6;
				bool flag6 = num == 0;
				if (flag6)
				{
					num6 = num5;
				}
				else
				{
					num6 = (int)auditData[fields[EmbeddedData.ReadInt32(4015)]] - num5;
				}
				bool flag7 = num6 > EmbeddedData.ReadInt32(4019);
				if (flag7)
				{
					auditData[fields[num]] = num6;
				}
			}
		}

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
					bool flag = auditData != null;
					if (flag)
					{
						try
						{
							foreach (AuditField[] fields in CounterGroups)
							{
								SnmpAuditCollector.FillMissingCounter(auditData, fields);
							}
							this.ApplyModelCorrections(auditData);
							SnmpAuditCollector.SanitizeCounters(auditData);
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
			int num17 = num6 + num2 + num3 + num4 + num5;
			int num18 = num11 + num8 + num9 + num10 + num5;
			int num19 = num16 + num13 + num14 + num15;
			bool flag = num < num17;
			if (flag)
			{
				int[] array = new int[EmbeddedData.ReadInt32(4103)];
				array[EmbeddedData.ReadInt32(4107)] = num2;
				array[EmbeddedData.ReadInt32(4111)] = num3;
				array[EmbeddedData.ReadInt32(4115)] = num4;
				array[EmbeddedData.ReadInt32(4119)] = num5;
				array[EmbeddedData.ReadInt32(4123)] = num6;
				bool flag2 = this.IsSumConsistent(num, array);
				if (flag2)
				{
					num = num17;
				}
			}
			bool flag3 = num7 < num18;
			if (flag3)
			{
				int[] array2 = new int[EmbeddedData.ReadInt32(4127)];
				array2[EmbeddedData.ReadInt32(4131)] = num11;
				array2[EmbeddedData.ReadInt32(4135)] = num8;
				array2[EmbeddedData.ReadInt32(4139)] = num9;
				array2[EmbeddedData.ReadInt32(4143)] = num10;
				array2[EmbeddedData.ReadInt32(4147)] = num5;
				bool flag4 = this.IsSumConsistent(num7, array2);
				if (flag4)
				{
					num7 = num18;
				}
			}
			bool flag5 = num12 < num19;
			if (flag5)
			{
				int[] array3 = new int[EmbeddedData.ReadInt32(4151)];
				array3[EmbeddedData.ReadInt32(4155)] = num16;
				array3[EmbeddedData.ReadInt32(4159)] = num13;
				array3[EmbeddedData.ReadInt32(4163)] = num14;
				array3[EmbeddedData.ReadInt32(4167)] = num15;
				bool flag6 = this.IsSumConsistent(num12, array3);
				if (flag6)
				{
					num12 = num19;
				}
			}
			bool flag7 = num == num7 + num12;
			if (flag7)
			{
				this.SetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4171), num);
				this.SetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4175), num7);
				this.SetCounter(auditData, (AuditField)EmbeddedData.ReadInt32(4179), num12);
			}
		}

		protected int GetCounter(PrinterAuditData auditData, AuditField field)
		{
			return (int)((auditData[field] == null) ? EmbeddedData.ReadInt32(4259) : auditData[field]);
		}

		protected void SetCounter(PrinterAuditData auditData, AuditField field, int value)
		{
			bool flag = auditData[field] == null && value == 0;
			if (!flag)
			{
				auditData[field] = value;
			}
		}

		private static void SanitizeCounters(PrinterAuditData auditData)
		{
			bool flag = auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4351));
			if (flag)
			{
				bool flag2 = auditData[(AuditField)EmbeddedData.ReadInt32(4355)] != null;
				if (flag2)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4359)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4363)]);
				}
			}
			bool flag3 = auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4367));
			if (flag3)
			{
				bool flag4 = auditData[(AuditField)EmbeddedData.ReadInt32(4371)] != null;
				if (flag4)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4375)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4379)]);
				}
			}
			bool flag5 = auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4383));
			if (flag5)
			{
				bool flag6 = auditData[(AuditField)EmbeddedData.ReadInt32(4387)] != null;
				if (flag6)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4391)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4395)]);
				}
			}
			bool flag7 = auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4399));
			if (flag7)
			{
				bool flag8 = auditData[(AuditField)EmbeddedData.ReadInt32(4403)] != null;
				if (flag8)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4407)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4411)]);
				}
			}
			bool flag9 = auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4415));
			if (flag9)
			{
				bool flag10 = auditData[(AuditField)EmbeddedData.ReadInt32(4419)] != null;
				if (flag10)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4423)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4427)]);
				}
			}
			bool flag11 = auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4431));
			if (flag11)
			{
				bool flag12 = auditData[(AuditField)EmbeddedData.ReadInt32(4435)] != null;
				if (flag12)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4439)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4443)]);
				}
			}
			bool flag13 = auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4447));
			if (flag13)
			{
				bool flag14 = auditData[(AuditField)EmbeddedData.ReadInt32(4451)] != null;
				if (flag14)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4455)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4459)]);
				}
			}
			bool flag15 = auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4463));
			if (flag15)
			{
				bool flag16 = auditData[(AuditField)EmbeddedData.ReadInt32(4467)] != null;
				if (flag16)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4471)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4475)]);
				}
			}
			bool flag17 = auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4479));
			if (flag17)
			{
				bool flag18 = auditData[(AuditField)EmbeddedData.ReadInt32(4483)] != null;
				if (flag18)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4487)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4491)]);
				}
			}
			bool flag19 = auditData.IsSupported((AuditField)EmbeddedData.ReadInt32(4495));
			if (flag19)
			{
				bool flag20 = auditData[(AuditField)EmbeddedData.ReadInt32(4499)] != null;
				if (flag20)
				{
					auditData[(AuditField)EmbeddedData.ReadInt32(4503)] = PrinterAuditHelpers.SanitizeNumeric(auditData[(AuditField)EmbeddedData.ReadInt32(4507)]);
				}
			}
		}

		private void AddScannerPages(IOnsiteSnmp snmp, string oidPrefix, PrinterAuditData auditData, string deviceModel)
		{
			string value = EncodedStrings.DecodeString(12471);
			bool flag = !deviceModel.StartsWith(EncodedStrings.DecodeString(12526));
			if (!flag)
			{
				object obj = this.ReadCounterValue(snmp, oidPrefix, (AuditField)EmbeddedData.ReadInt32(4511), value);
				bool flag2 = obj == null;
				if (!flag2)
				{
					bool flag3 = auditData[(AuditField)EmbeddedData.ReadInt32(4515)] != null;
					if (flag3)
					{
						int num = (int)obj - (int)auditData[(AuditField)EmbeddedData.ReadInt32(4519)];
						bool flag4 = num > EmbeddedData.ReadInt32(4523);
						if (flag4)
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

		private void AddToCounter(PrinterAuditData auditData, int amount, AuditField field)
		{
			bool flag = !auditData.IsSupported(field);
			if (!flag)
			{
				bool flag2 = auditData[field] != null;
				if (flag2)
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
			ScanValue snmpVariable = snmp.Get(oidPrefix + oidSuffix);
			try
			{
				result = AuditExport.ValueConverter.ConvertValue(snmpVariable.Value, PrinterAuditData.FieldTypes[Array.IndexOf<AuditField>(PrinterAuditData.AllKeys, field)]);
			}
			catch
			{
			}
			return result;
		}

		private static readonly Queue CounterGroups;

		private ILogger EventLogger;
	}
}
