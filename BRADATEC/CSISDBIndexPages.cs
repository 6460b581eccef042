/*
 * Keeps the index of a document store file as a chain of index pages, each a 14-byte header
 * followed by 100 fixed 187-byte entry slots, with each header holding the file position of the
 * next page. InitializeNew lays out a first page and InitializeRead loads an existing chain into
 * two tables, muaPages and muaEntries. NextFreeIndex and AddEntry then append entries,
 * CheckOutEntry, CheckInEntry and DeleteEntry rewrite one entry's status field, and CompressQuick
 * packs the surviving entries and their documents over deleted ones. Methods that open the file
 * through CTFileIO and catch exceptions store the HResult, the message and the current step in the
 * error fields and return false. AllocateBlockSize must be set to a positive value before any page
 * is created or read, because it is the growth step for the tables.
 */
using System;
using System.IO;
using System.Data.SqlClient;

namespace BRADATEC
{
    /// <summary>
    /// Both tables are used from index 1 and slot 0 stays unused. Every entry slot belongs to a
    /// page: page k owns slots (k-1)*100+1 to k*100, because CreateIndexPage and ReadIndexPage each
    /// advance mlEntriesAllocated by MAX_INDEXES_PER_PAGE per page.
    /// </summary>
    public class CSISDBIndexPages
    {
        /// <summary>
        /// Writes a page header as 14 bytes or an entry as 187 bytes, in on-disk field order.
        /// Anything that is not a header, including null, is written as an entry, and null gives a
        /// default blank entry; ReadIndexPage and Class_Initialize rely on this to size their
        /// buffers. Long fields are cast to 4-byte int and int fields to 2-byte short, so in the
        /// default unchecked context, values outside those ranges keep only their low bytes.
        /// </summary>
        private byte[] ToByteArray(object source)
        {
            using (var stream = new System.IO.MemoryStream())
            using (var writer = new BinaryWriter(stream))
            {
                if (source is typeFILEPageHeader stHeader)
                {
                    writer.Write((short)stHeader.iIndexIndicator);
                    writer.Write((int)stHeader.lPageSize);
                    writer.Write((int)stHeader.lNextPagePos);
                    writer.Write((short)stHeader.iPageEntryBuffer);
                    writer.Write((short)stHeader.iIndexesUsed);
                }
                else
                {
                    typeFILELeafIndex stEntry = source as typeFILELeafIndex ?? new typeFILELeafIndex();
                    writer.PutText(stEntry.sAddedby, EMPLOYEENAME_LENGTH);
                    writer.PutText(stEntry.sCheckOutID, DOCUMENT_STATUS_LENGTH);
                    writer.Write((int)stEntry.lDocumentPos);
                    writer.Write((short)stEntry.iDescriptionSize);
                    writer.Write((int)stEntry.lDocumentSize);
                    // The date is stored as an 8-byte OLE Automation double, which matches
                    // LEAF_STRUCT_DOCCREATEDDATE_SIZE.
                    writer.Write(stEntry.dtDocumentCreated.ToOADate());
                    writer.Write(stEntry.bytDocumentType);
                    writer.PutText(stEntry.sFileName, FILENAME_LENGTH);
                    writer.PutText(stEntry.sBusinessID, BUSINESS_ID_LENGTH);
                    writer.Write((int)stEntry.lDocumentFlags);
                    writer.PutText(stEntry.sReserved, RESERVED_LEAF_SIZE);
                }
                return stream.ToArray();
            }
        }

        // Reads back a page header or an entry in the order and widths that ToByteArray writes.
        private typeFILEPageHeader HeaderFromByteArray(byte[] source)
        {
            using (var reader = new BinaryReader(new MemoryStream(source)))
            {
                typeFILEPageHeader stHeader = new typeFILEPageHeader();
                stHeader.iIndexIndicator = reader.ReadInt16();
                stHeader.lPageSize = reader.ReadInt32();
                stHeader.lNextPagePos = reader.ReadInt32();
                stHeader.iPageEntryBuffer = reader.ReadInt16();
                stHeader.iIndexesUsed = reader.ReadInt16();
                return stHeader;
            }
        }

        private typeFILELeafIndex EntryFromByteArray(byte[] source)
        {
            using (var reader = new BinaryReader(new MemoryStream(source)))
            {
                typeFILELeafIndex stEntry = new typeFILELeafIndex();
                stEntry.sAddedby = reader.GetText(EMPLOYEENAME_LENGTH);
                stEntry.sCheckOutID = reader.GetText(DOCUMENT_STATUS_LENGTH);
                stEntry.lDocumentPos = reader.ReadInt32();
                stEntry.iDescriptionSize = reader.ReadInt16();
                stEntry.lDocumentSize = reader.ReadInt32();
                // FromOADate reverses the ToOADate conversion that ToByteArray uses when writing.
                stEntry.dtDocumentCreated = DateTime.FromOADate(reader.ReadDouble());
                stEntry.bytDocumentType = reader.ReadByte();
                stEntry.sFileName = reader.GetText(FILENAME_LENGTH);
                stEntry.sBusinessID = reader.GetText(BUSINESS_ID_LENGTH);
                stEntry.lDocumentFlags = reader.ReadInt32();
                stEntry.sReserved = reader.GetText(RESERVED_LEAF_SIZE);
                return stEntry;
            }
        }

        /// <summary>
        /// Written into every header that CreateIndexPage builds. ReadIndexPage rejects any page
        /// whose first two bytes decode to a different value.
        /// </summary>
        const int INDEX_INDICATOR = -256;
        const int EMPLOYEENAME_LENGTH = 20;
        const int DOCUMENT_STATUS_LENGTH = 4;
        const int FILENAME_LENGTH = 80;
        const int BUSINESS_ID_LENGTH = 40;
        const int RESERVED_LEAF_SIZE = 20;
        /// <summary>
        /// Fixed slot count of every page. A page therefore takes 14 + 100 * 187 = 18714 bytes,
        /// which is the largest lPageSize that ReadIndexPage accepts.
        /// </summary>
        const long MAX_INDEXES_PER_PAGE = 100L;
        const int PAGE_STRUCT_INDICATOR_SIZE = 2; // INT
        const int PAGE_STRUCT_PAGELENGTH_SIZE = 4; // LONG
        const int PAGE_STRUCT_NEXTPAGEPOS_SIZE = 4; // LONG
        const int PAGE_STRUCT_PAGEBUFFER_SIZE = 2; // INT
        const int PAGE_STRUCT_USEDINDEXES_SIZE = 2; // INT
        /// <summary>
        /// Adds up to 14. Class_Initialize compares this with the serialized size of a default
        /// header.
        /// </summary>
        const long PAGE_HEADER_LENGTH = PAGE_STRUCT_INDICATOR_SIZE + PAGE_STRUCT_PAGELENGTH_SIZE + PAGE_STRUCT_NEXTPAGEPOS_SIZE + PAGE_STRUCT_PAGEBUFFER_SIZE + PAGE_STRUCT_USEDINDEXES_SIZE;
        const int LEAF_STRUCT_ADDEDBY_SIZE = 20; // CHAR = EMPLOYEENAME_LENGTH
        const int LEAF_STRUCT_CHECKOUT_SIZE = 4; // CHAR = DOCUMENT_STATUS_LENGTH
        const int LEAF_STRUCT_DOCPOS_SIZE = 4; // LONG
        const int LEAF_STRUCT_DESCRIPTION_SIZE = 2; // INT
        const int LEAF_STRUCT_DOCLENGTH_SIZE = 4; // LONG
        const int LEAF_STRUCT_DOCCREATEDDATE_SIZE = 8; // date
        const int LEAF_STRUCT_DOCTYPE_SIZE = 1; // BYTE
        const int LEAF_STRUCT_FILENAME_SIZE = 80; // CHAR = FILENAME_LENGTH
        const int LEAF_STRUCT_BUSINESSID_SIZE = 40; // CHAR = BUSINESS_ID_LENGTH
        const int LEAF_STRUCT_DOCUMENTFLAGS_SIZE = 4; // LONG
        const int LEAF_STRUCT_REERVED = 20; // CHAR = RESERVED_LEAF_SIZE
        /// <summary>
        /// Adds up to 187 (20+4+4+2+4+8+1+80+40+4+20). Class_Initialize checks this against
        /// ToByteArray of a default entry, so any change to a width or to the write order must be
        /// made here as well.
        /// </summary>
        const int INDEX_ENTRY_LENGTH = LEAF_STRUCT_ADDEDBY_SIZE + LEAF_STRUCT_CHECKOUT_SIZE + LEAF_STRUCT_DOCPOS_SIZE + LEAF_STRUCT_DESCRIPTION_SIZE + LEAF_STRUCT_DOCLENGTH_SIZE + LEAF_STRUCT_DOCCREATEDDATE_SIZE + LEAF_STRUCT_DOCTYPE_SIZE + LEAF_STRUCT_FILENAME_SIZE + LEAF_STRUCT_BUSINESSID_SIZE + LEAF_STRUCT_DOCUMENTFLAGS_SIZE + LEAF_STRUCT_REERVED;


        /// <summary>
        /// Number of loaded pages. It is also the index of the last page in muaPages, which is the
        /// page AddEntry writes to.
        /// </summary>
        private long mlPages;
        /// <summary>
        /// Highest page index that muaPages can hold. It grows by mlAllocatedBlockSize.
        /// </summary>
        private long mlPagesReserved;
        /// <summary>
        /// Number of entry slots on the loaded pages. It rises by 100 for each page created or
        /// read.
        /// </summary>
        private long mlEntriesAllocated;
        /// <summary>
        /// Capacity marker for muaEntries, checked before a new slot is stored.
        /// </summary>
        private long mlEntriesReserved;
        /// <summary>
        /// Entries that hold a document. ReadIndexPage counts those with a positive document
        /// position, AddEntry adds one, and CompressQuick sets it to the number of entries kept.
        /// </summary>
        private long mlEntriesUsed;
        /// <summary>
        /// Elements are structs, so code that changes one copies it out, edits the copy and stores
        /// it back.
        /// </summary>
        private typeIndexPages[] muaPages;
        /// <summary>
        /// Elements are structs, but uIndexData inside each one is a class reference, so every copy
        /// of an entry shares the same record.
        /// </summary>
        private typeIndexEntry[] muaEntries;
        /// <summary>
        /// Growth step in pages. With zero, a needed growth adds nothing and the array access that
        /// follows throws, which the calling method catches and reports as false.
        /// </summary>
        private long mlAllocatedBlockSize = 0;

        // DLL ErrorProperties
        private long mlLastError;
        private string msLastError;
        /// <summary>
        /// Names the step that was running when the last error was recorded.
        /// </summary>
        private string msLastState;

        /// <summary>
        /// Writes a new entry for clsDocument on the last page, in the slot given by that page's
        /// iIndexesUsed, then raises that count on disk and in memory. The disk position comes from
        /// mlPages and the used count, not from lNexIndex, so the two match only when lNexIndex is
        /// the next slot of the last page, as NextFreeIndex returns it. If any step throws,
        /// sSection records which step it was.
        /// </summary>
        public virtual bool AddEntry(CSISDBDocument clsDocument, string msFileSpec, long lNexIndex, long FileSize)
        {
            string sSection = "";

            try
            {
                using (var oStream = CTFileIO.Open(msFileSpec, FileMode.Open, FileAccess.ReadWrite))
                {
                    sSection = "Intializing muaEntries";
                    // This is a struct copy, so it has to be stored back into the table after the
                    // write.
                    typeIndexEntry stIndexEntry = muaEntries[lNexIndex];


                    // Populate index entry data for Page tracking

                    stIndexEntry.lPageNumber = mlPages;
                    sSection = "Calculating Entry Position";
                    // Example: for a page at 1000 with 3 entries in use, the new entry goes at
                    // 1000 + 14 + 3 * 187 = 1575.
                    stIndexEntry.lEntryPos = muaPages[stIndexEntry.lPageNumber].lPagePos + PAGE_HEADER_LENGTH + (muaPages[stIndexEntry.lPageNumber].uPageHeader.iIndexesUsed * INDEX_ENTRY_LENGTH);
                    string sDocumentStatus = new String(' ', DOCUMENT_STATUS_LENGTH);

                    // Populate index entry data
                    sSection = "Population Index Entry Data";
                    stIndexEntry.uIndexData = new typeFILELeafIndex();
                    stIndexEntry.uIndexData.sAddedby = clsDocument.AddedBy; // 20 Bytes
                    stIndexEntry.uIndexData.sCheckOutID = sDocumentStatus; // 4 Bytes
                    // The document is placed one byte past the file end given by FileSize. The
                    // caller gets this position back through clsDocument.DocumentPosition.
                    stIndexEntry.uIndexData.lDocumentPos = FileSize + 1; // 4 Bytes
                    stIndexEntry.uIndexData.iDescriptionSize = clsDocument.DescriptionLength; // 2 Bytes
                    stIndexEntry.uIndexData.lDocumentSize = clsDocument.Size; // 4 Bytes
                    stIndexEntry.uIndexData.bytDocumentType = clsDocument.DocumentType; // 1 Byte
                    stIndexEntry.uIndexData.dtDocumentCreated = DateTime.Now; // 8 Bytes
                    stIndexEntry.uIndexData.sFileName = clsDocument.DocumentName; // 80 Bytes
                    stIndexEntry.uIndexData.sBusinessID = clsDocument.BusinessID; // 40 Bytes
                    stIndexEntry.uIndexData.lDocumentFlags = 0L; // 4 Bytes
                    // The reserved area is filled with NUL characters here, while a default record
                    // fills it with spaces.
                    stIndexEntry.uIndexData.sReserved = new String('\0', RESERVED_LEAF_SIZE); // 20 Bytes

                    // Relfect the updated document attributes back to its source
                    clsDocument.Created = DateTime.Now;
                    clsDocument.DocumentPosition = stIndexEntry.uIndexData.lDocumentPos;

                    // Write index entry data into the TFile index page at its calculated position
                    sSection = "Writing index entry";
                    byte[] newBuffer = ToByteArray(stIndexEntry.uIndexData);
                    oStream.WriteAt(newBuffer, stIndexEntry.lEntryPos, newBuffer.Length);
                    // Without this store, the table would keep the slot's old page number and
                    // position.
                    muaEntries[lNexIndex] = stIndexEntry;
                    mlEntriesUsed++;

                    // The header is a struct inside a struct, so it is copied out, raised and
                    // stored back before being serialized.
                    typeIndexPages stPage = muaPages[stIndexEntry.lPageNumber];
                    stPage.uPageHeader.iIndexesUsed = stPage.uPageHeader.iIndexesUsed + 1;
                    muaPages[stIndexEntry.lPageNumber] = stPage;
                    // Update the TFile index page header's index in use count
                    sSection = "Updating Page Header";
                    byte[] newBuffer2 = ToByteArray(stPage.uPageHeader);
                    oStream.WriteAt(newBuffer2, stPage.lPagePos, newBuffer2.Length);
                    oStream.Close();

                    return true;
                }
            }
            catch (Exception ex)
            {
                mlLastError = ex.HResult;
                msLastError = ex.Message;
                msLastState = "Adding Document entry to the TFile: " + sSection;
                return false;
            }

        }

        /// <summary>
        /// Growth step, in pages, for muaPages. ReadIndexPage also grows muaEntries by this many
        /// pages of 100 slots.
        /// </summary>
        public virtual long AllocateBlockSize
        {
            get
            {

                return mlAllocatedBlockSize;
            }
            set
            {
                mlAllocatedBlockSize = value;
            }
        }

        /// <summary>
        /// Writes lNewIndex into the status field of the entry at lVersionIndex, which links an
        /// older version to its newer one. FileList follows these numeric links to build version
        /// chains. Only this one entry is rewritten on disk.
        /// </summary>
        public virtual bool CheckInEntry(long lVersionIndex, long lNewIndex, string msFileSpec)
        {


            try
            {
                using (var oStream = CTFileIO.Open(msFileSpec, FileMode.Open, FileAccess.ReadWrite))
                {
                    // uIndexData is shared with the table, so the change is visible in memory even
                    // though this copy is not stored back.
                    typeIndexEntry stIndexEntry = muaEntries[lVersionIndex];
                    // The alignment 0000 equals zero, so the number is written without padding: 57
                    // becomes "57".
                    stIndexEntry.uIndexData.sCheckOutID = string.Format("{0,0000}", lNewIndex);

                    byte[] newBuffer = ToByteArray(stIndexEntry.uIndexData);
                    oStream.WriteAt(newBuffer, stIndexEntry.lEntryPos, newBuffer.Length);
                    oStream.Close();

                    return true;
                }
            }
            catch (Exception ex)
            {
                mlLastError = ex.HResult;
                msLastError = ex.Message;
                msLastState = "Checking in file version";
                return false;
            }
        }

        /// <summary>
        /// Marks the entry as checked out by writing "O" followed by the initials into its
        /// 4-character status field, then rewrites only that entry on disk.
        /// </summary>
        public virtual bool CheckOutEntry(long lVersionIndex, string sIntials, string msFileSpec)
        {
            try
            {
                using (var oStream = CTFileIO.Open(msFileSpec, FileMode.Open, FileAccess.ReadWrite))
                {
                    typeIndexEntry stIndexEntry = muaEntries[lVersionIndex];
                    string sBlank = new String(' ', DOCUMENT_STATUS_LENGTH);
                    // Blanks pad short initials and Substring cuts long ones: "JS" gives "OJS "
                    // and "ABCD" gives "OABC". A null sIntials concatenates as empty and gives "O"
                    // followed by three spaces.
                    stIndexEntry.uIndexData.sCheckOutID = ("O" + sIntials + sBlank).Substring(0, DOCUMENT_STATUS_LENGTH);

                    byte[] newBuffer = ToByteArray(stIndexEntry.uIndexData);
                    oStream.WriteAt(newBuffer, stIndexEntry.lEntryPos, newBuffer.Length);

                    oStream.Close();

                    return true;
                }
            }
            catch (Exception ex)
            {
                mlLastError = ex.HResult;
                msLastError = ex.Message;
                msLastState = "Checking out file version";
                return false;
            }
        }

        /// <summary>
        /// Closes the gaps left by deleted entries. It walks the used entries in order, copies each
        /// later surviving entry down into the next kept slot and moves its document to a packed
        /// position, and moves a page whenever the shifted entries reach it. Afterwards it rewrites
        /// the page headers and entries up to the last kept slot. Documents are packed starting
        /// right after the first page.
        /// </summary>
        public virtual bool CompressQuick(string msFileSpec, CSISDBDocuments clsDocuments)
        {
            // lIndex counts the deleted entries seen so far, so while it is zero nothing has to
            // move. lEntryIndex is the last kept slot, lAccepted is the entry count on page lPage,
            // and lDocWritePos is where the next document goes.
            long lEntryIndex, lPage, lPagePos, lIndex, lPageIndex;
            lIndex = 0L;
            long lDocWritePos;
            long lAccepted = 0L;

            lEntryIndex = 0L;
            lAccepted = 0L;
            lPage = 1L;
            long lSection = 0L;

            try
            {
                using (var oStream = CTFileIO.Open(msFileSpec, FileMode.Open, FileAccess.ReadWrite))
                {
                    // The first page stays where it is: for a page at 0 with a size of 18714,
                    // packing starts at 18714.
                    lDocWritePos = muaPages[lPage].lPagePos + muaPages[lPage].uPageHeader.lPageSize;
                    for (lPagePos = 1; lPagePos <= mlEntriesUsed; lPagePos++)
                    {
                        typeIndexEntry stIndexEntry = muaEntries[lPagePos];
                        // Entries whose status starts with X, as written by DeleteEntry, are
                        // dropped.
                        if (stIndexEntry.uIndexData.sCheckOutID.Substring(0, 1).ToUpper().Equals("X"))
                        {
                            lIndex++;
                        }
                        else
                        {
                            lAccepted++;
                            // Before the first deletion, each surviving entry keeps its slot and
                            // its document. Only the counters and lDocWritePos advance.
                            if (lIndex == 0L)
                            {
                                lEntryIndex = lPagePos;
                                if (muaEntries[lEntryIndex].lPageNumber > lPage)
                                {
                                    lAccepted = 1L;
                                    lPage = muaEntries[lEntryIndex].lPageNumber;
                                }
                            }
                            else
                            {
                                // Example: with entries 1 to 3 and entry 2 deleted, entry 3 is
                                // copied into slot 2. The page count becomes 2, the entry position
                                // becomes page position + 14 + 187, and the document moves to just
                                // after document 1's buffer.
                                lEntryIndex++;
                                // The entry data is shared with the old slot, so the document's
                                // old position is kept before the entry is given its new one.
                                long lMoveFrom = stIndexEntry.uIndexData.lDocumentPos;
                                muaEntries[lEntryIndex].uIndexData = stIndexEntry.uIndexData;
                                // If the target slot lies on a later page, that page moves to the
                                // current write position. It is linked from the previous page and
                                // becomes the end of the chain, and documents continue after it.
                                if (muaEntries[lEntryIndex].lPageNumber > lPage)
                                {
                                    lAccepted = 1L;
                                    lPage = muaEntries[lEntryIndex].lPageNumber;
                                    muaPages[lPage - 1L].uPageHeader.lNextPagePos = lDocWritePos;
                                    muaPages[lPage].lPagePos = lDocWritePos;
                                    muaPages[lPage].uPageHeader.lNextPagePos = 0L;
                                    lDocWritePos = lDocWritePos + muaPages[lPage].uPageHeader.lPageSize;
                                }
                                // Set only when entries move. The headers written below take their
                                // counts from here.
                                muaPages[lPage].uPageHeader.iIndexesUsed = (int)lAccepted;
                                muaEntries[lEntryIndex].uIndexData.lDocumentPos = lDocWritePos;
                                muaEntries[lEntryIndex].lEntryPos = muaPages[lPage].lPagePos + PAGE_HEADER_LENGTH + (lAccepted - 1L) * INDEX_ENTRY_LENGTH;
                                clsDocuments.MoveDocument(msFileSpec, lMoveFrom, lDocWritePos);
                            }
                            // Advances by the buffer size that CalcDocumentBuffer gives, whether
                            // or not the document moved, so later positions stay packed.
                            lDocWritePos = lDocWritePos + clsDocuments.CalcDocumentBuffer(stIndexEntry.uIndexData.lDocumentSize, stIndexEntry.uIndexData.iDescriptionSize);
                        }
                    }
                    // Headers are written only for pages 1 to lPage, the pages that still hold
                    // kept entries.
                    for (lPageIndex = 1; lPageIndex <= lPage; lPageIndex++)
                    {
                        byte[] newBuffer = ToByteArray(muaPages[lPageIndex].uPageHeader);
                        oStream.WriteAt(newBuffer, muaPages[lPageIndex].lPagePos, newBuffer.Length);
                    }

                    // All kept slots are written, including those before the first deletion whose
                    // data did not change.
                    for (lPagePos = 1; lPagePos <= lEntryIndex; lPagePos++)
                    {
                        byte[] newBuffer = ToByteArray(muaEntries[lPagePos].uIndexData);
                        oStream.WriteAt(newBuffer, muaEntries[lPagePos].lEntryPos, newBuffer.Length);
                    }

                    // mlEntriesAllocated keeps its value.
                    mlPages = lPage;
                    mlEntriesUsed = lEntryIndex;
                    oStream.Close();
                    return true;
                }
            }
            catch (Exception ex)
            {
                mlLastError = ex.HResult;
                msLastError = ex.Message;
                msLastState = lSection.ToString();
                return false;
            }
        }

        /// <summary>
        /// Marks the entry as deleted by writing "X" into its status, stamps the current time and
        /// rewrites the entry on disk. The slot and its document stay in place until CompressQuick
        /// skips them.
        /// </summary>
        public virtual bool DeleteEntry(long lVersionIndex, string msFileSpec)
        {
            try
            {
                using (var oStream = CTFileIO.Open(msFileSpec, FileMode.Open, FileAccess.ReadWrite))
                {
                    typeIndexEntry stIndexEntry = muaEntries[lVersionIndex];
                    stIndexEntry.uIndexData.sCheckOutID = "X";
                    // The deletion time overwrites the creation date.
                    stIndexEntry.uIndexData.dtDocumentCreated = DateTime.Now;

                    byte[] newBuffer = ToByteArray(stIndexEntry.uIndexData);
                    oStream.WriteAt(newBuffer, stIndexEntry.lEntryPos, newBuffer.Length);
                    oStream.Close();

                    return true;
                }
            }
            catch (Exception ex)
            {
                mlLastError = ex.HResult;
                msLastError = ex.Message;
                msLastState = "Checking out file version";
                return false;
            }
        }


        /// <summary>
        /// Appends a page at lPosition and makes it the last page. It writes a header with no
        /// entries used and no next page, then writes 100 blank entries after the header and
        /// registers each one as a new slot. It opens its own stream on msFileSpec.
        /// </summary>
        private bool CreateIndexPage(long lPosition, string msFileSpec)
        {

            string sSection = "";
            long lPagePos, lIndexPos;
            typeFILELeafIndex stEntry = new typeFILELeafIndex();


            try
            {
                using (var oStream = CTFileIO.Open(msFileSpec, FileMode.Open, FileAccess.ReadWrite))
                {
                    mlPages++;
                    if (mlPages > mlPagesReserved)
                    {
                        mlPagesReserved += mlAllocatedBlockSize;
                        // The tables are indexed from 1, so the array length is one more than the
                        // reserve.
                        Array.Resize(ref muaPages, (int)(mlPagesReserved + 1));
                    }
                    muaPages[mlPages].lPagePos = lPosition;
                    typeFILEPageHeader stHeader = muaPages[mlPages].uPageHeader;
                    stHeader.iIndexIndicator = INDEX_INDICATOR;
                    stHeader.lNextPagePos = 0L;
                    stHeader.iPageEntryBuffer = (int)MAX_INDEXES_PER_PAGE;
                    // 14 + 100 * 187 = 18714 bytes.
                    stHeader.lPageSize = PAGE_HEADER_LENGTH + (MAX_INDEXES_PER_PAGE * INDEX_ENTRY_LENGTH);
                    stHeader.iIndexesUsed = 0;
                    muaPages[mlPages].uPageHeader = stHeader;
                    sSection = "Obtaining file handle from the TFile";
                    sSection = "Writing index page header";

                    byte[] newBuffer2 = ToByteArray(muaPages[mlPages].uPageHeader);

                    oStream.WriteAt(newBuffer2, lPosition, newBuffer2.Length);

                    lIndexPos = lPosition + PAGE_HEADER_LENGTH;
                    string sAddedby = new String(' ', EMPLOYEENAME_LENGTH); ;
                    string sStatus = new String(' ', DOCUMENT_STATUS_LENGTH);
                    stEntry.sAddedby = sAddedby;
                    stEntry.sCheckOutID = sStatus;
                    stEntry.lDocumentPos = 0L;
                    // Blank entries have document position 0, which ReadIndexPage does not count
                    // as used. The text "01/01/1900" reads the same in month-first and day-first
                    // cultures.
                    stEntry.dtDocumentCreated = Convert.ToDateTime("01/01/1900");
                    stEntry.sFileName = new String('-', FILENAME_LENGTH);
                    stEntry.sBusinessID = new String('-', BUSINESS_ID_LENGTH);
                    for (lPagePos = 1L; lPagePos <= MAX_INDEXES_PER_PAGE; lPagePos++)
                    {
                        mlEntriesAllocated++;
                        // Example: starting from a reserve of 0, the first slot raises it to 0 + 1
                        // + 100 = 101 and the array to 102 elements. A second page reaches slot
                        // 101 and raises it to 101 + 101 + 100 = 302.
                        if (mlEntriesAllocated >= mlEntriesReserved)
                        {
                            mlEntriesReserved = mlEntriesReserved + mlEntriesAllocated + MAX_INDEXES_PER_PAGE;
                            Array.Resize(ref muaEntries, (int)(mlEntriesReserved + 1));
                        }

                        muaEntries[mlEntriesAllocated].lEntryPos = lIndexPos;
                        muaEntries[mlEntriesAllocated].lPageNumber = mlPages;

                        // The same blank record is serialized for every slot.
                        byte[] lpIndexBuffer = ToByteArray(stEntry);

                        oStream.WriteAt(lpIndexBuffer, lIndexPos, lpIndexBuffer.Length);

                        lIndexPos = lIndexPos + INDEX_ENTRY_LENGTH;
                    }

                    oStream.Close();

                    return true;
                }
            }
            catch (Exception ex)
            {
                mlLastError = ex.HResult;
                msLastError = ex.Message;
                msLastState = sSection;
                return false;
            }

        }

        /// <summary>
        /// Returns each version chain as name:first:next:... with chains separated by "|". Every
        /// slot not already reached from an earlier chain starts one, and the numeric status fields
        /// written by CheckInEntry lead to the next versions. Example: if slot 1's status is "4"
        /// and slot 4's status is not a number, the item is the name followed by ":1:4". All
        /// allocated slots are walked, including blank ones with dashed names.
        /// </summary>
        public virtual string FileList
        {
            get
            {
                string sReturn = "";
                string sIndex, sLink;
                for (long lCounter = 1L; lCounter <= mlEntriesAllocated; lCounter++)
                {
                    // An lTag of zero means no earlier chain has reached this slot.
                    if (muaEntries[lCounter].lTag == 0L)
                    {

                        typeFILELeafIndex stIndex = muaEntries[lCounter].uIndexData;
                        sIndex = stIndex.sFileName;
                        sLink = ":" + lCounter.ToString();
                        var lEntryHere = lCounter;
                        int num; //Just for use with int.TryParse
                        // Checked-out, deleted and blank statuses do not parse as numbers, which
                        // ends the chain. int.TryParse allows surrounding spaces.
                        while (int.TryParse(muaEntries[lEntryHere].uIndexData.sCheckOutID, out num))
                        {
                            var lNextEntry = System.Convert.ToInt64(muaEntries[lEntryHere].uIndexData.sCheckOutID);
                            // Tagging the next version with its predecessor stops the outer loop
                            // from starting a second chain at it.
                            muaEntries[lNextEntry].lTag = lEntryHere;
                            sLink = sLink + ":" + lNextEntry.ToString();
                            lEntryHere = lNextEntry;

                        }
                        sReturn = sReturn + "|" + sIndex + sLink;
                    }
                }

                // With no allocated slots, sReturn is empty and Substring(1) throws. This getter
                // does not catch that exception.
                return sReturn.Substring(1); // Skip the 1st pipe character.
            }
        }

        /// <summary>
        /// Returns the highest used slot whose trimmed stored name matches sFileName, ignoring
        /// case, or 0 when nothing matches. sFileName is upper-cased but not trimmed, so spaces
        /// around it prevent a match. A null sFileName throws.
        /// </summary>
        public virtual long FindLastFile(string sFileName)
        {
            long lFileIndex;
            long lReturn = 0L;
            sFileName = sFileName.ToUpper();
            for (lFileIndex = mlEntriesUsed; lFileIndex >= 1L; lFileIndex--)
            {
                if (muaEntries[lFileIndex].uIndexData.sFileName.Trim().ToUpper().Equals(sFileName))
                {
                    lReturn = lFileIndex;
                    break;
                }
            }
            return lReturn;
        }

        /// <summary>
        /// Clears any earlier error, then builds the first page at lPosition through
        /// CreateIndexPage, which records its own failure in the error fields.
        /// </summary>
        public virtual bool InitializeNew(long lPosition, string msFileSpec)


        {
            string sSection = "";

            try
            {
                ClearError();
                bool bLocalValue = true;
                if (CreateIndexPage(lPosition, msFileSpec))
                {
                    bLocalValue = true;
                }

                return bLocalValue;
            }
            catch (Exception ex)
            {
                mlLastError = ex.HResult;
                msLastError = ex.Message;
                msLastState = sSection;
                return false;
            }

        }


        /// <summary>
        /// Loads an existing index by following the page chain from lPosition. Each page is read,
        /// then the next position is taken from the header just loaded, until that position is 0 or
        /// a read fails. The counters are reset first, but the reserves and arrays are kept.
        /// FileSize sets the upper bound for every next-page link.
        /// </summary>
        public virtual bool InitializeRead(long lPosition, string msFileSpec, long FileSize)
        {
            string sSection = "";

            try
            {
                sSection = "Initialize TFile Index Pages";
                ClearError();
                long lIndexCounter;
                bool bReturn = true;
                mlEntriesAllocated = 0L;
                mlEntriesUsed = 0L;
                mlPages = 0L;

                lIndexCounter = lPosition;
                do
                {
                    if (ReadIndexPage(lIndexCounter, msFileSpec, FileSize) == false)
                    {
                        bReturn = false;
                        break;
                    }
                    // ReadIndexPage has just raised mlPages, so this reads the header of the page
                    // that was loaded.
                    lIndexCounter = muaPages[mlPages].uPageHeader.lNextPagePos;
                }
                while (lIndexCounter > 0L);

                return bReturn;
            }
            catch (Exception ex)
            {
                mlLastError = ex.HResult;
                msLastError = ex.Message;
                msLastState = sSection;
                return false;
            }
        }

        /// <summary>
        /// Returns the entry's fields on separate lines, or "0" followed by a message when lIndex
        /// is beyond the used entries. lIndex must be at least 1, because slot 0 holds no record
        /// and would throw.
        /// </summary>
        public virtual string ItemInfo(long lIndex)
        {
            string sReturn = Environment.NewLine;
            if (lIndex > mlEntriesUsed)
            {
                sReturn = "0" + sReturn + "Document does not exist";
            }
            else
            {
                // The status field is returned untrimmed. In the date format, hh is the 12-hour
                // clock with no AM/PM marker.
                typeFILELeafIndex stIndex = muaEntries[lIndex].uIndexData;
                // Fields are separated by new lines and the date is formatted as MM/dd/yyyy
                // hh:mm:ss.
                sReturn = lIndex.ToString() + sReturn + stIndex.lDocumentSize + sReturn + stIndex.lDocumentPos + sReturn + stIndex.sFileName.Trim() + sReturn + String.Format("{0:MM/dd/yyyy hh:mm:ss}", stIndex.dtDocumentCreated) + sReturn + stIndex.sAddedby.Trim() + sReturn + stIndex.sCheckOutID + sReturn + stIndex.sBusinessID.Trim() + sReturn + stIndex.bytDocumentType;
            }

            return sReturn;
        }

        public virtual long Items
        {
            // Returns the number of entries in the TFile index.
            get
            {
                return mlEntriesUsed;
            }
        }

        /// <summary>
        /// Takes lIndex as a table slot, which must be a loaded slot from 1 up.
        /// </summary>
        public virtual long DocumentPosition(long lIndex)
        {
            return muaEntries[lIndex].uIndexData.lDocumentPos;
        }

        /// <summary>
        /// Holds the HResult of the last caught exception, -1 after a failed index check, or 0
        /// after ClearError.
        /// </summary>
        public virtual long LastError
        {
            get
            {
                return mlLastError;
            }
        }

        public virtual string LastErrorDesc
        {
            get
            {
                return msLastError;
            }
        }

        public virtual string LastErrorState
        {
            get
            {
                return msLastState;
            }
        }

        /// <summary>
        /// Returns the slot for the next new entry, mlEntriesUsed + 1. When every allocated slot is
        /// in use, it first links the last page to a new page one byte past the file end, rewrites
        /// that header and calls CreateIndexPage; it returns 0 if that fails. Example: with 100 of
        /// 100 slots used and FileSize 20000, the new page goes at 20001 and 101 is returned. This
        /// method has no catch, so exceptions reach the caller.
        /// </summary>
        public virtual long NextFreeIndex(string msFileSpec, long FileSize)
        {
            long lPos;
            using (var oStream = CTFileIO.Open(msFileSpec, FileMode.Open, FileAccess.ReadWrite))
            {
                if (mlEntriesUsed == mlEntriesAllocated)
                {
                    lPos = FileSize + 1L;
                    muaPages[mlPages].uPageHeader.lNextPagePos = lPos;
                    byte[] newBuffer = ToByteArray(muaPages[mlPages].uPageHeader);
                    oStream.WriteAt(newBuffer, muaPages[mlPages].lPagePos, newBuffer.Length);
                    oStream.Close();
                    if (CreateIndexPage(lPos, msFileSpec))
                    {
                        return mlEntriesUsed + 1L;
                    }

                    return 0L;
                }
                return mlEntriesUsed + 1L;
            }

        }

        /// <summary>
        /// Loads the page at lPagePos as the next page. It checks the page order, reads and
        /// validates the header, then reads the page's used entries into the next 100 slots. A
        /// failed check sets the error fields and returns false without throwing.
        /// </summary>
        public bool ReadIndexPage(long lPagePos, string msFileSpec, long FileSize)
        {
            string sSection = "";
            long lPage;
            bool bIsValid = false;

            try
            {
                long lPagePosition, lPosition;
                typeFILELeafIndex stEntry = null;

                using (var oStream = CTFileIO.Open(msFileSpec, FileMode.Open, FileAccess.ReadWrite))
                {
                    // Every page must lie after all pages already loaded, so a link back to an
                    // earlier or the same position is reported as circular. Example: with pages at
                    // 0 and 18714 loaded, a link to 0 fails because 18714 >= 0.
                    for (lPage = 1L; lPage <= mlPages; lPage++)
                    {
                        if (muaPages[lPage].lPagePos >= lPagePos)
                        {
                            bIsValid = false;
                            mlLastError = -1L;
                            msLastError = "Corrput index - circular reference detected";
                            msLastState = "Reading index page (" + lPagePos.ToString() + ")";
                            return bIsValid;
                        }
                    }

                    // The page count is raised before the header is validated.
                    mlPages++;
                    if (mlPages > mlPagesReserved)
                    {
                        mlPagesReserved = mlPagesReserved + mlAllocatedBlockSize;
                        Array.Resize(ref muaPages, (int)(mlPagesReserved + 1));
                    }

                    sSection = "Reading index page header";

                    // The buffer is sized by serializing a header, which gives 14 bytes, and
                    // ReadAt fills it from the file.
                    byte[] header = ToByteArray(muaPages[mlPages].uPageHeader);
                    oStream.ReadAt(header, lPagePos, header.Length);
                    muaPages[mlPages].uPageHeader = HeaderFromByteArray(header);


                    sSection = "Verifying page integrity";
                    // Set before the checks so that a failed check leaves it naming this step.
                    // ClearError empties it on success.
                    msLastState = sSection;
                    typeFILEPageHeader stHeader = muaPages[mlPages].uPageHeader;
                    if (stHeader.iIndexIndicator != INDEX_INDICATOR)
                    {
                        mlLastError = -1L;
                        msLastError = "Invalid index page detected: indicator missing";
                    }
                    else if (stHeader.lPageSize > PAGE_HEADER_LENGTH + (MAX_INDEXES_PER_PAGE * INDEX_ENTRY_LENGTH))
                    {
                        mlLastError = -1L;
                        msLastError = "Invalid index page detected: page size corrupted";
                    }
                    else if ((stHeader.lNextPagePos < 0L) | (stHeader.lNextPagePos >= FileSize))
                    {
                        mlLastError = -1L;
                        msLastError = "Invalid index page detected: internal link outside file";
                    }
                    else if (stHeader.iPageEntryBuffer > MAX_INDEXES_PER_PAGE)
                    {
                        mlLastError = -1L;
                        msLastError = "Invalid index page detected: page buffer overrun";
                    }
                    else
                    {
                        ClearError();
                        typeIndexPages stPage = muaPages[mlPages];
                        stPage.lPagePos = lPagePos;
                        muaPages[mlPages] = stPage;

                        lPagePosition = lPagePos + PAGE_HEADER_LENGTH;
                        lPosition = 0L;

                        // Only iIndexesUsed entries are read. The page's remaining slots are left
                        // as they are in the table.
                        for (lPosition = 1L; lPosition <= stHeader.iIndexesUsed; lPosition++)
                        {
                            // stEntry is null on the first pass, which gives a default 187-byte
                            // buffer.
                            byte[] lpIndexBuffer = ToByteArray(stEntry);
                            oStream.ReadAt(lpIndexBuffer, lPagePosition, lpIndexBuffer.Length);
                            stEntry = EntryFromByteArray(lpIndexBuffer);

                            // Grows the table by AllocateBlockSize pages of 100 slots. A block
                            // size of 10, for example, adds 1000 slots.
                            if ((lPosition + mlEntriesAllocated) >= mlEntriesReserved)
                            {
                                mlEntriesReserved += mlAllocatedBlockSize * MAX_INDEXES_PER_PAGE;
                                Array.Resize(ref muaEntries, (int)mlEntriesReserved);
                            }

                            muaEntries[lPosition + mlEntriesAllocated].lEntryPos = lPagePosition;
                            muaEntries[lPosition + mlEntriesAllocated].lPageNumber = mlPages;
                            muaEntries[lPosition + mlEntriesAllocated].uIndexData = stEntry;
                            // Only entries with a positive document position count as used.
                            if (stEntry.lDocumentPos > 0L)
                            {
                                mlEntriesUsed++;
                            }

                            lPagePosition += INDEX_ENTRY_LENGTH;
                        }

                        // Advances by a full page whatever count was read, which keeps page k's
                        // slots at (k-1)*100+1 onward.
                        mlEntriesAllocated += MAX_INDEXES_PER_PAGE;
                        if (mlEntriesAllocated >= mlEntriesReserved)
                        {
                            mlEntriesReserved += mlAllocatedBlockSize * MAX_INDEXES_PER_PAGE;
                            Array.Resize(ref muaEntries, (int)mlEntriesReserved);
                        }
                        bIsValid = true;
                    }
                    oStream.Close();
                }

                return bIsValid;
            }
            catch (Exception ex)
            {
                mlLastError = ex.HResult;
                msLastError = ex.Message;
                msLastState = sSection;
                return false;
            }
        }

        /// <summary>
        /// Resets the error code, message and state, as done at the start of InitializeNew and
        /// InitializeRead and after a valid page read.
        /// </summary>
        public void ClearError()
        {
            mlLastError = 0L;
            msLastError = "";
            msLastState = "";
        }

        public CSISDBIndexPages()
        {
            Class_Initialize();
        }

        /// <summary>
        /// Creates one-element tables with only the unused slot 0. It then checks that ToByteArray
        /// gives 187 bytes for a default entry and 14 for a default header, and stops construction
        /// with an exception if either differs from the layout constants.
        /// </summary>
        private void Class_Initialize()
        {
            muaPages = new typeIndexPages[1];
            muaEntries = new typeIndexEntry[1];

            byte[] byteListMUAENTRIES = ToByteArray(muaEntries[0].uIndexData);
            if (byteListMUAENTRIES.Length != INDEX_ENTRY_LENGTH)
            {
                throw new System.Exception("CSISDBIndexPages.Class_Initialize, Invalid Leaf Index Definition Size - Please Recompile!");
            }

            byte[] byteListMUAPAGES = ToByteArray(muaPages[0].uPageHeader);
            if (byteListMUAPAGES.Length != PAGE_HEADER_LENGTH)
            {
                throw new System.Exception("CSISDBIndexPages.Class_Initialize, Invalid Page Index Definition Size - Please Recompile!");
            }
        }

        /// <summary>
        /// Replaces both tables with empty arrays.
        /// </summary>
        private void Class_Terminate()
        {
            muaPages = new typeIndexPages[0];
            muaEntries = new typeIndexEntry[0];
        }

        /// <summary>
        /// On-disk entry record. Strings default to spaces at their field widths, and long and int
        /// fields are written as 4 and 2 bytes. Because it is a class, all copies of a
        /// typeIndexEntry share one record.
        /// </summary>
        private class typeFILELeafIndex
        {
            public long lDocumentPos;
            public int iDescriptionSize;
            public long lDocumentSize;
            public DateTime dtDocumentCreated;
            public byte bytDocumentType;
            public long lDocumentFlags;
            public string sAddedby = new String(' ', EMPLOYEENAME_LENGTH);
            public string sCheckOutID = new String(' ', DOCUMENT_STATUS_LENGTH);
            public string sFileName = new String(' ', FILENAME_LENGTH);
            public string sBusinessID = new String(' ', BUSINESS_ID_LENGTH);
            public string sReserved = new String(' ', RESERVED_LEAF_SIZE);
        }

        /// <summary>
        /// On-disk page header. Its int and long fields are written as 2 and 4 bytes, 14 bytes in
        /// all.
        /// </summary>
        private struct typeFILEPageHeader
        {
            public int iIndexIndicator;
            public long lPageSize;
            public long lNextPagePos;
            public int iPageEntryBuffer;
            public int iIndexesUsed;
        }

        /// <summary>
        /// In-memory slot: the owning page number, the record's file position and the record
        /// itself. lTag is used only by FileList to mark slots reached through a version chain.
        /// </summary>
        private struct typeIndexEntry
        {
            public long lPageNumber;
            public long lEntryPos;
            public typeFILELeafIndex uIndexData;
            public long lTag;
        }

        /// <summary>
        /// A page's file position together with its header as loaded or last updated.
        /// </summary>
        private struct typeIndexPages
        {
            public long lPagePos;
            public typeFILEPageHeader uPageHeader;
        }
    }
}
