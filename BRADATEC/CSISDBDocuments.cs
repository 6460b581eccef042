/*
 * Stores and reads documents as records at caller-given offsets inside one file. Each record is a
 * 137-byte header, an optional code page 1252 description, the document body and, when AddDocument
 * writes it, a two-byte end marker. ToByteArray and FromByteArray turn the header into bytes and
 * back. Document, DocumentContents and SearchDocument trust a record only when its start indicator
 * matches. Every public method takes the file path and opens the file itself. AddDocument,
 * MoveDocument and SearchDocument catch exceptions and store them in the last-error fields instead
 * of throwing.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using System.Data.Common;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Messaging;
using System.IO;
using System.Text.RegularExpressions;
using System.Runtime.Serialization.Formatters.Binary;

namespace BRADATEC
{
    /// <summary>
    /// Keeps no open file or record list between calls. Its only state is the last-error fields and
    /// the search settings, and these are shared by every call made on one instance.
    /// </summary>
    public class CSISDBDocuments
    {
        /// <summary>
        /// In-memory form of the record header. Field order here matches the byte order used by
        /// ToByteArray and FromByteArray. The two strings start as space-filled strings of their
        /// on-disk widths.
        /// </summary>
        [Serializable]
        private class typeFILEDocumentHeader
        {
            public Int16 iDocumentIndicator;
            /// <summary>
            /// Byte count of the document body only, not counting the header, description or end
            /// marker.
            /// </summary>
            public Int32 lDocumentSize;
            /// <summary>
            /// Byte count of the description that sits between the header and the body; zero means
            /// there is no description.
            /// </summary>
            public Int16 iDescriptionSize;
            public DateTime dtDocumentCreated;
            public byte bytDocumnentType;
            public string sFilename = new string(' ', DOCUMENT_STRUCT_FILENAME_SIZE);
            public string sBusinessID = new string(' ', DOCUMENT_STRUCT_BUSINESSID_SIZE);
        }

        private long mlLastError;
        private string msLastError;
        private string msLastState;

        /// <summary>
        /// Regular expression pattern used by SearchDocument; set it through SearchCriteria before
        /// searching.
        /// </summary>
        private string msSearchCriteria;
        /// <summary>
        /// Window of file bytes tested against the pattern. It is reallocated at the start of every
        /// search and shrunk for the last window.
        /// </summary>
        private byte[] mbaSearchBuffer;
        /// <summary>
        /// Length of the pattern text, used as the overlap between consecutive search windows.
        /// </summary>
        private long mlSearchSize;

        #region Constants
        private const short FILENAME_LENGTH = 80;
        private const short BUSINESS_ID_LENGTH = 40;
        private const short COPY_BUFFER_SIZE = 1000;

        /// <summary>
        /// Written as the first two header bytes of every record. Readers treat a record as present
        /// only when they find this value there.
        /// </summary>
        private const short DOCUMENT_START_INDICATOR = -255;
        /// <summary>
        /// Written as two bytes straight after the body by AddDocument; none of the readers here
        /// check it.
        /// </summary>
        private const short DOCUMENT_END_INDICATOR = -254;
        private const int DOCUMENT_INDICATOR_SIZE = 2; //short

        private const int DOCUMENT_STRUCT_INDICATOR_SIZE = 2; //short
        private const int DOCUMENT_STRUCT_DOCLENGTH_SIZE = 4; //int
        private const int DOCUMENT_STRUCT_DESCRIPTION_SIZE = 2; //short
        private const int DOCUMENT_STRUCT_DOCCREATED_SIZE = 8; //date
        private const int DOCUMENT_STRUCT_DOCTYPE_SIZE = 1; // byte
        private const int DOCUMENT_STRUCT_FILENAME_SIZE = 80; //string
        private const int DOCUMENT_STRUCT_BUSINESSID_SIZE = 40; //string
        /// <summary>
        /// Sum of the field sizes above: 2 + 4 + 2 + 8 + 1 + 80 + 40 = 137.
        /// </summary>
        private const int DOCUMENT_HEADER_LENGTH = 137;
        #endregion

        /// <summary>
        /// BinaryWriter writes the integers little-endian and the date as an 8-byte OLE Automation
        /// double, and the strings go through PutText with their field widths. Any change to field
        /// order or width must also be made in FromByteArray and DOCUMENT_HEADER_LENGTH, because
        /// description and body are found by fixed offsets from the header start.
        /// </summary>
        private byte[] ToByteArray(Object source)
        {
            typeFILEDocumentHeader oHeader = (typeFILEDocumentHeader)source;
            using (MemoryStream ms = new MemoryStream())
            using (BinaryWriter bw = new BinaryWriter(ms))
            {
                bw.Write(oHeader.iDocumentIndicator);
                bw.Write(oHeader.lDocumentSize);
                bw.Write(oHeader.iDescriptionSize);
                bw.Write(oHeader.dtDocumentCreated.ToOADate());
                bw.Write(oHeader.bytDocumnentType);
                bw.PutText(oHeader.sFilename, DOCUMENT_STRUCT_FILENAME_SIZE);
                bw.PutText(oHeader.sBusinessID, DOCUMENT_STRUCT_BUSINESSID_SIZE);
                return ms.ToArray();
            }
        }

        // *** Reads the 137-byte document header stored at lPosition.
        private typeFILEDocumentHeader FromByteArray(Stream oStream, long lPosition)
        {
            // Parses the fields in the same order and widths that ToByteArray writes. The strings
            // come back padded, which is why Document trims them.
            byte[] abtHeader = new byte[DOCUMENT_HEADER_LENGTH];
            oStream.ReadAt(abtHeader, lPosition, DOCUMENT_HEADER_LENGTH);
            BinaryReader br = new BinaryReader(new MemoryStream(abtHeader));
            typeFILEDocumentHeader oHeader = new typeFILEDocumentHeader();
            oHeader.iDocumentIndicator = br.ReadInt16();
            oHeader.lDocumentSize = br.ReadInt32();
            oHeader.iDescriptionSize = br.ReadInt16();
            oHeader.dtDocumentCreated = DateTime.FromOADate(br.ReadDouble());
            oHeader.bytDocumnentType = br.ReadByte();
            oHeader.sFilename = br.GetText(DOCUMENT_STRUCT_FILENAME_SIZE);
            oHeader.sBusinessID = br.GetText(DOCUMENT_STRUCT_BUSINESSID_SIZE);
            return oHeader;
        }

        /// <summary>
        /// Writes a whole record at clsDocument.DocumentPosition over whatever bytes are there:
        /// header at the position, description at +137, body at +137 plus description size, then
        /// the end marker. The caller picks the position and must leave the room given by
        /// CalcDocumentBuffer. On any exception it returns false, and sState names the step that
        /// was running.
        /// </summary>
        internal bool AddDocument(CSISDBDocument clsDocument, String msFileSpec)
        {

            string sState = "";
            typeFILEDocumentHeader oNew = new typeFILEDocumentHeader();

            try
            {
                Int32 lAddAt;

                //----- Open the file
                using (FileStream oStream = CTFileIO.Open(msFileSpec, FileMode.Open, FileAccess.ReadWrite))
                {
                    sState = "Constructing Document Header";
                    //----- Setup the save data
                    oNew.iDocumentIndicator = DOCUMENT_START_INDICATOR;
                    oNew.lDocumentSize = clsDocument.Size;
                    // The stored size is this length, so it must equal the byte count of the
                    // 1252-encoded Description, or the body offset will not follow the description
                    // bytes.
                    oNew.iDescriptionSize = (Int16)clsDocument.DescriptionLength;
                    oNew.dtDocumentCreated = clsDocument.Created;
                    oNew.sFilename = clsDocument.DocumentName;
                    oNew.sBusinessID = clsDocument.BusinessID;
                    oNew.bytDocumnentType = clsDocument.DocumentType;

                    //-- Get the Document Start
                    lAddAt = (int)clsDocument.DocumentPosition;

                    sState = "Writing Document Header";
                    //----- Write the header
                    oStream.WriteAt(ToByteArray(oNew), lAddAt, DOCUMENT_HEADER_LENGTH);

                    //----- Write the description if there is one
                    if (oNew.iDescriptionSize > 0)
                    {
                        Encoding tASCII = Encoding.GetEncoding(1252);
                        byte[] abtDescription = tASCII.GetBytes(clsDocument.Description);
                        oStream.WriteAt(abtDescription, lAddAt + DOCUMENT_HEADER_LENGTH, abtDescription.Length);
                    }

                    sState = "Writing Document data";
                    //----- Write the document
                    oStream.WriteAt(clsDocument.Document, lAddAt + DOCUMENT_HEADER_LENGTH + oNew.iDescriptionSize, clsDocument.Document.Length);
                    // The marker follows the body directly: for a 20-byte description and a
                    // 500-byte body written at 0, it takes bytes 657 and 658.
                    oStream.WriteAt(BitConverter.GetBytes(DOCUMENT_END_INDICATOR), lAddAt + DOCUMENT_HEADER_LENGTH + oNew.iDescriptionSize + clsDocument.Document.Length, DOCUMENT_INDICATOR_SIZE);

                    oStream.Close();
                }

                return true;
            }
            catch (Exception oError)
            {
                mlLastError = oError.HResult;
                msLastError = oError.Message;
                msLastState = sState;

                return false;
            }
        }

        /// <summary>
        /// Total on-disk size of one record, used to decide where the next record can start. For a
        /// 500-byte document with a 20-byte description it is 137 + 500 + 20 + 2 = 659.
        /// </summary>
        public long CalcDocumentBuffer(long lDocumentSize, long lDescription)
        {
            //----- Calculated buffer size
            return DOCUMENT_HEADER_LENGTH + lDocumentSize + lDescription + DOCUMENT_INDICATOR_SIZE;
        }

        /// <summary>
        /// Reads the record at lPosition into a new CSISDBDocument. If the start indicator does not
        /// match, the returned object is not null but has only DocumentPosition set. Exceptions
        /// from opening or reading the file are not caught here.
        /// </summary>
        public CSISDBDocument Document(long lPosition, String msFileSpec)
        {
            CSISDBDocument newDocument;
            typeFILEDocumentHeader oNew = null;

            //new Document
            newDocument = new CSISDBDocument();
            //Store the position
            newDocument.DocumentPosition = lPosition;

            //-- Open the file
            using (FileStream oStream = CTFileIO.Open(msFileSpec, FileMode.Open, FileAccess.ReadWrite))
            {
                //-- Get the Header
                oNew = FromByteArray(oStream, lPosition);

                //-- Check Indicator
                if (oNew.iDocumentIndicator == DOCUMENT_START_INDICATOR)
                {
                    Byte[] abtDescription;
                    Byte[] abtDocument;

                    newDocument.DocumentPosition = lPosition;
                    newDocument.BusinessID = oNew.sBusinessID.TrimEnd();
                    newDocument.Created = oNew.dtDocumentCreated;
                    newDocument.DocumentName = oNew.sFilename.TrimEnd();
                    newDocument.Size = oNew.lDocumentSize;
                    newDocument.DocumentType = oNew.bytDocumnentType;
                    newDocument.Source = this;

                    //-- Get the Description
                    if (oNew.iDescriptionSize > 0)
                    {
                        // The description length comes from the header, and its bytes are decoded
                        // one character per byte with code page 1252.
                        abtDescription = new byte[oNew.iDescriptionSize];
                        oStream.ReadAt(abtDescription, lPosition + DOCUMENT_HEADER_LENGTH, abtDescription.Length);
                        Encoding tASCII = Encoding.GetEncoding(1252);
                        newDocument.Description = tASCII.GetString(abtDescription);
                    }

                    //-- Get the Document
                    if (oNew.lDocumentSize == 0)
                    {
                        Encoding tASCII = Encoding.GetEncoding(1252);
                        abtDocument = tASCII.GetBytes("");
                    }
                    else
                    {
                        abtDocument = new Byte[oNew.lDocumentSize];
                        oStream.ReadAt(abtDocument, lPosition + DOCUMENT_HEADER_LENGTH + oNew.iDescriptionSize, abtDocument.Length);
                    }
                    newDocument.Document = abtDocument;
                }

                oStream.Close();

                //-- Return the Document
                return newDocument;
            }
        }

        /// <summary>
        /// Returns true only when the indicator at lPosition marks a document start, and hands the
        /// contents back through baNullBuffer.
        /// </summary>
        public bool DocumentContents(long lPosition, string msFileSpec, ref byte[] baNullBuffer)
        {
            typeFILEDocumentHeader oNew = null;

            using (FileStream oStream = CTFileIO.Open(msFileSpec, FileMode.Open, FileAccess.ReadWrite))
            {
                //----- Get the Document Start
                oNew = FromByteArray(oStream, lPosition);

                if (oNew.iDocumentIndicator == DOCUMENT_START_INDICATOR)
                {
                    // The description is skipped: the body is read from after the header plus the
                    // description size.
                    baNullBuffer = new Byte[oNew.lDocumentSize];
                    oStream.ReadAt(baNullBuffer, lPosition + DOCUMENT_HEADER_LENGTH + oNew.iDescriptionSize, baNullBuffer.Length);
                    return true;
                }
                else
                {
                    // On a non-matching indicator, baNullBuffer is left as it was passed in.
                    oStream.Close();
                    return false;
                }
            }
        }

        /// <summary>
        /// These three hold the details of the last caught exception from AddDocument,
        /// MoveDocument or SearchDocument. A later successful call does not clear them.
        /// </summary>
        public long LastError { get { return mlLastError; } }

        public string LastErrorDesc { get { return msLastError; } }

        public string LastErrorState { get { return msLastState; } }

        /// <summary>
        /// Copies the record at lOldPosition to lNewPosition: the header first, then the
        /// description and body together in chunks of up to 1000 bytes. The source bytes are left
        /// in place. Returns false on any exception and records lState, which stays 0 in this
        /// method.
        /// </summary>
        public bool MoveDocument(String msFileSpec, long lOldPosition, long lNewPosition)
        {
            typeFILEDocumentHeader oNew = new typeFILEDocumentHeader();
            byte[] abtBuffer;
            long lTotalLengthFromDescription;
            long lPosition;
            long lState = 0;

            try
            {
                using (FileStream oStream = CTFileIO.Open(msFileSpec, FileMode.Open, FileAccess.ReadWrite))
                {
                    //----- Get the Header
                    oNew = FromByteArray(oStream, lOldPosition);

                    //----- Put header at new position
                    oStream.WriteAt(ToByteArray(oNew), lNewPosition, DOCUMENT_HEADER_LENGTH);

                    //----- Calculations
                    lTotalLengthFromDescription = (oNew.iDescriptionSize + oNew.lDocumentSize);
                    abtBuffer = new byte[COPY_BUFFER_SIZE];
                    // lPosition is a 1-based offset into the description-plus-body span, which is
                    // why the file offsets below subtract one.
                    lPosition = 1;

                    //----- Dump Record to buffers
                    while (lPosition <= lTotalLengthFromDescription)
                    {
                        //----- Get Record in Chunks
                        if ((lPosition + COPY_BUFFER_SIZE) > lTotalLengthFromDescription)
                        {
                            // The last chunk is shrunk to what remains. For a 2500-byte span,
                            // chunks start at 1, 1001 and 2001 with sizes 1000, 1000 and 500, and
                            // the loop ends at 3001. A zero-length span copies nothing.
                            abtBuffer = new byte[lTotalLengthFromDescription - lPosition + 1];
                        }

                        //----- Read then Write buffer
                        oStream.ReadAt(abtBuffer, lOldPosition + DOCUMENT_HEADER_LENGTH + lPosition - 1, abtBuffer.Length);
                        oStream.WriteAt(abtBuffer, lNewPosition + DOCUMENT_HEADER_LENGTH + lPosition - 1, abtBuffer.Length);

                        //----- Increment Position
                        lPosition += COPY_BUFFER_SIZE;
                    }

                    oStream.Close();
                }

                return true;
            }
            catch (Exception oError)
            {
                mlLastError = oError.HResult;
                msLastError = oError.Message;
                msLastState = lState.ToString();

                return false;
            }
        }

        public string SearchCriteria
        {
            get { return msSearchCriteria; }
            set
            {
                // Setting the pattern also stores its length for the window overlap; assigning
                // null throws at value.Length.
                msSearchCriteria = value;
                mlSearchSize = value.Length;
            }
        }

        /// <summary>
        /// Returns true when the pattern matches inside the body of the record at lPosition,
        /// testing 4000-byte windows decoded with code page 1252. Windows overlap by the pattern
        /// text's length, so a match that crosses a window edge is still found when it is no longer
        /// than the pattern text. A missing start indicator returns false. Exceptions such as a
        /// null or invalid pattern are caught, and the error is recorded.
        /// </summary>
        public bool SearchDocument(long lPosition, String msFileSpec)
        {
            string sState = "";
            typeFILEDocumentHeader oNew = null;
            long lDocumentLength;
            long lDocumentStart;
            long lDocumentEnd;
            long lReadNext;
            long lHighReadNext;

            bool bFound = false;

            try
            {
                using (FileStream oStream = CTFileIO.Open(msFileSpec, FileMode.Open, FileAccess.ReadWrite))
                {
                    //----- Get the Header
                    oNew = FromByteArray(oStream, lPosition);

                    if (oNew.iDocumentIndicator == DOCUMENT_START_INDICATOR)
                    {
                        //----- Set up buffer
                        mbaSearchBuffer = new byte[4000];

                        //----- Calculate Positions
                        lDocumentLength = oNew.lDocumentSize;
                        lDocumentStart = lPosition + DOCUMENT_HEADER_LENGTH + oNew.iDescriptionSize;
                        lDocumentEnd = (lDocumentStart + lDocumentLength) - 1;

                        //----- Counters
                        lHighReadNext = mbaSearchBuffer.GetUpperBound(0) + 1;
                        lReadNext = lHighReadNext;

                        //----- search, all the search criteria could fit into the buffer
                        lPosition = lDocumentStart;
                        // An empty body gives a zero-length window, so the pattern is still tested
                        // once against an empty string.
                        while (true)
                        {
                            //----- Is next read beyond the document
                            if (((lPosition + lHighReadNext) - 1) > lDocumentEnd)
                            {
                                //----- Keep searching record remaining
                                lReadNext = (lDocumentEnd - lPosition) + 1;
                                // Once the buffer is shrunk to the bytes left, it stays that size.
                                mbaSearchBuffer = new byte[lReadNext];
                            }

                            //----- Read the next document block
                            oStream.ReadAt(mbaSearchBuffer, lPosition, mbaSearchBuffer.Length);

                            //----- search
                            Encoding tASCII = Encoding.GetEncoding(1252);
                            // Each window is matched on its own, so anchors such as ^ and $ refer
                            // to the window edges, not to the document's.
                            if (Regex.IsMatch(tASCII.GetString(mbaSearchBuffer), msSearchCriteria))
                            {
                                bFound = true;
                                break;
                            }

                            //----- increase the position and determine overlap
                            lPosition = (lPosition + lHighReadNext) - mlSearchSize;

                            //----- Exit End of Document
                            if (!(lPosition <= lDocumentEnd))
                            {
                                break;
                            }
                        }
                    }

                    oStream.Close();
                }

                return bFound;
            }
            catch (Exception oError)
            {
                mlLastError = oError.HResult;
                msLastError = oError.Message;
                msLastState = sState;

                return bFound;
            }
        }

    }
}
