namespace Zenvivia.Printing.PrinterProcessors.StuffedCartridges
{
    /// <summary>
    /// The phases of a StuffedCartridge record (its Phase): the level is rescaled to the larger capacity, then the
    /// per-page rate is fixed, then the level is projected from that rate.
    /// </summary>
    internal static class Phase
    {
        internal const int Overprint = 0;
        internal const int OverprintVerifying = 1;
        internal const int OverprintTracking = 2;
    }
}
