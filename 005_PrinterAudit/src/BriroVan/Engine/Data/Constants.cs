namespace BriroVan.Engine.Data
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    
    /// <summary>
    /// The errors that can be reported by a printer.
    /// </summary>
    [Flags]
    [Serializable]
    [SuppressMessage("Microsoft.Design", "CA1008:EnumsShouldHaveZeroValue", Justification="Zero value is undefined.")]
    [SuppressMessage("Microsoft.Naming", "CA1714:FlagsEnumsShouldHavePluralNames", Justification = "")]
    public enum PrinterErrorStates
    {
        /// <summary>The printer is low on paper.</summary>
        LowPaper = (1 << 0),

        /// <summary>The printer is out of paper.</summary>
        NoPaper = (1 << 1),

        /// <summary>The printer is low on toner.</summary>
        LowToner = (1 << 2),

        /// <summary>The printer is out of toner.</summary>
        NoToner = (1 << 3),

        /// <summary>A door of the printer is open.</summary>
        DoorOpen = (1 << 4),

        /// <summary>The printer is jammed.</summary>
        Jammed = (1 << 5),

        /// <summary>The printer is offline.</summary>
        Offline = (1 << 6),

        /// <summary>The printer is requesting someone service it.</summary>
        ServiceRequested = (1 << 7),

        /// <summary>The printer has an input tray which is missing.</summary>
        InputTrayMissing = (1 << 8),

        /// <summary>The printer has an output tray which is missing.</summary>
        OutputTrayMissing = (1 << 9),

        /// <summary>The printer has a required supply missing.</summary>
        MarkerSupplyMissing = (1 << 10),

        /// <summary>The printer has an output bin that is nearly full.</summary>
        OutputNearFull = (1 << 11),

        /// <summary>The printer has an output bin that is full.</summary>
        OutputFull = (1 << 12),

        /// <summary>The printer has an input tray that is empty.</summary>
        InputTrayEmpty = (1 << 13),
        
        /// <summary>The printer has an overdue maintenance kit.</summary>
        OverduePreventMaintenence = (1 << 14),
    }

    /// <summary>
    /// Description enumeration of printer meters.
    /// </summary>
    [Serializable]
    [SuppressMessage("Microsoft.Design", "CA1008:EnumsShouldHaveZeroValue")]
    [SuppressMessage("Microsoft.Design", "CA1064:EnumsShouldNotHaveDuplicatedValues")]
    public enum ZENVIVIAMeterNames
    {
        /// <summary>The total pages printed.</summary>
        PageCountTotal = 61,

        /// <summary>The total mono impression pages printed.</summary>
        PageCountMono = 63,

        /// <summary>The total color impression pages printed.</summary>
        PageCountColor = 64,

        /// <summary>The pages printed.</summary>
        PageCountPrinter = 65,

        /// <summary>The mono pages printed.</summary>
        PageCountPrinterMono = 79,

        /// <summary>The  color pages printed.</summary>
        PageCountPrinterColor = 80,

        /// <summary>The pages faxed.</summary>
        PageCountFax = 66,

        /// <summary>The mono pages faxed.</summary>
        PageCountFaxMono = 81,

        /// <summary>The color pages faxed.</summary>
        PageCountFaxColor = 82,

        /// <summary>The pages copied.</summary>
        PageCountCopy = 67,

        /// <summary>The mono pages copied.</summary>
        PageCountCopyMono = 83,
        
        /// <summary>The color pages copied.</summary>
        PageCountCopyColor = 84,

        /// <summary>The pages on a list.</summary>
        PageCountList = 68,

        /// <summary>The total pages scanned.</summary>
        ScanCountTotal = 69,

        /// <summary>The mono pages scanned.</summary>
        ScanCountMono = 85,

        /// <summary>The color pages scanned.</summary>
        ScanCountColor = 86,
        
        /// <summary>The pages scanned by fax.</summary>
        ScanCountFax = 71,

        /// <summary>The pages scanned by copy.</summary>
        ScanCountCopy = 72,

        /// <summary>The net scans.</summary>
        ScanCountNet = 73,

        /// <summary>The pages scanned by email.</summary>
        ScanCountEmail = 74,

        /// <summary>The faxes sent.</summary>
        FaxCountSend = 75,

        /// <summary>The faxes received.</summary>
        FaxCountReceive = 76,

        /// <summary>The total physical sheets printed.</summary>
        SheetCountTotal = 60,

        /// <summary>The total tabloid sheets printed.</summary>
        TabloidSheetCountTotal = 90,

        /// <summary>The total pages printed that count against the toner/paper usage.</summary>
        PageCountTotalUsage = 62,

        /// <summary>The total pages scanned that count against the toner/paper usage.</summary>
        ScanCountTotalUsage = 70,

        /// <summary>The mono pages that count against the toner/paper usage.</summary>
        PageCountMonoUsage = 77,

        /// <summary>The color pages that count against the toner/paper usage.</summary>
        PageCountColorUsage = 78,

        /// <summary>The color pages that count against the toner/paper usage for a professional printer.</summary>
        PageCountColorUsageProf = 120,

        /// <summary>The color pages that count against the toner/paper usage for a professional printer with accents.</summary>
        PageCountColorUsageProfAccent = 121,

        /// <summary>The color pages that count against the toner/paper usage for an office printer.</summary>
        PageCountColorUsageOffice = 122,

        /// <summary>The color pages that count against the toner/paper usage for an office printer with accents.</summary>
        PageCountColorUsageOfficeAccent = 123,

        /// <summary>The color pages that count against the toner/paper usage for page level 1.</summary>
        PageCountLevel1 = 130,

        /// <summary>The color pages that count against the toner/paper usage for page level 2.</summary>
        PageCountLevel2 = 131,

        /// <summary>The color pages that count against the toner/paper usage for page level 3.</summary>
        PageCountLevel3 = 132,

        /// <summary>The total tabloid impressions.</summary>
        TabloidCountTotal = 87,

        /// <summary>The mono impressions.</summary>
        TabloidCountMono = 88,

        /// <summary>The color impressions.</summary>
        TabloidCountColor = 89,

        /// <summary>The page count stapled.</summary>
        StapleCount = 110,

        /// <summary>The sq ft.</summary>
        ContinuousSquareFeet = 91,

        /// <summary>The sq m.</summary>
        ContinuousSquareMeters = 92,

        /// <summary>The double click total.</summary>
        DoubleClickTotal = 30,
        
        /// <summary>The double click mono.</summary>
        DoubleClickMono = 31,

        /// <summary>The double click color.</summary>
        DoubleClickColor = 32,

        /// <summary>The double click full color.</summary>
        DoubleClickFullColor = 33,

        /// <summary>The double click two color.</summary>
        DoubleClickTwoColor = 34,

        /// <summary>The double click single color.</summary>
        DoubleClickSingleColor = 35,
        
        /// <summary>The double click duplex.</summary>
        DoubleClickDuplex = 36,

        /// <summary>The development total.</summary>
        DevelopmentTotal = 37,

        /// <summary>The development mono.</summary>
        DevelopmentMono = 38,

        /// <summary>The development color.</summary>
        DevelopmentColor = 39,

        /// <summary>The copy full color.</summary>
        CopyPagesFullColor = 52,
        
        /// <summary>The copy two color.</summary>
        CopyPagesTwoColor = 53,

        /// <summary>The copy single color.</summary>
        CopyPagesSingleColor = 54,

        /// <summary>The other pages.</summary>
        OtherPages = 93,

        /// <summary>The other mono pages.</summary>
        OtherPagesMono = 94,

        /// <summary>The other color pages.</summary>
        OtherPagesColor = 95,

        /// <summary>The other full color pages.</summary>
        OtherPagesFullColor = 96,

        /// <summary>The two color pages.</summary>
        OtherPagesTwoColor = 97,

        /// <summary>The single color pages.</summary>
        OtherPagesSingleColor = 98,

        /// <summary>The scans using mono.</summary>
        ScansUsageMono = 99,

        /// <summary>The scans using color.</summary>
        ScansUsageColor = 100,

        /// <summary>The scans made using copy are mono.</summary>
        ScansCopyMono = 101,

        /// <summary>The scans made using copy are color.</summary>
        ScansCopyColor = 102,

        /// <summary>The scans made using fax are mono.</summary>
        ScansFaxMono = 103,

        /// <summary>The scans made using fax are color.</summary>
        ScansFaxColor = 104,

        /// <summary>The scans made using email are mono.</summary>
        ScansemailMono = 105,

        /// <summary>The scans made using email are color.</summary>
        ScansemailColor = 106,

        /// <summary>The scans made using net are mono.</summary>
        ScansNetMono = 107,

        /// <summary>The scans made using net are color.</summary>
        ScansNetColor = 108,

        /// <summary>The total pages are full color.</summary>
        TotalPagesFullColor = 111,
     
        /// <summary>The total pages are two color.</summary>
        TotalPagesTwoColor = 112,

        /// <summary>The total pages are single color.</summary>
        TotalPagesSingleColor = 113,

        /// <summary>The usage pages are full color.</summary>
        UsagePagesFullColor = 114,
     
        /// <summary>The usage pages are two color.</summary>
        UsagePagesTwoColor = 115,

        /// <summary>The usage pages are single color.</summary>
        UsagePagesSingleColor = 116,

        /// <summary>The printer pages are full color.</summary>
        PrinterPagesFullColor = 117,
     
        /// <summary>The printer pages are two color.</summary>
        PrinterPagesTwoColor = 118,

        /// <summary>The printer pages are single color.</summary>
        PrinterPagesSingleColor = 119,

        /// <summary>The large pages are full color.</summary>
        LargePagesFullColor = 124,
     
        /// <summary>The large pages are two color.</summary>
        LargePagesTwoColor = 125,

        /// <summary>The large pages are single color.</summary>
        LargePagesSingleColor = 126,

        /// <summary>The linear feet.</summary>
        LinearFeet = 127,

        /// <summary>The total impressions.</summary>
        TotalImpressions = 55,

        /// <summary>The mono impressions.</summary>
        TotalImpressionsMono = 56,

        /// <summary>The color impressions.</summary>
        TotalImpressionsColor = 57,

        /// <summary>The usage pages Accent color</summary>
        UsagePagesAccent = 249,

        /// <summary>The usage pages Accent color - for Presence</summary>
        PageCountAccentUsagePres = 250,

        /// <summary>The usage pages Full color - for Presence </summary>
        PageCountColorUsagePres = 251,

        /// <summary>The usage pages Accent color - for MAXIFY</summary>
        PageCountAccentUsageMax = 252,

        /// <summary>The usage pages Full color - for MAXIFY</summary>
        PageCountColorUsageMax = 253,

        /// <summary>The usage pages Full color - for misc printer</summary>
        PageCountColorUsageOther = 257,

        /// <summary>The extra large pages Total - for ECOSYS P</summary>
        ExtraLongImpressionsTotal = 254,

        /// <summary>The extra large pages Mono - for ECOSYS P</summary>
        ExtraLongImpressionsMono = 255,

        /// <summary>The extra large pages Full color - for ECOSYS P</summary>
        ExtraLongImpressionsColor = 256,
    }
}
