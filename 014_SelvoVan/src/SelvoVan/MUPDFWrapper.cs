using System;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace SelvoVan
{
    /// <summary>
    /// Static wrapper around one MuPDF context, stream and document shared by the whole process, so
    /// only one file can be open at a time and callers on different threads share the same handles.
    /// </summary>
    public class MUPDFWrapper
    {

        public enum openfileresult
        {
            success = 0,
            failure = 1,
            passwordprotected = 2,
            open_success = success,
            open_failure = passwordprotected
        }

        /// <summary>
        /// The three handles live together: a non-zero m_doc implies m_ctx and m_stm were set when
        /// it was opened, and closefile releases them in reverse order of creation.
        /// </summary>
        private static IntPtr m_ctx = IntPtr.Zero;
        private static IntPtr m_stm = IntPtr.Zero;
        private static IntPtr m_doc = IntPtr.Zero;

        /// <summary>
        /// Releases the document before the stream and the stream before the context, since both
        /// are created from the context and are dropped through it. Each handle is zeroed after its
        /// drop, so calling this twice, or with nothing open, does nothing. It always returns true.
        /// </summary>
        public static bool closefile()
        {
            if (m_doc != System.IntPtr.Zero)
            {
                if (Environment.Is64BitProcess)
                {
                    EntryPoints64.DropDocument(m_ctx, m_doc);
                }
                else
                {
                    EntryPoints32.DropDocument(m_ctx, m_doc);
                }
                m_doc = System.IntPtr.Zero;
            }
            if (m_stm != System.IntPtr.Zero)
            {
                if (Environment.Is64BitProcess)
                {
                    EntryPoints64.DropStream(m_ctx, m_stm);
                }
                else
                {
                    EntryPoints32.DropStream(m_ctx, m_stm);
                }
                m_stm = System.IntPtr.Zero;
            }
            if (m_ctx != System.IntPtr.Zero)
            {
                if (Environment.Is64BitProcess)
                {
                    EntryPoints64.DropContext(m_ctx);
                }
                else
                {
                    EntryPoints32.DropContext(m_ctx);
                }
                m_ctx = System.IntPtr.Zero;
            }
            return true;
        }

        /// <summary>
        /// Closes whatever is open, checks that the file starts with the PDF signature, then builds
        /// the context, stream and document in that order. On failure or a password-protected file
        /// every handle is released before returning, so only a success result leaves a document
        /// open for PageCount and PageBitmap.
        /// </summary>
        public static openfileresult openfile(string sFileName)
        {
            //check if this is a pdf file
            //---------------------------
            
            bool bIsPDF = false;
            
            //close usually disposes handles, but sometimes dispose doesn't clear the underlying handle
            //so, when closing might cause exception, we destroy references
            try
            {
                // If releasing the old handles throws, they are only zeroed below, so the next
                // open starts from a clean state at the cost of leaving the old native objects
                // unreleased.
                closefile();
            }
            catch
            {
                m_stm = System.IntPtr.Zero;
                m_doc = System.IntPtr.Zero;
                m_ctx = System.IntPtr.Zero;
            }

            //initialize file information
            FileStream oFileStream = null;
            // Both readers are closed before MuPDF opens the file by name, so the header check
            // never holds the file open while the native code reads it.
            BinaryReader oBinaryReader = null;
            //then try getting file contents via binary reader
            try
            {
                //pdf first 5 bytes are '%PDF-'
                byte[] headerBytes = null;
                
                //initialize file and reader
                oFileStream = new FileStream(sFileName, FileMode.Open, FileAccess.Read);
                oBinaryReader = new BinaryReader(oFileStream);
                
                FileInfo oFileInfo = new FileInfo(sFileName);
                // Files of five bytes or fewer are rejected without reading; only the first four
                // of the five bytes read are compared.
                if (oFileInfo.Length > 5L)
                {
                    //read bytes
                    headerBytes = oBinaryReader.ReadBytes(5);
                    //if first bytes are %PDF
                    if ((headerBytes[0] == 0x25) && (headerBytes[1] == 80) && (headerBytes[2] == 68) && (headerBytes[3] == 70))
                    {
                        bIsPDF = true;
                    }
                }
            }
            catch
            {
            }
            // Every close and reset is wrapped separately so a failure closing the reader still
            // lets the stream be closed.
            try
            {
                //close reader
                if (oBinaryReader != null)
                {
                    try
                    {
                        oBinaryReader.Close();
                    }
                    catch
                    {
                    }
                    
                    oBinaryReader = null;
                }
            }
            catch
            {
            }
            //close stream
            try
            {
                if (oFileStream != null)
                {
                    try
                    {
                        oFileStream.Close();
                    }
                    catch
                    {
                    }
                    
                    oFileStream = null;
                }
            }
            catch
            {
            }

            //check if our file checks are complete
            //-------------------------------------
            
            //just return failure if we know it isn't a pdf
            if (bIsPDF == false)
            {
                // No native context has been created at this point, so there is nothing to
                // release.
                return openfileresult.failure;
            }

            //if file is actually a pdf, then we initialize one of mupdf's context (PLEASE ONLY ONE CONTEXT)
            try
            {
                // The bitness of the running process picks the matching native library; every
                // later call must use the same one as the context.
                if (Environment.Is64BitProcess)
                {
                    m_ctx = EntryPoints64.NewContext();
                }
                else
                {
                    m_ctx = EntryPoints32.NewContext();
                }
            }
            catch
            {
                try
                {
                    //if this throws error, it means it might not be able to clear mupdf's m_ctx, m_stm, or m_doc
                    closefile();
                }
                catch
                {
                    m_stm = System.IntPtr.Zero;
                    m_doc = System.IntPtr.Zero;
                    m_ctx = System.IntPtr.Zero;
                }
            }

            //if we're able to initialize mupdf's context,
            if (m_ctx != System.IntPtr.Zero)
            {
                //we open the file (as stream)
                try
                {
                    // Runs only when a context exists; a failed context leaves m_ctx zero and
                    // skips both this and the document step.
                    if (Environment.Is64BitProcess)
                    {
                        m_stm = EntryPoints64.OpenFile(m_ctx, sFileName);
                    }
                    else
                    {
                        m_stm = EntryPoints32.OpenFile(m_ctx, sFileName);
                    }
                    
                }
                catch
                {
                    //if error, we suppose we're unable to open the file
                    try
                    {
                        //release the resources allocated
                        closefile();
                    }
                    catch
                    {
                        m_stm = System.IntPtr.Zero;
                        m_doc = System.IntPtr.Zero;
                        m_ctx = System.IntPtr.Zero;
                    }
                }
            }

            //if we're able to open the file, then we open the document
            if (m_ctx != System.IntPtr.Zero)
            {
                //we open the document from the stream
                try
                {
                    if (Environment.Is64BitProcess)
                    {
                        m_doc = EntryPoints64.OpenDocumentStream(m_ctx, m_stm);
                    }
                    else
                    {
                        m_doc = EntryPoints32.OpenDocumentStream(m_ctx, m_stm);
                    }
                }
                catch
                {
                    //if error, we suppose it's unable to open the file
                    try
                    {
                        //release allocated resources
                        closefile();
                    }
                    catch
                    {
                        m_stm = System.IntPtr.Zero;
                        m_doc = System.IntPtr.Zero;
                        m_ctx = System.IntPtr.Zero;
                    }
                }
            }
            
            //if, for some reason the document is zero,
            if (m_doc == System.IntPtr.Zero)
            {
                try
                {
                    //we close the opened file
                    closefile();
                }
                catch
                {
                    m_stm = System.IntPtr.Zero;
                    m_doc = System.IntPtr.Zero;
                    m_ctx = System.IntPtr.Zero;
                }
                //return fail since unable to open the file
                return openfileresult.failure;
            }
            else
            {
                //we successfully opened the file. but is this file password-protected?
                if (Environment.Is64BitProcess)
                {
                        // A password-protected file is reported separately from failure and
                        // closed, since no password entry is offered here.
                        if (EntryPoints64.NeedsPassword(m_ctx, m_doc))
                        {
                        //if it's password protected we close the file
                            closefile();
                        //and treat it as unable to open the file thru an enum
                            return openfileresult.passwordprotected;
                        }
                }
                else
                {
                    if (EntryPoints32.NeedsPassword(m_ctx, m_doc))
                    {
                        //if it's password protected we close the file
                        closefile();
                        //and treat it as unable to open the file thru an enum
                        return openfileresult.passwordprotected;
                    }
                }
                
            }

            //we return openfile success
            return openfileresult.success;
        }
        
        
        //get the page count of the pdf
        public static int PageCount()
        {
            //if our document isn't initialized, we return 0
            if (m_doc == System.IntPtr.Zero)
            {
                return 0;
            }
            
            //our return variable
            int pageCount = 0;
            try
            {
                //we ask our mupdf libs about the page count
                if (Environment.Is64BitProcess)
                {
                    pageCount = EntryPoints64.CountPages(m_ctx, m_doc);
                }
                else
                {
                    pageCount = EntryPoints32.CountPages(m_ctx, m_doc);
                }
            }
            catch
            {
                //the return value stays zero if any error thrown
            }
            return pageCount;
        }

        /// <summary>
        /// Loads page nPage, reads its bounds and renders it to a bitmap, or returns null when
        /// nothing is open, the page cannot be loaded or rendering fails. The page handle is
        /// dropped on both the error path and the success path.
        /// </summary>
        public static Bitmap PageBitmap(int nPage)
        {
            //return value
            Bitmap oBitmap = null;
            
            //if our document isn't initialized, we return null
            if (m_doc == System.IntPtr.Zero)
            {
                return null;
            }
            
            //this will contain the page handle of the currently rendering page
            IntPtr ptrPage = IntPtr.Zero;
            
            //first we try loading the page
            try
            {
                if (Environment.Is64BitProcess)
                {
                    ptrPage = EntryPoints64.LoadPage(m_ctx, m_doc, nPage);
                }
                else
                {
                    ptrPage = EntryPoints32.LoadPage(m_ctx, m_doc, nPage);
                }
            }
            catch
            {
                //if error, we return null since the page isn't loaded
                ptrPage = IntPtr.Zero;
            }
            
            //if we fail on loading the page, then we return null
            if (ptrPage == System.IntPtr.Zero)
            {
                return null;
            }


            try
            {

                //initialize a value where the size of the page will be stored
                Rectangle oRectangle;
                // BoundPage fills this through ref, so it must start initialised.
                oRectangle = default(Rectangle);

                //use mupdf entrypoint (native call) to request page dimensions
                if (Environment.Is64BitProcess)
                {
                    EntryPoints64.BoundPage(m_ctx, ptrPage, ref oRectangle);
                }
                else
                {
                    EntryPoints32.BoundPage(m_ctx, ptrPage, ref oRectangle);
                }

                //we have our dimension stored in oRectangle. let's ask our worker translator to request a bitmap export
                //of our pdf into memory
                oBitmap = MUPDFWrapperInternal.RenderPage(m_ctx, m_doc, ptrPage, oRectangle);

            }
            catch
            {
                //on error, we drop the page reference
                try
                {
                    if (Environment.Is64BitProcess)
                    {
                        EntryPoints64.DropPage(m_ctx, ptrPage);
                    }
                    else
                    {
                        EntryPoints32.DropPage(m_ctx, ptrPage);
                    }
                }
                catch
                {
                }
                
                //we dispose our bitmap
                if (oBitmap != null)
                {
                    try
                    {
                        oBitmap.Dispose();
                    }
                    catch
                    {
                        
                    }
                    // Cleared so the success-path drop below is skipped, since the page was
                    // already dropped here.
                    oBitmap = null;
                }
                    
            }

            //if our working worker creates a bitmap, then we drop the page from mupdf.
            //we can now proceed with displaying the bitmap we've extracted
            if (oBitmap != null)
            {
                //drop the page from mupdf cache
                if (Environment.Is64BitProcess)
                {
                    EntryPoints64.DropPage(m_ctx, ptrPage);
                }
                else
                {
                    EntryPoints32.DropPage(m_ctx, ptrPage);
                }
            }
            
            //return value
            return oBitmap;
        }

        /// <summary>
        /// Encodes as JPEG, so the displayed image is lossy and has no alpha channel. Returns false
        /// instead of throwing when encoding fails.
        /// </summary>
        private static bool SaveBitmapToMemory(System.Drawing.Bitmap oBitmap, MemoryStream oMemoryStream)
        {
            try
            {
                oBitmap.Save(oMemoryStream, ImageFormat.Jpeg);
            }
            catch
            {
                return false;
            }
            
            return true;
        }

        /// <summary>
        /// Renders page nPage and converts it to a frozen BitmapImage that can be used from any
        /// thread, or returns null on any failure. The intermediate bitmap and memory stream are
        /// disposed on every path.
        /// </summary>
        public static BitmapImage PageImageSource(int nPage)
        {
            System.Drawing.Bitmap oBitmap = null;

            try
            {
                oBitmap = PageBitmap(nPage);
            }
            catch
            {
                if (oBitmap != null)
                {
                    try
                    {
                        oBitmap.Dispose();
                    }
                    catch
                    {
                        
                    }
                    oBitmap = null;
                }
                oBitmap = null;
            }

            //if null it fails
            if (oBitmap == null)
            {
                return null;
            }

            MemoryStream oMemoryStream = null;
            try
            {
                oMemoryStream = new MemoryStream();
            }
            catch
            {
                oMemoryStream = null;
            }
            if (oMemoryStream != null)
            {
                bool bSaveBitmapSuccess = false;
                try
                {
                    bSaveBitmapSuccess = SaveBitmapToMemory(oBitmap, oMemoryStream);
                }
                catch
                {
                    bSaveBitmapSuccess = false;
                }

                if (bSaveBitmapSuccess == false)
                {
                    try
                    {
                        oMemoryStream.Close();
                    }
                    catch
                    {
                    }
                    try
                    {
                        oMemoryStream.Dispose();
                    }
                    catch
                    {
                    }
                    try
                    {
                        // A failed encode closes the whole document, not just this page, so later
                        // PageCount calls return 0 until openfile is called again. The loop ends
                        // at once because closefile always returns true.
                        while (MUPDFWrapper.closefile() == false)
                        {
                            continue;
                        }
                    }
                    catch
                    {
                        
                    }
                    return null;
                }
            }

            //if null, it fails
            if (oMemoryStream == null)
            {
                return null;
            }

            BitmapImage oBitmapImage = null;
            try
            {
                oBitmapImage = new BitmapImage();
            }
            catch
            {
                oBitmapImage = null;
            }
            if (oBitmapImage == null)
            {

                try
                {
                    oMemoryStream.Close();
                }
                catch
                {
                }
                try
                {
                    oMemoryStream.Dispose();
                }
                catch
                {
                }
                return null;
            }
            else
            {
                try
                {
                    oBitmapImage.BeginInit();
                    // The stream must be rewound after Save, or the decoder reads from the end and
                    // finds no data.
                    oMemoryStream.Seek(0, SeekOrigin.Begin);
                    // OnLoad decodes the whole image during EndInit, which is what allows the
                    // stream to be closed and disposed straight afterwards.
                    oBitmapImage.CacheOption = BitmapCacheOption.OnLoad;
                    oBitmapImage.StreamSource = oMemoryStream;
                    oBitmapImage.EndInit();

                    if (oBitmapImage.CanFreeze)
                    {
                        // Freezing makes the image read-only so it can be passed to another
                        // thread, such as the UI thread.
                        oBitmapImage.Freeze();
                    }

                    try
                    {
                        oMemoryStream.Close();
                    }
                    catch
                    {
                    }
                    try
                    {
                        oMemoryStream.Dispose();
                    }
                    catch
                    {
                    }
                    try
                    {
                        oBitmap.Dispose();
                    }catch
                    {
                        
                    }
                    try
                    {
                        oBitmap = null;
                    }
                    catch
                    {
                    }
                }
                catch
                {
                    try
                    {
                        if (oBitmapImage != null)
                        {
                            oBitmapImage = null;
                        }
                    }
                    catch
                    {
                    }
                    try
                    {
                        if (oMemoryStream != null)
                        {
                            oMemoryStream.Close();
                        }

                        try
                        {
                            oMemoryStream.Dispose();
                        }
                        catch
                        {
                        }
                            oMemoryStream = null;
                    }
                    catch
                    {
                    }
                    try
                    {
                        if (oMemoryStream != null)
                        {
                            oMemoryStream.Dispose();
                        }

                        oMemoryStream = null;
                    }
                    catch
                    {
                        
                    }

                    try
                    {
                        if (oBitmap != null)
                        {
                            oBitmap.Dispose();
                        }
                    }
                    catch
                    {
                        
                    }
                    oBitmap = null;
                    return null;
                }
            }

            return oBitmapImage;
        }
    }
}
