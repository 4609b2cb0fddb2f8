using System;

namespace BriroVan.Engine.Data
{
  [Serializable]
  public enum ZENVIVIACoverageNames
  {
    CovSumBlack = 40, // 0x00000028
    CovSumCyan = 41, // 0x00000029
    CovSumMagenta = 42, // 0x0000002A
    CovSumYellow = 43, // 0x0000002B
    CovAverageBlack = 48, // 0x00000030
    CovAverageCyan = 49, // 0x00000031
    CovAverageMagenta = 50, // 0x00000032
    CovAverageYellow = 51, // 0x00000033
  }
}
