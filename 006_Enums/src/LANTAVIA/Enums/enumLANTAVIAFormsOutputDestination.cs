using System;

namespace LANTAVIA.Enums
{
    [Flags]
    public enum enumLANTAVIAFormsOutputDestination
    {
        /// <summary>
        /// PreviewWindow has no number written, so it takes 1. RealOutputs (15) is 1, 2, 4 and 8
        /// combined.
        /// </summary>
        Unknown = 0,
        PreviewWindow,
        DirectToPrinter = 2,
        SaveToPDF = 4,
        SaveToHTML = 5,
        SaveToImageFormat = 8,
        RealOutputs = 15,
        AppendedReport = 1024
    }
}
