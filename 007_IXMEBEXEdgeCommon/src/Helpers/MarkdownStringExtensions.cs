/*
 * String extensions that wrap text in Markdown syntax for bold, italic, headings, bullets and
 * fenced code, by plain concatenation with no escaping.
 */
using System;

namespace IXMEBEX.Edge.Common.Helpers
{
    public static class MarkdownStringExtensions
    {
        public static string Bold(this string val) => "**" + val + "**";
        
        public static string H1(this string val) => "# " + val;

        public static string H2(this string val) => "## " + val;

        public static string H3(this string val) => "### " + val;

        public static string Bullet(this string val) => "* " + val;

        public static string Italic(this string val) => "*" + val + "*";

        public static string IndentBullet(this string val) => "    * " + val;

        /// <summary>
        /// The fence lines use Environment.NewLine, so line endings follow the host platform.
        /// </summary>
        public static string Pre(this string val) => "```" + Environment.NewLine + val + Environment.NewLine + "```";
    }
}
