using System;
using System.IO;
using System.Text.RegularExpressions;
using IXMEBEX.Edge.Common.Models;

namespace IXMEBEX.Edge.Common.Helpers
{
    public static class InstallerHelper
    {
        private static readonly Regex ServerAndPin = new Regex(@"(?<=^|[_/\\])(?<server>(?:https?://)?[a-z0-9][a-z0-9.\-]*(?::\d+)?/?)!\s*(?<pin>[a-z0-9]+(?:-[a-z0-9]+)*)?", RegexOptions.IgnoreCase);
        private static readonly Regex PinOnly = new Regex(@"(?:^|[\s_()\[\]-])(?<pin>[0-9a-f]{8}(?:-[0-9a-f]{4}){3}-[0-9a-f]{12}|(?=[a-z0-9]*\d)[a-z0-9]{8,}(?!-[0-9a-f]{4}(?:-|$)))(?:$|[\s_()\[\]-])", RegexOptions.IgnoreCase);
        private static readonly Regex Beta = new Regex(@"(?:^|[\s_()\[\].-])beta(?:$|[\s_()\[\].-])", RegexOptions.IgnoreCase);

        /// <summary>
        /// The activation PIN, hub server and release channel held in an installer's file name or a set-pin value,
        /// written "server.url! PIN" (either part may be missing; the server is the whole text before "!", in an installer's name
        /// the text after its last "_", "/" or "\\", and only a host name or URL); a "beta" part selects the beta channel.
        /// </summary>
        public static ExtractMetadataResult ExtractMetadata(string input, Action<string> log)
        {
            if (string.IsNullOrWhiteSpace(input))
                return null;

            var name = input.Trim();
            if (!name.Contains("!"))
                name = Path.GetFileName(name);
            name = Regex.Replace(name, @"\.(exe|msi|pkg|sh|zip|tar\.gz)$", "", RegexOptions.IgnoreCase);

            var result = new ExtractMetadataResult();
            var match = ServerAndPin.Match(name);
            if (match.Success)
            {
                var server = match.Groups["server"].Value.TrimEnd('/');
                result.ServerUrl = (server.Contains("://") ? server : "https://" + server) + "/";
                result.Pin = match.Groups["pin"].Value.NullIfEmpty();
            }
            else
            {
                result.Pin = PinOnly.Match(name).Groups["pin"].Value.NullIfEmpty();
            }

            if (Beta.IsMatch(name))
                result.ReleaseChannel = ReleaseChannel.BetaProduction;

            log?.Invoke($"Found in \"{input}\": PIN {result.Pin ?? "(none)"}, server {result.ServerUrl ?? "(none)"}, release channel {result.ReleaseChannel?.ToString() ?? "(none)"}");
            return result;
        }

        private static string NullIfEmpty(this string value) => string.IsNullOrEmpty(value) ? null : value;
    }
}
