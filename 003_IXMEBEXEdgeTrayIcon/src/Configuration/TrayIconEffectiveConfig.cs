/*
 * Layers several configs by argument order, dropping null entries when constructed.
 */
using System.Collections.Generic;
using System.Linq;

namespace IXMEBEX.Edge.TrayIcon.Configuration
{
    public class TrayIconEffectiveConfig : ITrayIconConfig
    {
        protected IEnumerable<ITrayIconConfig> Configs { get; set; }

        public TrayIconEffectiveConfig(params ITrayIconConfig[] configs)
        {
            Configs = configs.Where(x => x != null).ToList(); // local copy
        }

        #region ITrayiconConfig

        /// <summary>
        /// Earlier sources win: for example, file null followed by default false gives false, and
        /// if no source sets the value the result is null.
        /// </summary>
        public bool? RemoteEnabled => Configs.FirstOrDefault(x => x.RemoteEnabled != null)?.RemoteEnabled;

        #endregion
    }
}
