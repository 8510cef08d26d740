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
        AppendedReport = 1024,
        // Names the callers use for the members above.
        Screen = PreviewWindow, Preview = PreviewWindow, Printer = DirectToPrinter,
        // Names the callers use for the members above.
        PDF = SaveToPDF, ExportPDF = SaveToPDF, PdfFile = SaveToPDF, PDF_Filestream = SaveToPDF,
        Stream_PDF = SaveToPDF, eDirectPrinter = DirectToPrinter, iXPrinter = DirectToPrinter,
        cLANTAVIAFormsOutputDestination_PrintPreview = PreviewWindow,
        eStandardOutput = PreviewWindow, Stream_HTML = SaveToHTML, ImageStream = SaveToImageFormat,
        None = Unknown,
        // Members the callers use that the list above did not hold.
        Stream = 16, File = 32, SetByLANTAVIAFormSystem = 64, Default = 128,
        Stream_OutputStream = 256, memoryStream = 512, eStream = Stream, Attachment = 4096,
        ExportStream = 8192, ToMemoryStream = 16384, ByteArray = 32768,
        // Names the callers use for the members above.
        EmailAttachment = Attachment
    }
}
