/*
 * Pulls all text from a file through the IFilter that Windows loads for it via LoadIFilter, reads
 * it into memory at once and then serves it as a TextReader. The constructor loads the filter and
 * runs ReadText, then releases the COM object even when reading throws. Peek, Read and ReadToEnd
 * then work only on the held string.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
    /// <summary>
    /// Reads the text of a document through the IFilter that Windows registers for its file type
    /// (query.dll LoadIFilter). Where no filter can be loaded the constructor throws.
    /// </summary>
    public class FilterReader : TextReader
    {
        /// <summary>
        /// Holds the whole extracted text; each read override delegates to it.
        /// </summary>
        private readonly StringReader _text;

        [DllImport("query.dll", CharSet = CharSet.Unicode)]
        private static extern int LoadIFilter(string pwcsPath, [MarshalAs(UnmanagedType.IUnknown)] object pUnkOuter, ref IFilter ppIUnk);

        public FilterReader(string fileName)
        {
            IFilter filter = null;
            // Either a non-zero HRESULT or no object counts as failure, and the message shows the
            // code as eight hex digits.
            int hr = LoadIFilter(fileName, null, ref filter);
            if (hr != 0 || filter == null)
                throw new IOException("No IFilter for " + fileName + " (0x" + hr.ToString("X8") + ")");

            try
            {
                _text = new StringReader(ReadText(filter));
            }
            finally
            {
                // Released here because all text has already been copied out by this point.
                Marshal.ReleaseComObject(filter);
            }
        }

        private static string ReadText(IFilter filter)
        {
            IFILTER_FLAGS flags;
            IFILTER_INIT init = IFILTER_INIT.CANON_PARAGRAPHS | IFILTER_INIT.HARD_LINE_BREAKS | IFILTER_INIT.CANON_HYPHENS | IFILTER_INIT.CANON_SPACES | IFILTER_INIT.APPLY_INDEX_ATTRIBUTES | IFILTER_INIT.INDEXING_ONLY;
            // Asks for normalized paragraphs, hyphens and spaces and for hard line breaks; any
            // result other than S_OK aborts the read.
            if (filter.Init(init, 0, IntPtr.Zero, out flags) != IFilterReturnCode.S_OK)
                throw new IOException("IFilter could not be initialised");

            var text = new StringBuilder();
            var buffer = new char[4096];
            STAT_CHUNK chunk;
            // The loop ends on any GetChunk result other than S_OK, whether that is the end of the
            // document or an error.
            while (filter.GetChunk(out chunk) == IFilterReturnCode.S_OK)
            {
                // Chunks without the text flag, such as property values, are skipped.
                if ((chunk.flags & CHUNKSTATE.CHUNK_TEXT) == 0)
                    continue;

                while (true)
                {
                    // length goes in as the buffer size and comes back as the number of characters
                    // written.
                    uint length = (uint)buffer.Length;
                    IFilterReturnCode code = filter.GetText(ref length, buffer);
                    // Any other code, such as no more text in this chunk, moves on to the next
                    // chunk.
                    if (code != IFilterReturnCode.S_OK && code != IFilterReturnCode.FILTER_S_LAST_TEXT)
                        break;
                    text.Append(buffer, 0, (int)length);
                    if (code == IFilterReturnCode.FILTER_S_LAST_TEXT)
                        break;
                }
                // A space keeps words from adjacent chunks apart.
                text.Append(' ');
            }
            return text.ToString();
        }

        public override int Peek()
        {
            return _text.Peek();
        }

        public override int Read()
        {
            return _text.Read();
        }

        public override string ReadToEnd()
        {
            return _text.ReadToEnd();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && _text != null)
                _text.Dispose();
            base.Dispose(disposing);
        }
    }

    internal enum IFilterReturnCode : uint
    {
        S_OK = 0,
        FILTER_S_LAST_TEXT = 0x00041709
    }

    [Flags]
    internal enum IFILTER_INIT : uint
    {
        CANON_PARAGRAPHS = 1,
        HARD_LINE_BREAKS = 2,
        CANON_HYPHENS = 4,
        CANON_SPACES = 8,
        APPLY_INDEX_ATTRIBUTES = 16,
        INDEXING_ONLY = 64
    }

    internal struct STAT_CHUNK
    {
        public int idChunk;
        public CHUNK_BREAKTYPE breakType;
        public CHUNKSTATE flags;
        public int locale;
        public FULLPROPSPEC attribute;
        public int idChunkSource;
        public int cwcStartSource;
        public int cwcLenSource;
    }
}
