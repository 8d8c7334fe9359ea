using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;
using Docnet.Core;
using Docnet.Core.Converters;
using Docnet.Core.Exceptions;
using Docnet.Core.Models;
using Docnet.Core.Readers;

namespace SelvoVan
{
    /// <summary>
    /// The native PDF entry points MUPDFWrapper calls: context, stream, document and page handles.
    /// The work is done by PDFium through Docnet.Core, whose build step copies the pdfium library
    /// for the process bitness beside the assembly. Handles are GCHandles to the managed objects.
    /// </summary>
    internal abstract class PdfEntryPoints
    {
        /// <summary>Scale from PDF points (1/72 inch) to rendered pixels: 144 dpi.</summary>
        internal const double RenderScale = 2.0;

        private sealed class PdfStream { public byte[] Data; }
        private sealed class PdfDocument { public IDocReader Reader; public bool NeedsPassword; }

        private static IntPtr ToHandle(object o) { return GCHandle.ToIntPtr(GCHandle.Alloc(o)); }
        private static T FromHandle<T>(IntPtr h) { return (T)GCHandle.FromIntPtr(h).Target; }
        private static void Free(IntPtr h)
        {
            GCHandle oHandle = GCHandle.FromIntPtr(h);
            IDisposable oDisposable = oHandle.Target as IDisposable;
            oHandle.Free();
            if (oDisposable != null) oDisposable.Dispose();
        }

        public static IntPtr NewContext() { return ToHandle(DocLib.Instance); }

        public static IntPtr OpenFile(IntPtr ctx, string sFileName)
        {
            return ToHandle(new PdfStream { Data = File.ReadAllBytes(sFileName) });
        }

        /// <summary>
        /// Opens the document held by the stream. A file that asks for a password still gives a
        /// document, whose NeedsPassword is true; any other load error throws.
        /// </summary>
        public static IntPtr OpenDocumentStream(IntPtr ctx, IntPtr stm)
        {
            PdfDocument oDoc = new PdfDocument();
            try
            {
                oDoc.Reader = FromHandle<IDocLib>(ctx).GetDocReader(FromHandle<PdfStream>(stm).Data, new PageDimensions(RenderScale));
            }
            catch (DocnetLoadDocumentException ex)
            {
                if (ex.Message.IndexOf("password", StringComparison.OrdinalIgnoreCase) < 0) throw;
                oDoc.NeedsPassword = true;
            }
            return ToHandle(oDoc);
        }

        public static bool NeedsPassword(IntPtr ctx, IntPtr doc) { return FromHandle<PdfDocument>(doc).NeedsPassword; }

        public static int CountPages(IntPtr ctx, IntPtr doc) { return FromHandle<PdfDocument>(doc).Reader.GetPageCount(); }

        public static IntPtr LoadPage(IntPtr ctx, IntPtr doc, int nPage)
        {
            return ToHandle(FromHandle<PdfDocument>(doc).Reader.GetPageReader(nPage));
        }

        /// <summary>Fills the page bounds in rendered pixels.</summary>
        public static void BoundPage(IntPtr ctx, IntPtr page, ref Rectangle oRectangle)
        {
            IPageReader oPage = FromHandle<IPageReader>(page);
            oRectangle = new Rectangle(0, 0, oPage.GetPageWidth(), oPage.GetPageHeight());
        }

        internal static IPageReader Page(IntPtr page) { return FromHandle<IPageReader>(page); }

        public static void DropPage(IntPtr ctx, IntPtr page) { Free(page); }

        public static void DropDocument(IntPtr ctx, IntPtr doc)
        {
            GCHandle oHandle = GCHandle.FromIntPtr(doc);
            PdfDocument oDoc = (PdfDocument)oHandle.Target;
            oHandle.Free();
            if (oDoc.Reader != null) oDoc.Reader.Dispose();
        }

        public static void DropStream(IntPtr ctx, IntPtr stm) { GCHandle.FromIntPtr(stm).Free(); }

        public static void DropContext(IntPtr ctx) { GCHandle.FromIntPtr(ctx).Free(); }
    }

    /// <summary>Entry points used in a 64-bit process.</summary>
    internal abstract class EntryPoints64 : PdfEntryPoints { }

    /// <summary>Entry points used in a 32-bit process.</summary>
    internal abstract class EntryPoints32 : PdfEntryPoints { }

    internal static class MUPDFWrapperInternal
    {
        /// <summary>
        /// Renders a loaded page on white into a 32-bit bitmap of the bounds' size, marked 144 dpi
        /// so that it shows at the page's printed size.
        /// </summary>
        public static Bitmap RenderPage(IntPtr ctx, IntPtr doc, IntPtr page, Rectangle oRectangle)
        {
            byte[] abPixels = PdfEntryPoints.Page(page).GetImage(new NaiveTransparencyRemover(255, 255, 255));
            Bitmap oBitmap = new Bitmap(oRectangle.Width, oRectangle.Height, PixelFormat.Format32bppArgb);
            BitmapData oData = oBitmap.LockBits(new Rectangle(0, 0, oRectangle.Width, oRectangle.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb);
            for (int nRow = 0; nRow < oRectangle.Height; nRow++)
            {
                Marshal.Copy(abPixels, nRow * oRectangle.Width * 4, oData.Scan0 + nRow * oData.Stride, oRectangle.Width * 4);
            }
            oBitmap.UnlockBits(oData);
            oBitmap.SetResolution((float)(72 * PdfEntryPoints.RenderScale), (float)(72 * PdfEntryPoints.RenderScale));
            return oBitmap;
        }
    }
}
