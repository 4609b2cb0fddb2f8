/*
 * Holds thirty-one message texts as static fields shared across the assembly; since they are
 * neither readonly nor initialized here, every field stays null until some code assigns it, and a
 * later assignment changes what all readers see.
 */
namespace DataConversion
{
    class MessageStrings
    {
        /// <summary>
        /// Numbering runs two-digit from 01 to 31 with no gaps; a reader of any field gets null if
        /// that text was never assigned.
        /// </summary>
        internal static string MessageText01;
        internal static string MessageText02;
        internal static string MessageText03;
        internal static string MessageText04;
        internal static string MessageText05;
        internal static string MessageText06;
        internal static string MessageText07;
        internal static string MessageText08;
        internal static string MessageText09;
        internal static string MessageText10;
        internal static string MessageText11;
        internal static string MessageText12;
        internal static string MessageText13;
        internal static string MessageText14;
        internal static string MessageText15;
        internal static string MessageText16;
        internal static string MessageText17;
        internal static string MessageText18;
        internal static string MessageText19;
        internal static string MessageText20;
        internal static string MessageText21;
        internal static string MessageText22;
        internal static string MessageText23;
        internal static string MessageText24;
        internal static string MessageText25;
        internal static string MessageText26;
        internal static string MessageText27;
        internal static string MessageText28;
        internal static string MessageText29;
        internal static string MessageText30;
        /// <summary>
        /// MessageText31 closes the two-digit numbered set.
        /// </summary>
        internal static string MessageText31;
    }
}
