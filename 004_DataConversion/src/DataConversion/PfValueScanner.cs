/*
 * Turns an SNMP table on a device into MibEntry objects, one per usable row. GetEntries bulk-reads
 * one column, recovers each row's index from the OID, then issues single Get requests for that
 * index to fetch a second value, a code, a kind, a tag and a type index, and finally the type
 * itself. GetSlot, GetTypeSlot and GetSuffixedTypeSlot turn the code and the parsed ValueType into
 * a Slot and a label. GetEntries is an iterator, so the SNMP requests for a row run only when the
 * caller advances the enumeration.
 */
using IXMEBEX.Fallback.PELRARIO.Common;
using IXMEBEX.Fallback.PELRARIO.Common.Helpers;
using IXMEBEX.Fallback.PELRARIO.Common.LegacyAdapter;
using IXMEBEX.Fallback.PELRARIO.Common.ScanData;
using System.Collections.Generic;

namespace DataConversion
{
  /// <summary>
  /// Scanner built on SnmpMibCollection, which supplies the Snmp client and the Community string
  /// used for the per-row requests.
  /// </summary>
  internal class PfValueScanner : SnmpMibCollection
  {
    /// <summary>
    /// All arguments go unchanged to the base constructor; the Get community defaults to "public"
    /// when omitted.
    /// </summary>
    public PfValueScanner(string ipAddress, bool showProductInfo, IIxmebex4Snmp snmp, string snmpCommunityGet = "public") : base(ipAddress, showProductInfo, snmp, snmpCommunityGet)
    {
    }

    public override IEnumerable<MibEntry> GetEntries()
    {
      // The first argument is the same root OID whose length is used below to cut the row index
      // out of each returned OID.
      MibResults bulk = Snmp.GetBulk(StringTable.GetString(19896), StringTable.GetString(6144), EmbeddedDataReader.ReadInt32(5252) != 0);
      foreach (MibResult result in bulk)
      {
        // A row goes on only when IsValueMissing returns true for it; the same test gates every
        // later Get in this loop.
        if (!IsValueMissing(result))
          continue;
        int primaryValue;
        if (!int.TryParse(result.ReturnedValue, out primaryValue))
          continue;
        // Removes a span whose start comes from embedded data and whose length is the root OID's
        // length plus an embedded offset; what is left must parse as an integer, otherwise the row
        // is skipped. An OID shorter than that span makes Remove throw
        // ArgumentOutOfRangeException.
        string indexText = result.OidString.Remove(EmbeddedDataReader.ReadInt32(5260), StringTable.GetString(19896).Length + EmbeddedDataReader.ReadInt32(5264));
        int index;
        if (!int.TryParse(indexText, out index))
          continue;

        // The second value is required: a missing or non-numeric reply drops the whole row, like
        // the first value.
        MibResult secondResult = Snmp.Get(string.Format(StringTable.GetString(19947), StringTable.GetString(19962), index), Community, EmbeddedDataReader.ReadInt32(5268) != 0);
        if (!IsValueMissing(secondResult))
          continue;
        int secondaryValue;
        if (!int.TryParse(secondResult.ReturnedValue, out secondaryValue))
          continue;

        MibResult codeResult = Snmp.Get(string.Format(StringTable.GetString(19947), StringTable.GetString(20013), index), Community, EmbeddedDataReader.ReadInt32(5272) != 0);
        // Code and kind are optional and start from embedded defaults, but a reply that is present
        // yet non-numeric leaves 0, because int.TryParse writes 0 on failure.
        int code = EmbeddedDataReader.ReadInt32(5276);
        if (IsValueMissing(codeResult))
          int.TryParse(codeResult.ReturnedValue, out code);

        MibResult kindResult = Snmp.Get(string.Format(StringTable.GetString(19947), StringTable.GetString(20064), index), Community, EmbeddedDataReader.ReadInt32(5280) != 0);
        int kind = EmbeddedDataReader.ReadInt32(5284);
        if (IsValueMissing(kindResult))
          int.TryParse(kindResult.ReturnedValue, out kind);

        // The tag stays empty unless the reply passes the check; it later serves as the fallback
        // label.
        string tag = string.Empty;
        MibResult tagResult = Snmp.Get(string.Format(StringTable.GetString(19947), StringTable.GetString(548), index), Community, EmbeddedDataReader.ReadInt32(5288) != 0);
        if (IsValueMissing(tagResult))
          tag = tagResult.ReturnedValue;

        // The type index is a second-level lookup: only an integer above an embedded threshold
        // triggers a Get on another column, keyed by that type index rather than the row index.
        ValueType valueType = (ValueType)EmbeddedDataReader.ReadInt32(5292);
        MibResult typeIndexResult = Snmp.Get(string.Format(StringTable.GetString(19947), StringTable.GetString(20115), index), Community, EmbeddedDataReader.ReadInt32(5296) != 0);
        int typeIndex;
        if (IsValueMissing(typeIndexResult) && int.TryParse(typeIndexResult.ReturnedValue, out typeIndex) && typeIndex > EmbeddedDataReader.ReadInt32(5300))
        {
          MibResult typeResult = Snmp.Get(string.Format(StringTable.GetString(19947), StringTable.GetString(20166), typeIndex), Community, EmbeddedDataReader.ReadInt32(5304) != 0);
          if (IsValueMissing(typeResult))
            valueType = ParseValueType(typeResult.ReturnedValue);
        }

        string label;
        // GetSlot may leave the label empty, as it does for the fallback slot, so the tag takes
        // its place.
        Slot slot = GetSlot(code, valueType, out label);
        if (HelperExtensions.IsNullOrWhiteSpace(label))
          label = tag;
        // Only when both values are zero are they replaced, together, by embedded defaults; a
        // single zero is kept.
        if (primaryValue == 0 && secondaryValue == 0)
        {
          primaryValue = EmbeddedDataReader.ReadInt32(5308);
          secondaryValue = EmbeddedDataReader.ReadInt32(5312);
        }

        // The label is trimmed and upper-cased, while Tag keeps the raw reply; every entry starts
        // in the same embedded state.
        MibEntry entry = new MibEntry(code, kind, label.Trim().ToUpper(), primaryValue, secondaryValue, (PFValueState.Enum)EmbeddedDataReader.ReadInt32(5316));
        entry.EntryOid = slot;
        entry.Tag = tag;
        yield return entry;
      }
    }

    /// <summary>
    /// Trims and upper-cases the text, then compares it against ten table strings in order; the
    /// first match wins and anything else yields the fallback value.
    /// </summary>
    private static ValueType ParseValueType(string text)
    {
      text = text.Trim().ToUpper();
      if (text == StringTable.GetString(11240))
        return (ValueType)EmbeddedDataReader.ReadInt32(1704);
      if (text == StringTable.GetString(11295))
        return (ValueType)EmbeddedDataReader.ReadInt32(1708);
      if (text == StringTable.GetString(11251))
        return (ValueType)EmbeddedDataReader.ReadInt32(1712);
      if (text == StringTable.GetString(11304))
        return (ValueType)EmbeddedDataReader.ReadInt32(1716);
      if (text == StringTable.GetString(11262))
        return (ValueType)EmbeddedDataReader.ReadInt32(1720);
      if (text == StringTable.GetString(11313))
        return (ValueType)EmbeddedDataReader.ReadInt32(1724);
      if (text == StringTable.GetString(11273))
        return (ValueType)EmbeddedDataReader.ReadInt32(1728);
      if (text == StringTable.GetString(11328))
        return (ValueType)EmbeddedDataReader.ReadInt32(1732);
      if (text == StringTable.GetString(11284))
        return (ValueType)EmbeddedDataReader.ReadInt32(1736);
      if (text == StringTable.GetString(11335))
        return (ValueType)EmbeddedDataReader.ReadInt32(1740);
      return (ValueType)EmbeddedDataReader.ReadInt32(1744);
    }

    /// <summary>
    /// Codes at or below a threshold are handled by their offset from a base code: offsets 0, 2, 3
    /// and 4 use GetTypeSlot, 6 uses GetSuffixedTypeSlot, 1 and 12 have fixed labels and slots, and
    /// 5 and 7 to 11 fall through to the fallback. Offsets outside 0 to 12 are tested against one
    /// more specific code. Above the threshold, only two specific codes are recognised.
    /// </summary>
    private static Slot GetSlot(int code, ValueType valueType, out string label)
    {
      label = string.Empty;
      if (code <= EmbeddedDataReader.ReadInt32(1748))
      {
        switch (code - EmbeddedDataReader.ReadInt32(1752))
        {
          case 0:
          case 2:
          case 3:
          case 4:
            return GetTypeSlot(valueType, out label);
          case 1:
            label = StringTable.GetString(11394);
            return (Slot)EmbeddedDataReader.ReadInt32(1828);
          case 6:
            return GetSuffixedTypeSlot(valueType, out label);
          case 12:
            label = StringTable.GetString(11348);
            return (Slot)EmbeddedDataReader.ReadInt32(1768);
          case 5:
          case 7:
          case 8:
          case 9:
          case 10:
          case 11:
            break;
          default:
            if (code == EmbeddedDataReader.ReadInt32(1756))
            {
              label = StringTable.GetString(11370);
              return (Slot)EmbeddedDataReader.ReadInt32(1820);
            }
            break;
        }
      }
      else if (code == EmbeddedDataReader.ReadInt32(1760))
      {
        return GetTypeSlot(valueType, out label);
      }
      else if (code == EmbeddedDataReader.ReadInt32(1764))
      {
        label = StringTable.GetString(11379);
        return (Slot)EmbeddedDataReader.ReadInt32(1824);
      }
      // Every unmatched code ends here with an empty label.
      return (Slot)EmbeddedDataReader.ReadInt32(1832);
    }

    private static Slot GetSuffixedTypeSlot(ValueType valueType, out string label)
    {
      // The label is built before the switch, so even the fallback slot gets a name, e.g. Gauge
      // gives "GAUGE" followed by the table suffix.
      label = valueType.ToString().ToUpper() + StringTable.GetString(11359);
      // Only six of the eleven ValueType members have their own slot; Integer, Timeticks, Opaque,
      // Oid and Text get the fallback.
      switch (valueType)
      {
        case ValueType.Unknown:
          return (Slot)EmbeddedDataReader.ReadInt32(1772);
        case ValueType.Counter:
          return (Slot)EmbeddedDataReader.ReadInt32(1776);
        case ValueType.Gauge:
          return (Slot)EmbeddedDataReader.ReadInt32(1780);
        case ValueType.Address:
          return (Slot)EmbeddedDataReader.ReadInt32(1784);
        case ValueType.Binary:
          return (Slot)EmbeddedDataReader.ReadInt32(1788);
        case ValueType.Counter64:
          return (Slot)EmbeddedDataReader.ReadInt32(1792);
        default:
          return (Slot)EmbeddedDataReader.ReadInt32(1832);
      }
    }

    /// <summary>
    /// Same six cases as GetSuffixedTypeSlot but with different slots, and the label is just the
    /// upper-cased name, e.g. Counter64 gives "COUNTER64".
    /// </summary>
    private static Slot GetTypeSlot(ValueType valueType, out string label)
    {
      label = valueType.ToString().ToUpper();
      switch (valueType)
      {
        case ValueType.Unknown:
          return (Slot)EmbeddedDataReader.ReadInt32(1796);
        case ValueType.Counter:
          return (Slot)EmbeddedDataReader.ReadInt32(1800);
        case ValueType.Gauge:
          return (Slot)EmbeddedDataReader.ReadInt32(1804);
        case ValueType.Address:
          return (Slot)EmbeddedDataReader.ReadInt32(1808);
        case ValueType.Binary:
          return (Slot)EmbeddedDataReader.ReadInt32(1812);
        case ValueType.Counter64:
          return (Slot)EmbeddedDataReader.ReadInt32(1816);
        default:
          return (Slot)EmbeddedDataReader.ReadInt32(1832);
      }
    }

    /// <summary>
    /// ParseValueType and the embedded default are cast to this enum, so its numbers must stay in
    /// step with those values.
    /// </summary>
    public enum ValueType : int
    {
      Unknown = 0,
      Integer = 1,
      Counter = 2,
      Gauge = 3,
      Timeticks = 4,
      Address = 5,
      Opaque = 6,
      Oid = 7,
      Text = 8,
      Binary = 9,
      Counter64 = 10,
    }

    /// <summary>
    /// The numbering has gaps: 5, 6, 9 and 10 have no member.
    /// </summary>
    public enum SnmpErrorCode : int
    {
      TooBig = 1,
      NoSuchName = 2,
      BadValue = 3,
      ReadOnly = 4,
      GenErr = 7,
      NoAccess = 8,
      WrongType = 11,
      WrongLength = 12,
      WrongEncoding = 13,
      WrongValue = 14,
      NoCreation = 15,
      InconsistentValue = 16,
      ResourceUnavailable = 17,
      CommitFailed = 18,
      UndoFailed = 19,
    }

    /// <summary>
    /// Numbered consecutively from Other = 0 to Arcnet = 34.
    /// </summary>
    public enum InterfaceKind : int
    {
      Other = 0,
      Regular1822 = 1,
      Hdh1822 = 2,
      DdnX25 = 3,
      Rfc877X25 = 4,
      Ethernet = 5,
      Iso88023 = 6,
      Iso88024 = 7,
      Iso88025 = 8,
      Iso88026 = 9,
      StarLan = 10,
      Proteon10Mbit = 11,
      Proteon80Mbit = 12,
      HyperChannel = 13,
      Fddi = 14,
      Lapb = 15,
      Sdlc = 16,
      Ds1 = 17,
      E1 = 18,
      BasicIsdn = 19,
      PrimaryIsdn = 20,
      PropPointToPoint = 21,
      Ppp = 22,
      SoftwareLoopback = 23,
      Eon = 24,
      Ethernet3Mbit = 25,
      Nsip = 26,
      Slip = 27,
      Ultra = 28,
      Ds3 = 29,
      Sip = 30,
      FrameRelay = 31,
      Rs232 = 32,
      Para = 33,
      Arcnet = 34,
    }
  }
}
