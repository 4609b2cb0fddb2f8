/*
 * Cleans up the black-supply fields of an audit record that earlier probes have already filled,
 * editing the record in place. It reads nothing from the device and ignores the SNMP, timeout,
 * model, OID, cache and cancellation arguments. The life-remaining text is trimmed and cut down to
 * one number or a number pair, and "OK" becomes 100. A missing or unknown supply type may be
 * filled from the part number, which is then stripped of a decoded token and sometimes of letters.
 * Any exception is logged and swallowed.
 */
using IXMEBEX.Fallback.Onsite.Common.Models;
using System;
using System.Text.RegularExpressions;
using IXMEBEX.Fallback.Onsite.Common.ScanData;
using System.Threading;
using System.Collections.Generic;

namespace PrinterAudit
{
	internal sealed class AuditDataCleaner : IDeviceProbe
	{
		private ILogger EventLogger;

		internal AuditDataCleaner(ILogger eventLogger)
		{
			this.EventLogger = eventLogger;
		}

		/// <summary>
		/// The steps run in order on the same record, and each step reads the life value the one
		/// before it stored. Part-number cleanup runs even when there is no life value.
		/// </summary>
		bool IDeviceProbe.TryReadDevice(IOnsiteSnmp snmp, string snmpReadCommunity, PrinterAuditData outputData, int timeout,
								   string lastKnownModelNumber, string[] targetedSuppliesOidArray, Dictionary<PrinterAuditHelpers.RuntimeDataFile, byte[]> cachedData,
								   CancellationToken cancel)
		{
			try
			{
				if (outputData != null)
				{
					if (outputData[AuditField.BLACK_SUPPLY_LIFE_REMAINING] != null)
					{
						String black = outputData[AuditField.BLACK_SUPPLY_LIFE_REMAINING].ToString();
						// An empty trim-character array makes TrimStart remove leading whitespace.
						black = black.TrimStart(new char[] { });
						black = black.Replace("M", "k");       // change value lookup of 'M' to 'k'
						if (outputData[AuditField.BLACK_SUPPLY_PART_NUMBER] != null)
						{
							// Unless the part number contains "C1", a "first / second" value keeps
							// only its second part, so "40 / 60" becomes "60". Without " / " the
							// value stays whole.
							if (!outputData[AuditField.BLACK_SUPPLY_PART_NUMBER].ToString().ToUpper().Contains("C1"))
							{
								string[] blackParts = Regex.Split(black, " / ");
								if (blackParts.Length > 1) black = blackParts[1];
							}
						}
						outputData[AuditField.BLACK_SUPPLY_LIFE_REMAINING] = black;
						// && binds tighter than ||, so each colour is null-checked on its own, and
						// any one part number containing "C85" starts the pattern pass.
						if (outputData[AuditField.CYAN_SUPPLY_PART_NUMBER] != null &&
							outputData[AuditField.CYAN_SUPPLY_PART_NUMBER].ToString().ToUpper().Contains("C85") ||
							outputData[AuditField.MAGENTA_SUPPLY_PART_NUMBER] != null &&
							outputData[AuditField.MAGENTA_SUPPLY_PART_NUMBER].ToString().ToUpper().Contains("C85") ||
							outputData[AuditField.YELLOW_SUPPLY_PART_NUMBER] != null &&
							outputData[AuditField.YELLOW_SUPPLY_PART_NUMBER].ToString().ToUpper().Contains("C85") ||
							outputData[AuditField.BLACK_SUPPLY_PART_NUMBER] != null &&
							outputData[AuditField.BLACK_SUPPLY_PART_NUMBER].ToString().ToUpper().Contains("C85"))
						{
							List<string> formatPatterns = new List<string>();
							formatPatterns.Add(@"(?<b>\d+(\s/\s)\d+).*"); //1
							formatPatterns.Add(@"(?<b>\d+(/)\d+).*"); //2
							formatPatterns.Add(@"(?<b>\d+(\s\s/\s\s)\d+).*"); //3
							formatPatterns.Add(@"(?<b>\d+(\s-\s)\d+).*"); //4
							formatPatterns.Add(@"(?<b>\d+(\s\s-\s\s)\d+).*"); //5
							formatPatterns.Add(@"(?<b>\d+(-)\d+).*"); //6
							formatPatterns.Add(@"(?<b>\d+(-\s\s)\d+).*"); //7
							formatPatterns.Add(@"(?<b>\d+(\s\s-)\d+).*"); //8
							formatPatterns.Add(@"(?<b>\d+(\s\s-\s\s)\d+).*"); //9
							formatPatterns.Add(@"(?<b>\d+(\.)\d+).*"); //10
							formatPatterns.Add(@"(?<b>\d+(\s\s\.\s\s)\d+).*"); //11
							formatPatterns.Add(@"(?<b>\d+(\s\s\.)\d+).*"); //12
							formatPatterns.Add(@"(?<b>\d+(\.\s\s)\d+).*"); //13
							formatPatterns.Add(@"(?<b>\d+(,)\d+).*"); //14
							formatPatterns.Add(@"(?<b>\d+(,\s\s)\d+).*"); //15
							formatPatterns.Add(@"(?<b>\d+(\s\s,)\d+).*"); //16
							formatPatterns.Add(@"(?<b>\d+(\s\s,\s\s)\d+).*"); //17
							formatPatterns.Add(@"(?<b>\d+(:)\d+).*"); //18
							formatPatterns.Add(@"(?<b>\d+(:\s\s)\d+).*"); //19
							formatPatterns.Add(@"(?<b>\d+(\s\s:)\d+).*"); //20
							formatPatterns.Add(@"(?<b>\d+(\s\s:\s\s)\d+).*"); //21
							formatPatterns.Add(@"(?<b>\d+(;)\d+).*"); //22
							formatPatterns.Add(@"(?<b>\d+(;\s\s)\d+).*"); //23
							formatPatterns.Add(@"(?<b>\d+(\s\s;)\d+).*"); //24
							formatPatterns.Add(@"(?<b>\d+(\s\s;\s\s)\d+).*"); //25
							// Patterns are tried in list order and the first hit wins. Group b
							// keeps the two numbers and their separator and drops what follows:
							// "30/70 %" fails pattern 1, matches pattern 2 and gives "30/70". With
							// no hit, the value stored above stays.
							foreach (string formatPattern in formatPatterns)
							{
								Regex rx = new Regex(formatPattern);
								Match m = rx.Match(black);
								if (m.Success)
								{
									black = m.Groups["b"].Value;
									outputData[AuditField.BLACK_SUPPLY_LIFE_REMAINING] = black;
									break;
								}
							}
						}
						if (black.ToUpper().Contains("OK"))
						{
							// The whole value is upper-cased as well, so "50 ok" becomes "50 100".
							black = black.ToUpper().Replace("OK", "100");
							outputData[AuditField.BLACK_SUPPLY_LIFE_REMAINING] = black;
						}
						String black_type = outputData[AuditField.BLACK_SUPPLY_TYPE] != null
							? outputData[AuditField.BLACK_SUPPLY_TYPE].ToString()
							: null;
						if (black_type == null || black_type.ToUpper().Contains("UNKNOWN"))
						{
							// black is reused here to hold the status text, or an empty string
							// when the status is null. The cleaned life value is already stored.
							black = outputData[AuditField.BLACK_SUPPLY_STATUS] != null ? outputData[AuditField.BLACK_SUPPLY_STATUS].ToString() : "";
							if (black.ToUpper().Contains("FULL") || black.ToUpper().Contains("OK"))
							{
								if (outputData[AuditField.BLACK_SUPPLY_PART_NUMBER] != null)
								{
									outputData[AuditField.BLACK_SUPPLY_TYPE] = outputData[AuditField.BLACK_SUPPLY_PART_NUMBER];
								}
							}
						}
					}
					if (outputData[AuditField.BLACK_SUPPLY_PART_NUMBER] != null)
					{
						// Only part numbers containing the decoded marker are cleaned. Just the
						// first listed token found is removed, and the trimmed value is written
						// back only when a token was found.
						if (outputData[AuditField.BLACK_SUPPLY_PART_NUMBER].ToString().ToUpper().Contains(EncodedStrings.DecodeString(25700)))
						{
							string partNumber = outputData[AuditField.BLACK_SUPPLY_PART_NUMBER].ToString().Trim();
							string[] removableTokens = new string[]
							{
								EncodedStrings.DecodeString(25711),
								EncodedStrings.DecodeString(25720),
								EncodedStrings.DecodeString(25731),
								EncodedStrings.DecodeString(25744),
								EncodedStrings.DecodeString(25755),
								EncodedStrings.DecodeString(25768),
								EncodedStrings.DecodeString(25777),
								EncodedStrings.DecodeString(25788)
							};
							foreach (string token in removableTokens)
							{
								if (partNumber.Contains(token))
								{
									partNumber = partNumber.Replace(token, "");
									outputData[AuditField.BLACK_SUPPLY_PART_NUMBER] = partNumber;
									break;
								}
							}
						}
					}
					if (outputData[AuditField.BLACK_SUPPLY_PART_NUMBER] != null)
					{
						if (outputData[AuditField.BLACK_SUPPLY_PART_NUMBER].ToString().EndsWith("HP"))
						{
							// Removes every ASCII letter, so only digits and other characters
							// remain.
							Regex rx = new Regex(@"[A-Za-z]+");
							outputData[AuditField.BLACK_SUPPLY_PART_NUMBER] =
								rx.Replace(outputData[AuditField.BLACK_SUPPLY_PART_NUMBER].ToString(), "");
						}
					}

				}
			}
			catch (Exception ex)
			{
				// Failures are only logged, and whatever was written before the exception stays in
				// outputData.
				EventLogger.Log(LogLevel.Info, $"[SupplyAuditDataParser] - ParseAuditData Failed as - {ex}", Array.Empty<object>());
			}

			// Reports success in every case, even after a caught exception.
			return 1 == 1;
		}
	}
}
