namespace Zenvivia.Printing.PrinterProcessors.Tasks.Toshiba
{
    using System;
    using System.CodeDom.Compiler;
    using System.Diagnostics.CodeAnalysis;
    using System.Xml.Serialization;

    /// <summary>
    /// Data for the toshiba data gathering.
    /// </summary>
    [Serializable]
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [XmlType(AnonymousType = true)]
    public enum DrumUnitCounterName
    {
        /// <remarks/>
        [XmlEnum("c")]
        Cyan,

        /// <remarks/>
        [XmlEnum("k")]
        Black,

        /// <remarks/>
        [XmlEnum("m")]
        Magenta,

        /// <remarks/>
        maintenance,

        /// <remarks/>
        [XmlEnum("y")]
        Yellow
    }

    /// <summary>
    /// Data for the toshiba data gathering.
    /// </summary>
    [Serializable]
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [XmlType(AnonymousType = true)]
    public enum FuserCounterName
    {
        /// <remarks/>
        cleaner,

        /// <remarks/>
        lowerheatroller,

        /// <remarks/>
        maintenance,

        /// <remarks/>
        unit,

        /// <remarks/>
        upperheatroller
    }

    /// <summary>
    /// Data for the toshiba data gathering.
    /// </summary>
    [Serializable]
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [XmlType(AnonymousType = true)]
    public enum PreventativeMaintenanceCounterName
    {
        /// <remarks/>
        mainpm
    }

    /// <summary>
    /// Data for the toshiba data gathering.
    /// </summary>
    [Serializable]
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [XmlType(AnonymousType = true)]
    public enum TransferBeltCounterName
    {
        /// <remarks/>
        maintenance,

        /// <remarks/>
        unit
    }

    /// <summary>Used for Toshiba SOAP API Calls</summary>
    [Serializable]
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [XmlType(AnonymousType = true)]
    public enum DDCCommonDataSendSetting
    {
        /// <remarks/>
        SCHEDULE,

        /// <remarks/>
        TEMPORARY,

        /// <remarks/>
        ALERT
    }

    /// <summary>Used for Toshiba SOAP API Calls</summary>
    [Serializable]
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [XmlType(AnonymousType = true)]
    public enum OptionsFlagName
    {
        /// <remarks/>
        color,

        /// <remarks/>
        copy,

        /// <remarks/>
        fax,

        /// <remarks/>
        print,

        /// <remarks/>
        scan,
    }

    /// <summary>Used for Toshiba SOAP API Calls</summary>
    [Serializable]
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [XmlType(AnonymousType = true)]
    [XmlRoot(Namespace = "", IsNullable = false)]
    public enum AutoSupplyOrder
    {
        /// <remarks/>
        FAX,

        /// <remarks/>
        MAIL,

        /// <remarks/>
        HTTP,

        /// <remarks/>
        OFF,
    }

    /// <summary>Used for Toshiba SOAP API Calls</summary>
    [Serializable]
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [XmlType(AnonymousType = true)]
    public enum FlagName
    {
        /// <remarks/>
        changed,
    }

    /// <summary>Used for Toshiba SOAP API Calls</summary>
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [XmlType(AnonymousType = true)]
    [Serializable]
    public enum CounterColor
    {
        /// <remarks/>
        BLACK,

        /// <remarks/>
        FULL,

        /// <remarks/>
        TWIN,
    }

    /// <summary>Used for Toshiba SOAP API Calls</summary>
    [Serializable]
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [XmlType(AnonymousType = true)]
    public enum CounterMode
    {
        /// <remarks/>
        FAX,

        /// <remarks/>
        PRINT,

        /// <remarks/>
        SCAN,
    }

    /// <summary>Used for Toshiba SOAP API Calls</summary>
    [Serializable]
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [XmlType(AnonymousType = true)]
    public enum CounterType
    {
        /// <remarks/>
        COPY,

        /// <remarks/>
        FAX,

        /// <remarks/>
        LIST,

        /// <remarks/>
        NET,

        /// <remarks/>
        PRINT,

        /// <remarks/>
        RECEIVE,

        /// <remarks/>
        TRANSMIT,
    }

    /// <summary>Used for Toshiba SOAP API Calls</summary>
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [XmlType(AnonymousType = true)]
    [Serializable]
    public enum SendSettingTiming
    {
        /// <remarks/>
        SCHEDULE,

        /// <remarks/>
        TEMPORARY,

        /// <remarks/>
        ALERT,
    }
}
