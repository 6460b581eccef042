/*
 * Keeps a paged index of document entries inside the source's file: a table of 1000 four-byte page
 * offsets at a starting position, then a chain of pages, each with a 14-byte header and 100 fixed
 * 187-byte leaves. The reader runs in two modes. With only the offset table loaded, GetLeaf works
 * out a leaf's file offset from its index and reads it from disk. Once fully initialized,
 * InitializeRead follows the page chain through ReadIndexPage and keeps every header and leaf in
 * the 1-based arrays muaPages and muaEntries. Writers first force that full load through
 * ActivateIndexArrays, change the in-memory copy and write the changed leaf or header back at its
 * recorded offset. Version chains live in each leaf's 4-byte check-out field, and most methods
 * catch exceptions into the last-error fields instead of throwing.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.IO;

/// <summary>
/// This is used to display all the work and process information of SIS
/// </summary>
namespace BRADATEC
{
	/// <summary>
	/// All array indexes here are 1-based, so slot 0 of muaPages and muaEntries is never a real
	/// page or leaf; Class_Intialize uses slot 0 only for its size check.
	/// </summary>
	public class COptimizedReader:CSISDBIndexPages
	{
		//constants

		private const short INDEX_INDICATOR = -256;
		/// <summary>
		/// Fixed text widths on disk. Strings are read back with their padding, so code that
		/// compares or displays them trims first.
		/// </summary>
		private const int   EMPLOYEENAME_LENGTH = 20;
		private const int	DOCUMENT_STATUS_LENGTH = 4;
		private const int	FILENAME_LENGTH = 80;
		private const int	BUSINESS_ID_LENGTH = 40;
		/// <summary>
		/// Same value as LEAF_STRUCT_REERVED. The parser and writer use this constant while
		/// INDEX_ENTRY_LENGTH sums the other, so both must change together.
		/// </summary>
		private const int	RESERVED_LEAF_SIZE = 20;
		/// <summary>
		/// Each page has exactly this many leaf slots, so index n lives on page ((n - 1) / 100) +
		/// 1. ReadIndexPage and CreateIndexPage both advance mlEntriesAllocated by 100 per page to
		/// keep that numbering.
		/// </summary>
		private	const int	MAX_INDEXES_PER_PAGE = 100;
		/// <summary>
		/// The offset table holds 1000 pages. Later pages are still chained through lNextPagePos
		/// but get no table slot, so GetLeaf cannot reach them.
		/// </summary>
		private const int	PAGE_LOCATION_ENTRIES = 1000;
		/// <summary>
		/// 4000 bytes; the first page always starts this far after mlStartingPosition.
		/// </summary>
		private const int	PAGE_LOCATION_BUFFER_SIZE = PAGE_LOCATION_ENTRIES * 4;

		private const int	PAGE_STRUCT_INDICATOR_SIZE = 2;
		private const int	PAGE_STRUCT__PAGELENGTH_SIZE = 4;
		private const int	PAGE_STRUCT_NEXTPAGEPOS_SIZE = 4;
		private const int	PAGE_STRUCT_PAGEBUFFER_SIZE = 2;
		private const int	PAGE_STRUCT_USEDINDEXES_SIZE = 2;
		/// <summary>
		/// 14 bytes: indicator at 0, page size at 2, next page at 6, entry buffer at 10, indexes
		/// used at 12. This is the order that fromByteArrayToHeader and ToByteArray follow.
		/// </summary>
		private const int	PAGE_HEADER_LENGTH = PAGE_STRUCT_INDICATOR_SIZE +
												 PAGE_STRUCT__PAGELENGTH_SIZE +
												 PAGE_STRUCT_NEXTPAGEPOS_SIZE +
												 PAGE_STRUCT_PAGEBUFFER_SIZE +
												 PAGE_STRUCT_USEDINDEXES_SIZE;

		private const int	LEAF_STRUCT_ADDEDBY_SIZE = EMPLOYEENAME_LENGTH;
		private const int	LEAF_STRUCT_CHEKCOUT_SIZE = DOCUMENT_STATUS_LENGTH;
		private const int	LEAF_STRUCT_DOCPOS_SIZE = 4;
		private const int	LEAF_STRUCT_DESCRIPTION_SIZE = 2;
		private const int	LEAF_STRUCT_DOCLENGTH_SIZE = 4;
		private const int	LEAF_STRUCT_DOCCREATEDDATE_SIZE = 8;
		private const int	LEAF_STRUCT_DOCTYPE_SIZE = 1;
		private const int	LEAF_STRUCT_FILENAME_SIZE = FILENAME_LENGTH;
		private const int	LEAF_STRUCT_BUSINESSID_SIZE = BUSINESS_ID_LENGTH;
		private const int	LEAF_STRUCT_DOCUMENTFLAGS_SIZE = 4;
		private const int	LEAF_STRUCT_REERVED = 20;

		/// <summary>
		/// 187 bytes per leaf, at offsets: added-by 0, check-out 20, document position 24,
		/// description size 28, document size 30, created 34, type 42, file name 43, business ID
		/// 123, flags 163, reserved 167. A full page is 14 + 100 * 187 = 18714 bytes.
		/// </summary>
		private const int	INDEX_ENTRY_LENGTH = LEAF_STRUCT_ADDEDBY_SIZE +
											     LEAF_STRUCT_CHEKCOUT_SIZE +
												 LEAF_STRUCT_DOCPOS_SIZE +
												 LEAF_STRUCT_DESCRIPTION_SIZE +
												 LEAF_STRUCT_DOCLENGTH_SIZE +
												 LEAF_STRUCT_DOCCREATEDDATE_SIZE +
												 LEAF_STRUCT_DOCTYPE_SIZE +
												 LEAF_STRUCT_FILENAME_SIZE +
												 LEAF_STRUCT_BUSINESSID_SIZE +
												 LEAF_STRUCT_DOCUMENTFLAGS_SIZE +
												 LEAF_STRUCT_REERVED;
		
		//global variables
		private int mlPages;
		/// <summary>
		/// mlPages is both the page count and the index of the last page in muaPages. This field is
		/// the capacity muaPages was grown to (excluding slot 0), in steps of mlAllocateBlockSize.
		/// </summary>
		private int mlPagesReserved;
		/// <summary>
		/// Leaf slots covered by read or created pages; grows by 100 per page even when a page is
		/// only partly used.
		/// </summary>
		private int mlEntriesAllocated;
		/// <summary>
		/// Length of muaEntries. The growth checks use &gt;= so that the slot about to be written
		/// stays below it.
		/// </summary>
		private int mlEntriesReserved;
		/// <summary>
		/// Leaves that hold a document; ReadIndexPage counts only leaves with a document position
		/// above zero. The next free index is mlEntriesUsed + 1.
		/// </summary>
		private int mlEntriesUsed;

		private typeIndexPages[] muaPages;
		private typeIndexEntry[] muaEntries;
		/// <summary>
		/// Growth step for muaPages (in pages) and muaEntries (in pages of 100 leaves); it must be
		/// set before pages are read or created.
		/// </summary>
		private int mlAllocateBlockSize;

		/// <summary>
		/// False means only the offset table is loaded and leaves are read from disk one at a time.
		/// True means all pages are in memory and are served from muaEntries.
		/// </summary>
		private bool mbInitialized;

		/// <summary>
		/// In-memory copy of the on-disk offset table; entry p - 1 holds the file offset of page p.
		/// </summary>
		private int[] mlaPagePointers = new int[PAGE_LOCATION_ENTRIES];
		/// <summary>
		/// File offset of the offset table, taken from InitializeNew or InitializeRead.
		/// </summary>
		private int mlStartingPosition;
		
		public CSISDB mclsSource;

		/// <summary>
		/// Last failure: the exception HResult (or -1 for an integrity check), its message, and a
		/// short name of the step that was running.
		/// </summary>
		private int mlLastError;
		private string msLastError;
		private string msLastState; //reader friendly

		/// <summary>
		/// Parses one 187-byte leaf field by field in disk order, with TotalBytes as the running
		/// offset. Each loop copies one field into a fresh buffer before decoding it. Numbers use
		/// BitConverter in machine byte order, the date is an OLE Automation double, and text goes
		/// through CTFileIO.Ansi with padding kept. ByteBA must hold at least 187 bytes.
		/// </summary>
		private typeFILELeafIndex FromByteArrayToTypeFileLeaf(byte[] ByteBA)
		{
			typeFILELeafIndex typeFILELeafIndexR = new typeFILELeafIndex();
			byte[] bytes = new byte[0];
			int startIdx, idx;
			int TotalBytes = 0;
			idx = 0;
			startIdx = 0;

			// The added-by field starts at offset 0, so startIdx serves as both source and target
			// index here; the later loops keep a separate idx for the target.
			for(startIdx = 0, bytes = new byte[EMPLOYEENAME_LENGTH]; startIdx <= EMPLOYEENAME_LENGTH - 1; startIdx ++)
			{
				bytes[startIdx] = ByteBA[startIdx];
				TotalBytes ++;
			}
			typeFILELeafIndexR.sAddedBy = CTFileIO.Ansi.GetString(bytes);
			idx = 0;
			startIdx = TotalBytes;

			// CHECK OUT
			for(startIdx = TotalBytes, bytes = new byte[DOCUMENT_STATUS_LENGTH]; idx < DOCUMENT_STATUS_LENGTH; startIdx ++)
			{
				bytes[idx] = ByteBA[startIdx];
				idx ++;
				TotalBytes ++;
			}
			typeFILELeafIndexR.sCheckOutID = CTFileIO.Ansi.GetString(bytes);
			idx = 0;
			startIdx = TotalBytes;

			// DOCUMENT POSITION
			for(startIdx = TotalBytes, bytes = new byte[LEAF_STRUCT_DOCPOS_SIZE]; idx < LEAF_STRUCT_DOCPOS_SIZE; startIdx ++)
			{
				bytes[idx] = ByteBA[startIdx];
				idx ++;
				TotalBytes ++;
			}
			typeFILELeafIndexR.lDocumentPos = BitConverter.ToInt32(bytes, 0);
			idx = 0;
			startIdx = TotalBytes;

			// DESCRIPTION
			for(startIdx = TotalBytes, bytes = new byte[LEAF_STRUCT_DESCRIPTION_SIZE]; idx < LEAF_STRUCT_DESCRIPTION_SIZE; startIdx ++)
			{
				bytes[idx] = ByteBA[startIdx];
				idx ++;
				TotalBytes ++;
			}
			typeFILELeafIndexR.iDescriptionSize = BitConverter.ToInt16(bytes, 0);
			idx = 0;
			startIdx = TotalBytes;
	
			// DOCUMENT SIZE
			for(startIdx = TotalBytes, bytes = new byte[LEAF_STRUCT_DOCLENGTH_SIZE]; idx < LEAF_STRUCT_DOCLENGTH_SIZE; startIdx ++)
			{
				bytes[idx] = ByteBA[startIdx];
				idx ++;
				TotalBytes ++;
			}
			typeFILELeafIndexR.lDocumentSize = BitConverter.ToInt32(bytes, 0);
			idx = 0;
			startIdx = TotalBytes;

			// DOCUMENT DATE CREATED
			for(startIdx = TotalBytes, bytes = new byte[LEAF_STRUCT_DOCCREATEDDATE_SIZE]; idx < LEAF_STRUCT_DOCCREATEDDATE_SIZE; startIdx ++)
			{
				bytes[idx] = ByteBA[startIdx];
				idx ++;
				TotalBytes ++;
			}
			// Eight bytes read as an OLE Automation date. The blank leaf written by
			// CreateIndexPage decodes back to 1 January 1900.
			typeFILELeafIndexR.dtDocumentCreated = DateTime.FromOADate(BitConverter.ToDouble(bytes, 0));
			idx = 0;
			startIdx = TotalBytes;

			// DOCUMENT TYPE
			for(startIdx = TotalBytes, bytes = new byte[LEAF_STRUCT_DOCTYPE_SIZE]; idx < LEAF_STRUCT_DOCTYPE_SIZE; startIdx ++)
			{
				bytes[idx] = ByteBA[startIdx];
				idx ++;
				TotalBytes ++;
			}
			typeFILELeafIndexR.bytDocumentType = bytes[0];
			idx = 0;
			startIdx = TotalBytes;

			// FILENAME
			for(startIdx = TotalBytes, bytes = new byte[FILENAME_LENGTH]; idx < FILENAME_LENGTH; startIdx ++)
			{
				bytes[idx] = ByteBA[startIdx];
				idx ++;
				TotalBytes ++;
			}
			typeFILELeafIndexR.sFileName = CTFileIO.Ansi.GetString(bytes);
			idx = 0;
			startIdx = TotalBytes;

			// BUSINESSID
			for(startIdx = TotalBytes, bytes = new byte[BUSINESS_ID_LENGTH]; idx < BUSINESS_ID_LENGTH; startIdx ++)
			{
				bytes[idx] = ByteBA[startIdx];
				idx ++;
				TotalBytes ++;
			}
			typeFILELeafIndexR.sBusinessID = CTFileIO.Ansi.GetString(bytes);
			idx = 0;
			startIdx = TotalBytes;

			// DOCUMENT FLAGS
			for(startIdx = TotalBytes, bytes = new byte[LEAF_STRUCT_DOCUMENTFLAGS_SIZE]; idx < LEAF_STRUCT_DOCUMENTFLAGS_SIZE; startIdx ++)
			{
				bytes[idx] = ByteBA[startIdx];
				idx ++;
				TotalBytes ++;
			}
			typeFILELeafIndexR.lDocumentFlags = BitConverter.ToInt32(bytes, 0);
			idx = 0;
			startIdx = TotalBytes;

			// RESERVED
			for(startIdx = TotalBytes, bytes = new byte[RESERVED_LEAF_SIZE]; idx < RESERVED_LEAF_SIZE; startIdx ++)
			{
				bytes[idx] = ByteBA[startIdx];
				idx ++;
				TotalBytes ++;
			}
			typeFILELeafIndexR.sReserved = CTFileIO.Ansi.GetString(bytes);
			idx = 0;

			return typeFILELeafIndexR;
		}

		/// <summary>
		/// Same field-by-field parse for the 14-byte page header. The two trailing 2-byte fields
		/// are widened into the int members iPageEntryBuffer and iIndexesUsed.
		/// </summary>
		private typeFILEPageHeader fromByteArrayToHeader(byte[] ByteBA)
		{
			int intStart;
			int intIdx = 0;
			int intTotal = 0;
			byte[] bytes = new byte[0];
			typeFILEPageHeader typeFILEPageHR = new typeFILEPageHeader();

			// INDEX INDICATOR
			for(intStart = 0, bytes = new byte[PAGE_STRUCT_INDICATOR_SIZE]; intStart <= PAGE_STRUCT_INDICATOR_SIZE - 1; intStart ++)
			{
				bytes[intIdx] = ByteBA[intStart];
				intIdx++;
				intTotal++;
			}
			typeFILEPageHR.iIndexIndicator = BitConverter.ToInt16(bytes, 0);
			intIdx = 0;
			intStart = intTotal;

			// PAGE SIZE
			for(intStart = intTotal, bytes = new byte[PAGE_STRUCT__PAGELENGTH_SIZE]; intIdx < PAGE_STRUCT__PAGELENGTH_SIZE; intStart ++)
			{
				bytes[intIdx] = ByteBA[intStart];
				intIdx ++;
				intTotal ++;
			}
			typeFILEPageHR.lPageSize = BitConverter.ToInt32(bytes, 0);
			intIdx = 0;
			intStart = intTotal;

			// NEXT PAGE POSITION
			for(intStart = intTotal, bytes = new byte[PAGE_STRUCT_NEXTPAGEPOS_SIZE]; intIdx < PAGE_STRUCT_NEXTPAGEPOS_SIZE; intStart ++)
			{
				bytes[intIdx] = ByteBA[intStart];
				intIdx ++;
				intTotal ++;
			}
			typeFILEPageHR.lNextPagePos = BitConverter.ToInt32(bytes, 0);
			intIdx = 0;
			intStart = intTotal;

			// ENTRY BUFFER
			for(intStart = intTotal, bytes = new byte[PAGE_STRUCT_PAGEBUFFER_SIZE]; intIdx < PAGE_STRUCT_PAGEBUFFER_SIZE; intStart ++)
			{
				bytes[intIdx] = ByteBA[intStart];
				intIdx ++;
				intTotal ++;
			}
			typeFILEPageHR.iPageEntryBuffer = BitConverter.ToInt16(bytes, 0);
			intIdx = 0;
			intStart = intTotal;

			// INDEXES USED
			for(intStart = intTotal, bytes = new byte[PAGE_STRUCT_USEDINDEXES_SIZE]; intIdx < PAGE_STRUCT_USEDINDEXES_SIZE; intStart ++)
			{
				bytes[intIdx] = ByteBA[intStart];
				intIdx ++;
				intTotal ++;
			}
			typeFILEPageHR.iIndexesUsed = BitConverter.ToInt16(bytes, 0);
			intIdx = 0;

			return typeFILEPageHR;
		}

		//convert object to byte array
		private byte[] ToByteArray(Object source) 
		{ 
			// Serializes a page header, or treats any other argument as a leaf, in the order the
			// parsers read; the unboxing cast throws for any other type. Header counts are cast
			// back to short for their 2-byte disk fields. Class_Intialize checks that the results
			// are 14 and 187 bytes long.
			using(MemoryStream memStream = new MemoryStream())
			using(BinaryWriter bw = new BinaryWriter(memStream))
			{
				if(source is typeFILEPageHeader typHeader)
				{
					bw.Write(typHeader.iIndexIndicator);
					bw.Write(typHeader.lPageSize);
					bw.Write(typHeader.lNextPagePos);
					bw.Write((short)typHeader.iPageEntryBuffer);
					bw.Write((short)typHeader.iIndexesUsed);
				}
				else
				{
					typeFILELeafIndex typLeaf = (typeFILELeafIndex)source;
					bw.PutText(typLeaf.sAddedBy, EMPLOYEENAME_LENGTH);
					bw.PutText(typLeaf.sCheckOutID, DOCUMENT_STATUS_LENGTH);
					bw.Write(typLeaf.lDocumentPos);
					bw.Write(typLeaf.iDescriptionSize);
					bw.Write(typLeaf.lDocumentSize);
					bw.Write(typLeaf.dtDocumentCreated.ToOADate());
					bw.Write(typLeaf.bytDocumentType);
					bw.PutText(typLeaf.sFileName, FILENAME_LENGTH);
					bw.PutText(typLeaf.sBusinessID, BUSINESS_ID_LENGTH);
					bw.Write(typLeaf.lDocumentFlags);
					bw.PutText(typLeaf.sReserved, RESERVED_LEAF_SIZE);
				}
				return memStream.ToArray();
			} 
		} 

		/// <summary>
		/// Reads one leaf straight from disk using only mlaPagePointers. Example: index 250 is on
		/// page (249 / 100) + 1 = 3 as entry 250 - 200 = 50, read at mlaPagePointers[2] + 14 + 49 *
		/// 187, that is the pointer + 9177. A page past 1000 or an exception gives a default leaf,
		/// whose document position is 0 and whose strings are null.
		/// </summary>
		private typeFILELeafIndex GetLeaf(int lIndex)
		{
			int intPage;
			int intPageEntry;
			int intPagePosition;
			int intPageLeafPosition;
			typeFILELeafIndex typFILELeafR = default;

			try
			{
				using(FileStream fs = CTFileIO.Open(this.mclsSource.FileSpec, FileMode.Open, FileAccess.Read))
				{
					//calculate if the index exists withen the reserved pages
					intPage = ((lIndex - 1) / MAX_INDEXES_PER_PAGE) + 1;

					// Page 1 needs no subtraction. For later pages the remainder gives the 1-based
					// slot: 100 is page 1 entry 100, and 101 is page 2 entry 1.
					if(intPage == 1)
						intPageEntry = lIndex;
					else
						intPageEntry = lIndex - ((intPage - 1) * MAX_INDEXES_PER_PAGE);

					if(intPage <= PAGE_LOCATION_ENTRIES)
					{
						//load the page position 
						intPagePosition = this.mlaPagePointers[intPage - 1];

						//locate the leaf within the page
						intPageLeafPosition = intPagePosition + PAGE_HEADER_LENGTH + ((intPageEntry -1) * INDEX_ENTRY_LENGTH);
			
						//initialize bytes
						byte[] bytes = new byte[INDEX_ENTRY_LENGTH];
			
						//read the bytes
						fs.ReadAt( bytes, intPageLeafPosition, INDEX_ENTRY_LENGTH);

						//if we read the bytes we should end the instance of the r/w file
						typFILELeafR = FromByteArrayToTypeFileLeaf(bytes);
						this.mclsSource.CloseFile();
					}
					fs.Close();
				}
				return typFILELeafR;

			}
			catch(Exception ex)
			{
				this.mlLastError = ex.HResult;
				this.msLastError = ex.Message;
				this.msLastState = "Finding Leaf Index #" + lIndex.ToString();
				return typFILELeafR;
			}

		}
		
		/// <summary>
		/// Setting false is ignored. mbInitialized is otherwise set by ActivateIndexArrays and the
		/// two Initialize methods, and cleared only by a failed page walk in InitializeRead.
		/// </summary>
		public bool Initialized
		{
			get{ return this.mbInitialized; }
			set
			{
				//only can set to indexes are allocated to true Initialized
				if(value)
					this.mbInitialized = value;
			}
		}
		/// <summary>
		/// Supplies the FileSpec, FileSize and CloseFile that are used when no explicit path is
		/// given. It must be set before any method that falls back to it.
		/// </summary>
		public CSISDB Source
		{
			set{ this.mclsSource = value; }
		}

		/// <summary>
		/// Runs the layout self-check, so a reader whose serialized sizes don't match the constants
		/// throws at construction.
		/// </summary>
		public COptimizedReader()
		{
			this.Class_Intialize();
		}

		// *** The CSISDBIndexPages interface, answered by this reader's own implementation.
		public override bool AddEntry(CSISDBDocument clsDocument, string msFileSpec, long lNexIndex, long FileSize) => this.CSISDBIndexPages_AddEntry(clsDocument, msFileSpec, lNexIndex);
		public override long AllocateBlockSize { get => this.CSISDBIndexPages_AllocateBlockSize; set => this.CSISDBIndexPages_AllocateBlockSize = (int)value; }
		public override bool CheckInEntry(long lVersionIndex, long lNewIndex, string msFileSpec) => this.CSISDBIndexPages_CheckInEntry(lVersionIndex, lNewIndex, msFileSpec);
		public override bool CheckOutEntry(long lVersionIndex, string sIntials, string msFileSpec) => this.CSISDBIndexPages_CheckOutEntry((int)lVersionIndex, sIntials, msFileSpec);
		public override bool CompressQuick(string msFileSpec, CSISDBDocuments clsDocuments) => this.CSISDBIndexPages_CompressQuick(msFileSpec, clsDocuments);
		public override bool DeleteEntry(long lVersionIndex, string msFileSpec) => this.CSISDBIndexPages_DeleteEntry(lVersionIndex, msFileSpec);
		public override string FileList => this.CSISDBIndexPages_FileList();
		public override long FindLastFile(string sFileName) => this.CSISDBIndexPages_FindLastFile(sFileName);
		/// <summary>
		/// The long arguments here are cast to int in an unchecked context, so offsets or indexes
		/// above int.MaxValue wrap rather than fail.
		/// </summary>
		public override bool InitializeNew(long lPosition, string msFileSpec) => this.CSISDBIndexPages_InitializeNew((int)lPosition, msFileSpec);
		public override bool InitializeRead(long lPosition, string msFileSpec, long FileSize) => this.CSISDBIndexPages_InitializeRead((int)lPosition, msFileSpec);
		public override string ItemInfo(long lIndex) => this.CSISDBIndexPages_ItemInfo((int)lIndex);
		public override long Items => this.CSISDBIndexPages_Items;
		public override long DocumentPosition(long lIndex) => this.CSISDBIndexPages_DocumentPosition((int)lIndex);
		public override long LastError => this.CSISDBIndexPages_LastError;
		public override string LastErrorDesc => this.CSISDBIndexPages_LastErrorDesc;
		public override string LastErrorState => this.CSISDBIndexPages_LastErrorState;
		public override long NextFreeIndex(string msFileSpec, long FileSize) => this.CSISDBIndexPages_NextFreeIndex(msFileSpec);

		/// <summary>
		/// Forces the full in-memory load. mbInitialized is set before InitializeRead runs, so that
		/// method walks every page instead of only reading the offset table. An empty path means
		/// the source's FileSpec; with an explicit path the source's file is closed afterwards. A
		/// failed walk clears mbInitialized again and leaves the error in the last-error fields.
		/// </summary>
		private void ActivateIndexArrays(string FilePath, bool bLock)
		{
			bool bAutoCloseFile;

			//Activate Read / Write process
			bAutoCloseFile = false;
			if(FilePath.Length == 0)
			{
				bAutoCloseFile = true;
				FilePath = this.mclsSource.FileSpec;
			}
			
			//Initialize FILEACCESS Indexes
			this.mbInitialized = true;
			
			this.CSISDBIndexPages_InitializeRead(this.mlStartingPosition, FilePath);
			if(!bAutoCloseFile)
				this.mclsSource.CloseFile();


		}

		/// <summary>
		/// Fills the leaf at lNewIndex, which must lie within muaEntries, and places it after the
		/// last used leaf of the last page. Its offset is page start + 14 + iIndexesUsed * 187; the
		/// fourth leaf of a page at 4000 sits at 4000 + 14 + 3 * 187 = 4575. The leaf is written
		/// first, then the page header with its raised count.
		/// </summary>
		private bool CSISDBIndexPages_AddEntry(CSISDBDocument clsDocument, string FilePath, long lNewIndex)
		{
			//method used to add document entries to the file access table

			 string sErrState = "";
			try
			{
				using(FileStream fs = CTFileIO.Open(FilePath, FileMode.Open, FileAccess.Write))
				{
					if(!this.mbInitialized)
					{
						//Activate Read / Write process
						this.ActivateIndexArrays(FilePath, true);
					}
					typeIndexEntry typEntry;
					sErrState = "Intializing muaEntries";
					// typeIndexEntry is a struct, so this is a copy; it is stored back into
					// muaEntries after the write.
					typEntry = this.muaEntries[lNewIndex];
					typEntry.lPageNumber = this.mlPages;
					sErrState = "Calculating Entry Position";
					typEntry.lEntryPos = this.muaPages[typEntry.lPageNumber].lPagePos + PAGE_HEADER_LENGTH + (this.muaPages[typEntry.lPageNumber].uPageHeader.iIndexesUsed * INDEX_ENTRY_LENGTH);
					// A blank check-out field is neither a deletion mark for CompressQuick nor a
					// numeric version link for FileList.
					string sCheckOut = new String(' ', DOCUMENT_STATUS_LENGTH);
					sErrState = "Popultation Index Entry Data";
					typEntry.uIndexData.sAddedBy = clsDocument.AddedBy;
					typEntry.uIndexData.sCheckOutID = sCheckOut;
					// The document is given the position just past the source's current size, and
					// this position is also pushed back into clsDocument.
					typEntry.uIndexData.lDocumentPos = this.mclsSource.FileSize + 1;
					typEntry.uIndexData.iDescriptionSize = (short)clsDocument.DescriptionLength;
					typEntry.uIndexData.lDocumentSize = clsDocument.Size;
					typEntry.uIndexData.bytDocumentType = clsDocument.DocumentType;
					typEntry.uIndexData.dtDocumentCreated = System.DateTime.Now;
					typEntry.uIndexData.sFileName = clsDocument.DocumentName;
					typEntry.uIndexData.sBusinessID = clsDocument.BusinessID;
					typEntry.uIndexData.lDocumentFlags = 0;
					typEntry.uIndexData.sReserved = new string('\0',RESERVED_LEAF_SIZE);
					clsDocument.Created = DateTime.Now;
					clsDocument.DocumentPosition = typEntry.uIndexData.lDocumentPos;
					sErrState = "Writing index entry";
					byte[] baseData = this.ToByteArray(typEntry.uIndexData);
					fs.WriteAt(baseData,typEntry.lEntryPos,INDEX_ENTRY_LENGTH);
					this.muaEntries[lNewIndex] = typEntry;
					this.mlEntriesUsed += 1;
					// The counters rise after the leaf write. The header write that follows is
					// what makes the new count persistent on disk.
					this.muaPages[typEntry.lPageNumber].uPageHeader.iIndexesUsed += 1;
					sErrState = "Updating Page Header";
					byte[] typPageHeader = this.ToByteArray(this.muaPages[typEntry.lPageNumber].uPageHeader);
					fs.WriteAt(typPageHeader, this.muaPages[typEntry.lPageNumber].lPagePos, PAGE_HEADER_LENGTH);
					fs.Close();
				}
			}
			catch(Exception ex)
			{
				this.mlLastError = ex.HResult;
				this.msLastError = ex.Message;
				this.msLastState = "Adding Document entry to the TFile:" + sErrState;
				return false;
			}
			return true;
		}

		private int CSISDBIndexPages_AllocateBlockSize
 		{
			get{ return this.mlAllocateBlockSize; }
			set{ this.mlAllocateBlockSize = value; }
		}

		/// <summary>
		/// Links an older version to its successor by writing the new index as a four-digit number
		/// into the old leaf's check-out field; lNewIndex 37 becomes "0037". FileList and
		/// CompressQuick parse this field as an integer to follow the chain. Only the old leaf is
		/// rewritten.
		/// </summary>
		private bool CSISDBIndexPages_CheckInEntry(long lVersionIndex, long lNewIndex, string FilePath)
		{
			try
			{
				if(!this.mbInitialized)
				{
					//Activate Read / Write process
					this.ActivateIndexArrays(FilePath, true);
				}

				using(FileStream fs = CTFileIO.Open(FilePath, FileMode.Open, FileAccess.Write))
				{
					//Convert the Version index to a 4 byte null terminated string
                    this.muaEntries[(int)lVersionIndex].uIndexData.sCheckOutID = string.Format("{0:0000}", lNewIndex);
					byte[] baseData = this.ToByteArray(this.muaEntries[(int)lVersionIndex].uIndexData);

					fs.WriteAt(baseData, this.muaEntries[(int)lVersionIndex].lEntryPos, INDEX_ENTRY_LENGTH);
					fs.Close();
				}
			}
			catch(Exception ex)
			{
				this.mlLastError = ex.HResult;
				this.msLastError = ex.Message;
				this.msLastState = "Chekcing in file version";
				return false;
			}
			return true;
		}

		/// <summary>
		/// Marks a leaf as checked out: "O" plus the initials, padded with spaces and cut to four
		/// characters. Initials "AB" give "OAB " and "ABCDE" give "OABC". Such a value is not an
		/// integer, so it also ends the version chain at this leaf in FileList.
		/// </summary>
		private bool CSISDBIndexPages_CheckOutEntry(int lVersionIndex, string sInitials, string FilePath)
		{
			try
			{
				using( FileStream fs = CTFileIO.Open(FilePath, FileMode.Open, FileAccess.Write))
				{
					if(!this.mbInitialized)
					{
						//Activate Read / Write process
						this.ActivateIndexArrays(FilePath, true);
					}
					string sCheckOut = new String(' ',DOCUMENT_STATUS_LENGTH);
					this.muaEntries[lVersionIndex].uIndexData.sCheckOutID = ("O" + sInitials + sCheckOut).Substring(0,DOCUMENT_STATUS_LENGTH);

					byte[] baseData = this.ToByteArray(this.muaEntries[lVersionIndex].uIndexData);

					fs.WriteAt(baseData, this.muaEntries[lVersionIndex].lEntryPos, INDEX_ENTRY_LENGTH);

					fs.Close();
				}
			}
			catch(Exception ex)
			{
				this.mlLastError = ex.HResult;
				this.msLastError = ex.Message;
				this.msLastState = "Chekcing out file version";
				return false;
			}
			return true;
		}

		/// <summary>
		/// Closes the gaps left by deleted leaves in one pass over slots 1 to mlEntriesUsed, so
		/// used leaves are expected to fill the lowest slots. Documents are taken to sit directly
		/// after their page and back to back, so lngNewBlockPos tracks where the next kept document
		/// belongs. Nothing moves until the first deletion. After it, each kept leaf is copied down
		/// to the next target slot and its document moved to lngNewBlockPos. Headers and kept
		/// leaves are then rewritten.
		/// </summary>
		private bool CSISDBIndexPages_CompressQuick(string FilePath, CSISDBDocuments clsDocuments)
		{
			// Removes blocks of empty index space in the file access table and maps all employee delete records to one record.
			int lngIndexIdx;
			int lngTargetIdx;
			int lngPageIdx;
			int lngLeafUsed;
			int lngNewBlockPos;
			int ilngCheckedOut = 0;
			int intIdx = 0;
			var colNewIndex = new System.Collections.Generic.Dictionary<int, int>(); // old index -> new index of each moved leaf

			try
			{
				
				using( FileStream fs = CTFileIO.Open(FilePath, FileMode.Open, FileAccess.ReadWrite))
				{
					if(!this.mbInitialized)
					{
						this.ActivateIndexArrays(FilePath, true);
					}
					
					//Setup variables we need 
					lngTargetIdx = 0;lngLeafUsed = 0;lngPageIdx = 1;
					lngNewBlockPos = this.muaPages[lngPageIdx].lPagePos + this.muaPages[lngPageIdx].uPageHeader.lPageSize;
					for(lngIndexIdx = 1; lngIndexIdx <= this.mlEntriesUsed; lngIndexIdx ++)
					{
						typeIndexEntry typEntry;
						typEntry = this.muaEntries[lngIndexIdx];
						// have we found a delete entry yet
						if(typEntry.uIndexData.sCheckOutID.Substring(0,1).ToUpper().Equals("X"))
						{
								//Yes, then note how many we have found
								ilngCheckedOut ++;
						}
						else
						{
							lngLeafUsed += 1;
							// No deletion seen yet: the leaf stays in its slot, and only the page
							// tracking and block position follow it.
							if(ilngCheckedOut == 0)
							{
								lngTargetIdx = lngIndexIdx;
								// Crossing into a later page restarts the per-page used count at 1
								// and moves the document position to just past that page.
								if(this.muaEntries[lngTargetIdx].lPageNumber > lngPageIdx)
								{
									//set the old pages leafs used count to the used portion of the block
									lngLeafUsed = 1;
									lngPageIdx = this.muaEntries[lngTargetIdx].lPageNumber;
									// The page stays where it is; the documents after it follow it.
									lngNewBlockPos = this.muaPages[lngPageIdx].lPagePos + this.muaPages[lngPageIdx].uPageHeader.lPageSize;
								}
							}
							else
							{
								// Example: with slot 2 deleted, slot 3 is copied to target 2,
								// colNewIndex maps 3 to 2, and a link "0003" held by slot 1 is
								// rewritten as "0002" in the final loop.
								lngTargetIdx ++;
								colNewIndex[lngIndexIdx] = lngTargetIdx;
								this.muaEntries[lngTargetIdx].uIndexData = typEntry.uIndexData;
								//if this entry wasn't on the base page
								if(this.muaEntries[lngTargetIdx].lPageNumber > lngPageIdx)
								{
									//set the old pages leafs used count to the used portion of the block
									lngLeafUsed = 1;
									lngPageIdx = this.muaEntries[lngTargetIdx].lPageNumber;
									//set the page header pointer to the 
									this.muaPages[lngPageIdx - 1].uPageHeader.lNextPagePos = lngNewBlockPos;
									this.muaPages[lngPageIdx].lPagePos = lngNewBlockPos;
									//being the last page reservatio must be a new pointer to the next tfile
									this.muaPages[lngPageIdx].uPageHeader.lNextPagePos = 0; 
									// and the location buffer points at the moved page
									if(lngPageIdx <= PAGE_LOCATION_ENTRIES)
										fs.WriteAt(BitConverter.GetBytes(lngNewBlockPos), this.mlStartingPosition + (lngPageIdx - 1) * 4, 4);
									// The page's own bytes are skipped so the next document lands
									// after it.
									lngNewBlockPos += this.muaPages[lngPageIdx].uPageHeader.lPageSize;
								}
								//update the used index value with our actual count
								this.muaPages[lngPageIdx].uPageHeader.iIndexesUsed = lngLeafUsed;
								this.muaEntries[lngTargetIdx].uIndexData.lDocumentPos = lngNewBlockPos;
								//and the current world
								this.muaEntries[lngTargetIdx].lEntryPos = ((this.muaPages[lngPageIdx].lPagePos + PAGE_HEADER_LENGTH)+ ((lngLeafUsed -1) * INDEX_ENTRY_LENGTH));
								// The document bytes move from the old position, still held in
								// typEntry, to the new one before the position advances.
								clsDocuments.MoveDocument(FilePath, typEntry.uIndexData.lDocumentPos, lngNewBlockPos);	
							}
							// Runs for every kept leaf, moved or not, so the next document goes
							// right after this one's buffer as sized by CalcDocumentBuffer.
							lngNewBlockPos += (int)clsDocuments.CalcDocumentBuffer(typEntry.uIndexData.lDocumentSize,typEntry.uIndexData.iDescriptionSize);
						}					
					}
					
					// Headers are written for pages 1 up to the last page that still holds a kept
					// leaf; any later pages are no longer counted in mlPages.
					for(intIdx = 1; intIdx <= lngPageIdx; intIdx ++)
					{
						byte[] baseData = this.ToByteArray(this.muaPages[intIdx].uPageHeader);
						fs.WriteAt(baseData, this.muaPages[intIdx].lPagePos, PAGE_HEADER_LENGTH);
					}
					for(lngIndexIdx = 1; lngIndexIdx <= lngTargetIdx; lngIndexIdx ++)
					{
						// A version link (the check-out field naming the next version's index) follows its moved leaf.
						int lngLink;
						// TryParse fails for blank, "O..." and "X" fields, so only numeric links
						// are remapped, and only when the linked leaf was moved.
						if(int.TryParse(this.muaEntries[lngIndexIdx].uIndexData.sCheckOutID, out lngLink) && colNewIndex.ContainsKey(lngLink))
							this.muaEntries[lngIndexIdx].uIndexData.sCheckOutID = string.Format("{0:0000}", colNewIndex[lngLink]);
						byte[] baseData = this.ToByteArray(this.muaEntries[lngIndexIdx].uIndexData);
						fs.WriteAt(baseData, this.muaEntries[lngIndexIdx].lEntryPos, INDEX_ENTRY_LENGTH);
					}
					//Update our active index vars so we dont have to reinitialize and compensate
					this.mlPages = lngPageIdx;
					this.mlEntriesUsed = lngTargetIdx;
					fs.Close();
				}
				return true;
			}
			catch(Exception ex)
			{
				this.mlLastError = ex.HResult;
				this.msLastError = ex.Message;
				// The state holds only the header loop counter, which is 0 if the failure happened
				// before that loop.
				this.msLastState = intIdx.ToString();
				return false;
			}
		}

		/// <summary>
		/// Deletes logically. The check-out field becomes "X" and the creation date becomes the
		/// deletion time; slot and document space stay in use until CompressQuick reclaims them.
		/// Overwriting the check-out field also drops any version link the leaf held.
		/// </summary>
		private bool CSISDBIndexPages_DeleteEntry(long lVersionIndex, string FilePath)
		{
			try
			{
				using(FileStream fs = CTFileIO.Open(FilePath, FileMode.Open, FileAccess.Write))
				{
					if(!this.mbInitialized)
					{
						//Activate Read / Write process
						this.ActivateIndexArrays(FilePath, true);
					}
					typeIndexEntry typEntry;
					typEntry = this.muaEntries[lVersionIndex];
					typEntry.uIndexData.sCheckOutID = "X";
					typEntry.uIndexData.dtDocumentCreated = DateTime.Now;

					byte[] baseData = this.ToByteArray(typEntry.uIndexData);

					fs.WriteAt(baseData, typEntry.lEntryPos, INDEX_ENTRY_LENGTH);
					this.muaEntries[lVersionIndex] = typEntry;

					fs.Close();
				}

			}
			catch(Exception ex)
			{
				this.mlLastError = ex.HResult;
				this.msLastError = ex.Message;
				this.msLastState = "Checking out file version";
				return false;
			}
			return true;
		}

		/// <summary>
		/// Appends an empty page at lPosition. It counts the page and grows muaPages if needed,
		/// then records the offset in the on-disk table when a slot exists. Next it writes the
		/// header and 100 blank leaves, registering each slot's offset and page number in
		/// muaEntries. It does not link the previous page; NextFreeIndex writes that link before
		/// calling it, and InitializeNew calls it for the first page.
		/// </summary>
		private bool CreateIndexPage(long lPosition, string FilePath)
		{
			string sErrState = "";
			try
			{
				using(FileStream fs = CTFileIO.Open(FilePath, FileMode.Open, FileAccess.ReadWrite))
				{
					//is the page pointer buffer of the ff structure full
					this.mlPages++;
					if(this.mlPages > this.mlPagesReserved)
					{
						//Initialize a block of new page pointers
						this.mlPagesReserved += this.mlAllocateBlockSize;
						// Sized reserved + 1 because slot 0 is unused and pages are numbered from
						// 1.
						Array.Resize(ref this.muaPages, this.mlPagesReserved + 1);
					}

					//set page position array
					this.muaPages[this.mlPages].lPagePos = (int)lPosition;

					//is the page pointer buffer of the ff structure full
					if(this.mlPages <= PAGE_LOCATION_ENTRIES)
					{
						//Write the start position of the page pointer array
						byte[] bytesPosition = System.BitConverter.GetBytes(lPosition);
						fs.WriteAt(bytesPosition, (this.mlStartingPosition + ((this.mlPages - 1))*4), 4);
					}

					//Setup header structure
					typeFILEPageHeader typPageHeader = this.muaPages[this.mlPages].uPageHeader;

					// Intialize Header
					typPageHeader.iIndexIndicator = INDEX_INDICATOR;
					typPageHeader.lNextPagePos = 0;
					typPageHeader.iPageEntryBuffer = MAX_INDEXES_PER_PAGE;
					// 18714 bytes, the upper bound ReadIndexPage accepts.
					typPageHeader.lPageSize = PAGE_HEADER_LENGTH + INDEX_ENTRY_LENGTH * MAX_INDEXES_PER_PAGE;
					typPageHeader.iIndexesUsed = 0;
					this.muaPages[this.mlPages].uPageHeader = typPageHeader;
			
					sErrState = "Obtaining file path from the TFile";
			
					// write header to file
					sErrState = "Writing index page header";
					byte[] pageHeader = this.ToByteArray(this.muaPages[this.mlPages].uPageHeader);
					fs.WriteAt(pageHeader, (int)lPosition, PAGE_HEADER_LENGTH);

					// Initialize Entries
					int lngIdx = (int)lPosition + PAGE_HEADER_LENGTH;
					int intIdx;
			
					//initialize all variables
					typeFILELeafIndex typLeaf = new typeFILELeafIndex();
					typLeaf.sAddedBy = new String(' ',EMPLOYEENAME_LENGTH);
					typLeaf.sCheckOutID = new String(' ',DOCUMENT_STATUS_LENGTH);
					typLeaf.lDocumentPos = 0;
					typLeaf.dtDocumentCreated = Convert.ToDateTime("01/01/1900");
					typLeaf.sFileName = new String('-',FILENAME_LENGTH);
					typLeaf.sBusinessID = new String('-',BUSINESS_ID_LENGTH);

					sErrState = "Initializing index leaf";
					for(intIdx = 1; intIdx <= MAX_INDEXES_PER_PAGE; intIdx ++)
					{
						this.mlEntriesAllocated ++;
						// Grows by a block of pages' worth of slots; >= keeps the index written
						// next below the array length.
						if(this.mlEntriesAllocated >= this.mlEntriesReserved)
						{
							this.mlEntriesReserved += this.mlAllocateBlockSize * MAX_INDEXES_PER_PAGE;
							Array.Resize(ref this.muaEntries, this.mlEntriesReserved);
						}
						//Write the Leaf
						byte[] leaf = this.ToByteArray(typLeaf);
						this.muaEntries[this.mlEntriesAllocated].lEntryPos = lngIdx;
						this.muaEntries[this.mlEntriesAllocated].lPageNumber = this.mlPages;
						fs.WriteAt(leaf, lngIdx, INDEX_ENTRY_LENGTH);
						lngIdx += INDEX_ENTRY_LENGTH;
					}
						fs.Close();
				}
				return true;
			}
			catch(Exception ex)
			{
				this.mlLastError = ex.HResult;
				this.msLastError = ex.Message;
				this.msLastState = sErrState;
				return false;
			}
		}

		/// <summary>
		/// Builds one "|"-separated item per version chain: the padded file name, then ":" and each
		/// index in the chain; the leading bar is then dropped. A leaf whose check-out field parses
		/// as an integer leads to that index. The successor's lTag is set to its predecessor, so
		/// the loop skips it on reaching it. Example: slot 1 holding "0005", slot 5 holding "0009"
		/// and slot 9 blank give "NAME:1:5:9". lTag values stay set after the call.
		/// </summary>
		private string CSISDBIndexPages_FileList()
		{
			//Compiles a list of File names in the FAT and Reports on Checked out documents split by a bar (|) delimeter 
			string sFileR = "";
			string sFileName, sVersion;
			int intWorking, intComparer, intSource;

			// Initialize FILEACCESS Indexes
			if(!this.mbInitialized)
			{
				this.ActivateIndexArrays(this.mclsSource.FileSpec, false);
			}
			for(intWorking = 1; intWorking <= this.mlEntriesAllocated; intWorking ++)
			{
				// Only populated entries
				if(this.muaEntries[intWorking].lTag == 0)
				{
						//Intialize Version list
					sFileName = this.muaEntries[intWorking].uIndexData.sFileName;
					sVersion = ":" + intWorking;
					for(intComparer = intWorking; ; )
					{
						// Try to obtain index lock by evaluating version check in string
						if(int.TryParse(this.muaEntries[intComparer].uIndexData.sCheckOutID, out intSource))
						{
							
							// Update the return index Buffer
							intSource = int.Parse(this.muaEntries[intComparer].uIndexData.sCheckOutID);
							this.muaEntries[intSource].lTag = intComparer;
							// Add to the list
							sVersion = sVersion + ":" + intSource;
							intComparer = intSource;
						}
						else
							break;
					}
					sFileR = sFileR + "|" + sFileName + sVersion;
				}
			}
	
			return sFileR.Substring(1);
		}

		/// <summary>
		/// Scans downward from mlEntriesUsed and returns the highest slot whose trimmed file name
		/// matches sFilename ignoring case, or 0. Deleted leaves keep their name and can match.
		/// </summary>
		private long CSISDBIndexPages_FindLastFile(string sFilename)
		{
			long lngR;
			long lngFile = 0;
	
			// Initialize FILEACCESS Indexes
			if(!this.mbInitialized)
			{
				this.ActivateIndexArrays(this.mclsSource.FileSpec, false);
			}

			sFilename = sFilename.ToUpper();

			for(lngR = this.mlEntriesUsed; lngR >= 1; lngR --)
			{
				if(this.muaEntries[lngR].uIndexData.sFileName.Trim().ToUpper().Equals(sFilename))
				{
					lngFile = lngR;
					break;
				}
			}
			return lngFile;

		}

		/// <summary>
		/// Lays out a new index at lPosition: 1000 zeroed four-byte table slots (4000 bytes), then
		/// the first page at lPosition + 4000. CreateIndexPage records that page in table slot 0 on
		/// disk.
		/// </summary>
		private bool CSISDBIndexPages_InitializeNew(int lPosition, string FilePath)
		{
			string sErrState = "";
			try
			{
				this.CSISDBIndexPages_ClearError();
		
				bool bSuccess;

				using(FileStream fs = CTFileIO.Open(FilePath, FileMode.Open, FileAccess.ReadWrite))
				{
					bSuccess = true;
					this.mlStartingPosition = lPosition;

					//initialize pagepointer array
					System.Array.Clear(this.mlaPagePointers, 0, this.mlaPagePointers.Length - 1);

					ArrayList byteArray = new ArrayList();
				
					for (int i = 0; i <= this.mlaPagePointers.Length - 1;i ++)
					{
						// One four-byte buffer per table slot, written back to back from
						// lPosition.
						byteArray.Add(BitConverter.GetBytes(this.mlaPagePointers[i]));
					}

					//intialize working index pos
					int intWorking = lPosition;
					foreach (byte [] bytes in byteArray)
					{
						fs.WriteAt(bytes, intWorking, bytes.Length);
						intWorking += bytes.Length;
					}
					//Add the first page
					sErrState = "Inserting first page data";
					if(this.CreateIndexPage(lPosition + PAGE_LOCATION_BUFFER_SIZE, FilePath))
					{
						bSuccess = true;
					}

					fs.Close();
					this.mbInitialized = bSuccess;
					return bSuccess;
				}
			}
			catch(Exception ex)
			{
				this.mlLastError = ex.HResult;
				this.msLastError = ex.Message;
				this.msLastState = sErrState;
				return false;
			}
		}

		/// <summary>
		/// Works in two ways depending on mbInitialized. When false, it loads only the 1000-entry
		/// offset table into mlaPagePointers and returns true, leaving the flag false so lookups go
		/// through GetLeaf. When true, as ActivateIndexArrays sets it, it resets the counters and
		/// follows the chain from lPosition + 4000 through each header's lNextPagePos until 0,
		/// loading every page. A page that fails its checks stops the walk and clears
		/// mbInitialized.
		/// </summary>
		private bool CSISDBIndexPages_InitializeRead(int lPosition, string FilePath)
		{
			string sErrState = "";
			try
			{
				//if the class is not initialized read the headers
				sErrState = "Intializing TFile Index Pages";
				this.mlStartingPosition = lPosition;

				int lngCurrentPage;
				bool bSuccess;
				int intWorking;
					
				using(FileStream fs = CTFileIO.Open(FilePath, FileMode.Open, FileAccess.ReadWrite))
				{
					if(!this.mbInitialized)
					{
						//Initialize the page pointer array
						ArrayList byteArray = new ArrayList();
				
						// These buffers only give each four-byte read its size.
						for (intWorking = 0; intWorking <= this.mlaPagePointers.Length - 1;intWorking ++)
						{
							byteArray.Add(BitConverter.GetBytes(this.mlaPagePointers[intWorking]));
						}
				
						//intialize working index pos
						intWorking = lPosition;

						foreach (byte [] bytes in byteArray)
						{
							fs.ReadAt(bytes, intWorking, bytes.Length);
							// (offset - lPosition) / 4 turns the running file offset back into a
							// table slot; lPosition + 12 gives slot 3.
							this.mlaPagePointers[(intWorking - lPosition) / 4] = BitConverter.ToInt32(bytes, 0);
							intWorking += bytes.Length;
						}
						return true;
					}
					this.CSISDBIndexPages_ClearError();
					bSuccess = true;

					//intialize the activev arrays
					this.mlEntriesAllocated = 0;
					this.mlEntriesUsed = 0;
					this.mlPages = 0;
					//get the first page position
					lngCurrentPage = lPosition + PAGE_LOCATION_BUFFER_SIZE;	
					//Read through all the pages of indexes
					while(lngCurrentPage > 0)
					{
						if(!this.ReadIndexPage(lngCurrentPage, FilePath))
						{
							bSuccess = false;
							break;
						}
						// ReadIndexPage has just made this page the last in muaPages, so its
						// header gives the next offset; 0 ends the loop.
						lngCurrentPage = this.muaPages[this.mlPages].uPageHeader.lNextPagePos;
					}
					this.mbInitialized = bSuccess;
					fs.Close();
					return bSuccess;
				}
			}
			catch(Exception ex)
			{
				this.mlLastError = ex.HResult;
				this.msLastError = ex.Message;
				this.msLastState = sErrState;
				return false;
			}
		}

		/// <summary>
		/// Returns the leaf as newline-separated text: index, document size, document position,
		/// trimmed file name, creation time as MM/dd/yyyy hh:mm:ss (12-hour, no AM/PM), added by,
		/// raw check-out field, business ID and type number. Without the full load, the leaf is
		/// read from disk and a zero document position means it doesn't exist. With the full load,
		/// an index above mlEntriesUsed is reported that way instead.
		/// </summary>
		private string CSISDBIndexPages_ItemInfo(int lIndex)
		{
			string sItemR;
			string newLine = System.Environment.NewLine;

			//2. Verify Index position from the TFile SourcePosition Method
			if(!this.mbInitialized)
			{
				typeFILELeafIndex typFILELeafR = this.GetLeaf(lIndex);
			
				if(typFILELeafR.lDocumentPos == 0)
				{
					sItemR = "0" + newLine + "Document does not exist";
					return sItemR;
				}
				else
				{
					//File Document Size
					sItemR = lIndex + newLine + typFILELeafR.lDocumentSize.ToString() + newLine;
					//File Disk Position
					sItemR += typFILELeafR.lDocumentPos.ToString() + newLine;
					//File Name
					sItemR += typFILELeafR.sFileName.Trim() + newLine;
					//File Created
					sItemR += String.Format("{0:MM/dd/yyyy hh:mm:ss}", typFILELeafR.dtDocumentCreated) + newLine;
					//Added by
					sItemR += typFILELeafR.sAddedBy.Trim() + newLine;
					//Employee working on it
					sItemR += typFILELeafR.sCheckOutID + newLine;
					//Business Name
					sItemR += typFILELeafR.sBusinessID.Trim() + newLine;
					//Document Type
					sItemR += typFILELeafR.bytDocumentType;
				}
			}
			else
			{
				if(lIndex > this.mlEntriesUsed)
				{
					sItemR = "0" + newLine + "Document does not exist";
					return sItemR;
				}
				else
				{
					sItemR = lIndex.ToString() + newLine + this.muaEntries[lIndex].uIndexData.lDocumentSize.ToString() + newLine;
					sItemR += this.muaEntries[lIndex].uIndexData.lDocumentPos.ToString() + newLine;
					sItemR += this.muaEntries[lIndex].uIndexData.sFileName.Trim() + newLine;
					sItemR += String.Format("{0:MM/dd/yyyy hh:mm:ss}",this.muaEntries[lIndex].uIndexData.dtDocumentCreated) + newLine;
					sItemR += this.muaEntries[lIndex].uIndexData.sAddedBy.Trim() + newLine;
					sItemR += this.muaEntries[lIndex].uIndexData.sCheckOutID + newLine;
					sItemR += this.muaEntries[lIndex].uIndexData.sBusinessID.Trim() + newLine;
					sItemR += this.muaEntries[lIndex].uIndexData.bytDocumentType;
				}
			}
			return sItemR;
		}

		/// <summary>
		/// Counting needs the full load, so reading this property switches the reader into full
		/// in-memory mode.
		/// </summary>
		private int CSISDBIndexPages_Items
		{
			get
			{
				if(!this.mbInitialized)
				{
					this.ActivateIndexArrays(this.mclsSource.FileSpec, false);
				}
				return this.mlEntriesUsed;
			}
		}

		/// <summary>
		/// Reads from disk via GetLeaf before the full load and from muaEntries after it; a page
		/// past the table or a failed read gives 0.
		/// </summary>
		private int CSISDBIndexPages_DocumentPosition(int lIndex)
		{
			if(!this.mbInitialized)
			{
				typeFILELeafIndex typLeaf = this.GetLeaf(lIndex);
				return typLeaf.lDocumentPos;
			}
			else
			{
				return this.muaEntries[lIndex].uIndexData.lDocumentPos;
			}
		}

		private int CSISDBIndexPages_LastError
		{
			get{return this.mlLastError;}
		}

		private string CSISDBIndexPages_LastErrorDesc
		{
			get{return this.msLastError;}
		}

		private string CSISDBIndexPages_LastErrorState
		{
			get{ return this.msLastState; }
		}

		/// <summary>
		/// Returns mlEntriesUsed + 1 as the next index, first making sure a slot exists for it.
		/// When every allocated slot is used, a page is appended at file length + 1: the last
		/// page's lNextPagePos is set to that offset and its header rewritten, then CreateIndexPage
		/// writes the page. Example: 100 of 100 used in a 30000-byte file puts page 2 at 30001 and
		/// returns 101. A return of 0 means the page was not created. With no catch here, file
		/// errors reach the caller.
		/// </summary>
		private int CSISDBIndexPages_NextFreeIndex(string FilePath)
		{
			//test routine to see if a index is available in the open block
			using(FileStream fs = CTFileIO.Open(FilePath, FileMode.Open, FileAccess.ReadWrite))
			{
				if(!this.mbInitialized)
				{
					this.ActivateIndexArrays(FilePath, true);
				}
		
				//Is room available in this block
				int lngPos;
				if(this.mlEntriesUsed == this.mlEntriesAllocated)
				{
					FileInfo fI = new FileInfo(FilePath);
					lngPos = (int)fI.Length + 1;
					this.muaPages[this.mlPages].uPageHeader.lNextPagePos = lngPos;
					// Update Block Pointer Header !
					byte[] typPageHeader = this.ToByteArray(this.muaPages[this.mlPages].uPageHeader);
					fs.WriteAt(typPageHeader, this.muaPages[this.mlPages].lPagePos, PAGE_HEADER_LENGTH);
					if(this.CreateIndexPage(lngPos, FilePath))
						return this.mlEntriesUsed + 1;
					else
						return 0;
				}
				else
				{
					//Return Next Free Index
					return this.mlEntriesUsed + 1;
				}
			}

		}

		/// <summary>
		/// Loads one page at lPagePos as page mlPages + 1. Pages must lie at strictly increasing
		/// offsets; a position at or below any page already loaded is reported as circular. The
		/// header must carry the -256 indicator, a size of at most 18714, a next offset inside the
		/// file and an entry buffer of at most 100. Only the first iIndexesUsed leaves are read,
		/// and mlEntriesAllocated then advances by a full 100 so the numbering matches GetLeaf.
		/// </summary>
		private bool ReadIndexPage(int lPagePos, string FilePath)
		{
			string sErrState = "";
			int idx;
			bool bSuccess = false;
			int intWorking, intWorking2;
			typeFILELeafIndex typLeaf = new typeFILELeafIndex();
			try
			{
				using(FileStream fs = CTFileIO.Open(FilePath, FileMode.Open, FileAccess.ReadWrite))
				{
					for(idx = 1; idx <= this.mlPages; idx ++)
					{
						if(this.muaPages[idx].lPagePos >= lPagePos)
						{
							bSuccess = false;
							this.mlLastError = -1;
							this.msLastError = "Corrupt index - circular refrence detected";
							this.msLastState = "Reading index page (" + lPagePos.ToString() + ")";
							return bSuccess;
						}
					}
					// The count rises before the checks, so a rejected page still takes the slot
					// mlPages.
					this.mlPages += 1;
					//If we haven't allocated memory to hold additional page pointers - get buffer
					if(this.mlPages > this.mlPagesReserved)
					{
						mlPagesReserved += mlAllocateBlockSize;
						Array.Resize(ref this.muaPages, this.mlPagesReserved + 1);
					}
					sErrState = "Reading index page header";

					//get the page header from the file
					byte[] pageHeader = this.ToByteArray(this.muaPages[this.mlPages].uPageHeader);
					//read from the file into the array
					fs.ReadAt(pageHeader, lPagePos, PAGE_HEADER_LENGTH);

					//convert the byte array into a usable structure
					this.muaPages[this.mlPages].uPageHeader = fromByteArrayToHeader(pageHeader);

					sErrState = "Verifying page integrity";
					this.msLastState = sErrState;

					typeFILEPageHeader typPageHeader = muaPages[this.mlPages].uPageHeader;
					FileInfo fi = new FileInfo(FilePath);
			

					if(typPageHeader.iIndexIndicator != INDEX_INDICATOR)
					{
						this.mlLastError = -1;
						this.msLastError = "Invalid index page detected: indicator missing";
					}
					else if(typPageHeader.lPageSize  > PAGE_HEADER_LENGTH + INDEX_ENTRY_LENGTH * MAX_INDEXES_PER_PAGE)
					{
						this.mlLastError = -1;
						this.msLastError = "Invalid index page detected: page size corrupted";
					}
					else if((typPageHeader.lNextPagePos < 0) || (typPageHeader.lNextPagePos >= fi.Length))
					{
						this.mlLastError = -1;
						this.msLastError = "Invalid index page detected: internal link outside file";
					}
					else if(typPageHeader.iPageEntryBuffer > MAX_INDEXES_PER_PAGE)
					{
						this.mlLastError = -1;
						this.msLastError = "Invalid index page detected: page buffer overrun";
					}
					else
					{
						//Map the Index entries on the page
						this.CSISDBIndexPages_ClearError();
						// typeIndexPages is a struct, so the copy is updated and stored back.
						typeIndexPages typIndexPage = this.muaPages[this.mlPages];
						typIndexPage.lPagePos = lPagePos;
						this.muaPages[this.mlPages] = typIndexPage;
						intWorking = lPagePos + PAGE_HEADER_LENGTH;
						
						//Loop through the page transferring the index entry chunks to the array
						//as structures
						intWorking2 = 0;
						for(intWorking2 = 1; intWorking2 <= typIndexPage.uPageHeader.iIndexesUsed; intWorking2 ++)
						{
							byte[] leaf = this.ToByteArray(typLeaf);
							fs.ReadAt(leaf, intWorking, INDEX_ENTRY_LENGTH);
							typLeaf = FromByteArrayToTypeFileLeaf(leaf);

							// The target slot is intWorking2 + mlEntriesAllocated, so slot 5 of
							// page 3 goes to 205; growth keeps it below the array length.
							if(intWorking2 + this.mlEntriesAllocated >= this.mlEntriesReserved)
							{
								this.mlEntriesReserved += this.mlAllocateBlockSize * MAX_INDEXES_PER_PAGE;
								Array.Resize(ref this.muaEntries, this.mlEntriesReserved);
							}
							this.muaEntries[intWorking2 + this.mlEntriesAllocated].lEntryPos = intWorking;
							this.muaEntries[intWorking2 + this.mlEntriesAllocated].lPageNumber = this.mlPages;
							this.muaEntries[intWorking2 + this.mlEntriesAllocated].uIndexData = typLeaf;
							//Dont count empty indexes 
							if(typLeaf.lDocumentPos > 0)
							{
								this.mlEntriesUsed++;
							}
							intWorking += INDEX_ENTRY_LENGTH;
						}

						//Update the Entries Allocated
						this.mlEntriesAllocated += MAX_INDEXES_PER_PAGE;

						// Verify memory allocation
						if(this.mlEntriesAllocated >= this.mlEntriesReserved)
						{
							this.mlEntriesReserved += this.mlAllocateBlockSize * MAX_INDEXES_PER_PAGE;
							Array.Resize(ref this.muaEntries, this.mlEntriesReserved);
						}
						bSuccess = true;
					}
					fs.Close();
				}
				return bSuccess;
			}
			catch(Exception ex)
			{
				mlLastError = ex.HResult;
				msLastError = ex.Message;
				msLastState = sErrState;
				return false;
			}
		}

		private void CSISDBIndexPages_ClearError()
		{
			this.mlLastError = 0;
			this.msLastError = "";
			this.msLastState = "";

		}

		/// <summary>
		/// Self-check of the disk layout: a default leaf and header are serialized, and the code
		/// throws if their lengths differ from 187 and 14. It also leaves both arrays holding only
		/// the unused slot 0.
		/// </summary>
		private void Class_Intialize()
		{
			//Initialize the structures
			this.muaPages = new typeIndexPages[1];
			this.muaEntries = new typeIndexEntry[1];

			byte[] byBaseData = this.ToByteArray(this.muaEntries[0].uIndexData);

			//Check if it's packing better respect the interger memory structure of the leaf
			if(byBaseData.Length != INDEX_ENTRY_LENGTH)
			{
				throw new Exception("CSISDBIndexPages.Class_Initialize ,Invalid Leaf Index Definition Size - Please Recompile!");
			}

			byBaseData = this.ToByteArray(this.muaPages[0].uPageHeader);

			if(byBaseData.Length != PAGE_HEADER_LENGTH)
			{
				throw new Exception("CSISDBIndexPages.Class_Initialize, Invalid Page Index Definition Size - Please Recompile!");
			}
		}

		/// <summary>
		/// Empties both arrays without touching the counters or mbInitialized.
		/// </summary>
		private void Class_Terminate()
		{
			//Empty out the working arrays used to store indexes
			this.muaPages = new typeIndexPages[0];
			this.muaEntries = new typeIndexEntry[0];
		}

		/// <summary>
		/// The last two fields are int in memory but two bytes on disk; ToByteArray and
		/// fromByteArrayToHeader convert them.
		/// </summary>
		private struct typeFILEPageHeader
		{
			public short iIndexIndicator;
			public int lPageSize;
			public int lNextPagePos;
			public int iPageEntryBuffer;
			public int iIndexesUsed;
		}

		/// <summary>
		/// The parameterless constructor makes new typeFILELeafIndex() run these padded
		/// initializers. default and array elements skip them, which leaves the strings null.
		/// </summary>
		private struct typeFILELeafIndex
		{
			public typeFILELeafIndex() { }
			public string sAddedBy = new String(' ' , EMPLOYEENAME_LENGTH);
			public string sCheckOutID = new String(' ',  DOCUMENT_STATUS_LENGTH);
			public int lDocumentPos;
			public short iDescriptionSize;
			public int lDocumentSize;
			public DateTime dtDocumentCreated;
			public string sFileName = new String(' ',FILENAME_LENGTH);
			public string sBusinessID = new String(' ',BUSINESS_ID_LENGTH);
			public byte bytDocumentType;
			public int lDocumentFlags;
			public string sReserved = new String(' ',RESERVED_LEAF_SIZE);
		}

		private struct typeIndexPages
		{
			public int lPagePos; // Position on Disk of RecordIndex
			public typeFILEPageHeader uPageHeader;  // Allocation pattern of the file containing Doc
		}

		private struct typeIndexEntry
		{
			public int lPageNumber;	// Block # that this Index is located on in Document Working Space
			public int lEntryPos;	// Position of this Index on the StorageMedia
			public typeFILELeafIndex uIndexData; // Contains Key Path that leads to Doc
			/// <summary>
			/// FileList stores each successor's predecessor index here; 0 means no chain has
			/// reached the entry yet.
			/// </summary>
			public int lTag;	// Temp var that can be used for sorting mapping etc
		}
	}
}
