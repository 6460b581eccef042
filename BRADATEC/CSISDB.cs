namespace BRADATEC;

using System;
using System.Data.SqlClient;
using System.Runtime.CompilerServices;

/// <summary>
/// Wraps one container file whose header holds version, creation date, modified date, document
/// count and instance count at fixed offsets, with index and document handling delegated to
/// mclsIndexes and mclsDocuments.
/// </summary>
public class CSISDB
{
    #region "Constants"
    private const string OBJECT_NAME = "CSISDB";  // *** Object name used for error handling and debugging
    private const int VERSION_POSITION = 1;  // *** Position within the TFile is which the version information is stored.
    private const int TFILE_DATE_POSITION = 3;  // *** Position within the TFile header were the timestamp is stored.
    private const int TFILE_MODIFIED_POSITION = 11;  // *** Position within the TFile header were the modified date is stored
    private const int DOCUMENT_COUNT_POSITION = 19;  // *** Position within the TFile header were the document count is stored
    /// <summary>
    /// Document count is written as 4 bytes, so the instance count runs up to offset 26.
    /// </summary>
    private const int TFILE_INSTANCE_COUNT = 23;  // *** Position within the TFile header were the dirty bit-count is stored.
    /// <summary>
    /// Both header versions are 26 bytes; the index area is passed as starting one byte after this.
    /// </summary>
    private const int TFILE_HEADER_LENGTH_V1 = 26;  // *** Length of version 1 header
    private const int TFILE_HEADER_LENGTH_V2 = 26;  // *** Length of version 2 header
    private const int FILE_LOCKED_ERROR = 70;  //  *** File is locked and can't write to it 
    #endregion

    #region "Delegates"
    public delegate void SearchFoundEventHandler(SearchFoundEventArgs e);
    #endregion

    #region "Enumerators"
    public enum enumTFileCompressMethods
    {
        tfCompressDeletedInPlace = 1,  // *** Compressess that TFile by removing deleted items while consolidating the active records.
        tsCompressDeletedCreateNew = 2  // *** Compressess that TFile by removing deleted items by creating a new TFile replacing the old TFile.
    }

    public enum enumBRADATECFileCreateFlags
    {
        tfCreateDefault = 1,  // *** Creates a default TFile structure.
        tfCreateWithReadOptimized = 2  // *** Creates a ATTACS 4.0 TFile type Structure 
    }

    public enum enumBRADATECFileOpenFlags
    {
        tfOpenDefault = 1,  // *** Open a TFile as normal will.
        tfOpenWithReadOptimized = 2  // *** Opening a ATTACS 4.0 TFile using the read optimized mode
    }

    public enum enumTFileItemInfoLocations
    {
        tfItemDocumentID = 1,  // *** Index file position form ItemInfo function
        tfItemDocumentSize = 2,  // *** Index file position form ItemInfo function
        tfItemDocumentPostion = 3,  // *** Index file position form ItemInfo function
        tfItemDocumentName = 4,  // *** Index file position form ItemInfo function
        tfItemDocumentDate = 5,  // *** Index file position form ItemInfo function
        tfItemAddedBy = 6,  // *** Index file position form ItemInfo function
        tfItemVersionData = 7,  // *** Index file position form ItemInfo function
        tfItemBusinessID = 8,  // *** Index file position form ItemInfo function
        tfItemDocumentType = 9
    }  // *** Index file position form ItemInfo function
    #endregion

    #region "Private Variables"
    private int miTFileVersion;  // *** Version of the TFile that has been opened
    private DateTime mdtTFileCreated;  // *** Timestamp of when this file was created
    private DateTime mdtTFileModified;  // *** Timestamp of when this file was last updated.
    private long mlDocumentCount;  // *** Number of Documents Stored in this TFile
    private long mlInstanceCount;  // *** The number of time the file as been accessed for write purposes since its inception.
    private long mlRetires;  // *** Number of retries to get file lock.
    private SearchFoundEventHandler? mevtSearchFound;  // *** Event for found document
    private bool mbFileOpen;  // *** Expose if the file is open or not.
    private bool mbUpdateFile;  // *** Determine if it is necessary to update the u
    private string msFileSpec;  // *** Fully qualified file specification.
    private long mlLastError;  // *** Last error occurred.
    private string msLastError;  // *** Last error description
    private string msLastState;  // *** Last state description
    private CSISDBIndexPages? mclsIndexes;  // *** Index files
    private CSISDBDocuments? mclsDocuments;  // *** Document Files
    private long mlAllocateBlockSize = 10;  // *** Document allocation blocks
    private object? mvTag;  // *** User defined tag
    #endregion

    #region "Events"
    public event SearchFoundEventHandler SearchFound
    {
        [MethodImpl(MethodImplOptions.Synchronized)]
        add => mevtSearchFound += value;
        [MethodImpl(MethodImplOptions.Synchronized)]
        remove => mevtSearchFound -= value;
    }
    #endregion

    /// <summary>
    /// Public: Exposes the TFile file size
    /// </summary>
    public int FileSize
    {
        // Reads the length from disk each time; a file over int.MaxValue bytes would overflow the
        // cast.
        get
        {
            System.IO.FileInfo TFileInfo = new System.IO.FileInfo(msFileSpec);
            return (int)TFileInfo.Length;
        }
        // Assignments are discarded, so CloseFile setting FileSize has no effect.
        set
        {
        }
    }

    /// <summary>
    /// Public: Converts the 4-byte array into a date value.
    /// </summary>
    public static byte[] DateTo4BytesString(DateTime date)
    {
        // Builds a yyyyMMdd decimal number and stores it as a 4-byte little-endian uint, e.g.
        // 2023-07-04 becomes 20230704. Years below 1000 would still pad to four digits, so the
        // value always has 8 digits for years 1000 to 9999.
        string ldate = date.Year.ToString("D4") + date.Month.ToString("D2") + date.Day.ToString("D2");

        return BitConverter.GetBytes(Convert.ToUInt32(ldate));
    }

    /// <summary>
    /// Public: Converts a 4-byte array to a date
    /// </summary>
    public static DateTime BytesStringToDate(byte[] byteDate)
    {
        // Any array that is not exactly 4 bytes yields DateTime.MinValue rather than throwing.
        if (byteDate.Length != 4)
        {
            return default;
        }

        // Reverses DateTo4BytesString: the uint prints as eight digits, split as yyyy, MM and dd.
        // A value with fewer than eight digits makes Substring throw.
        string sDate = BitConverter.ToUInt32(byteDate, 0).ToString();

        return new DateTime(Convert.ToInt32(sDate.Substring(0, 4)), Convert.ToInt32(sDate.Substring(4, 2)), Convert.ToInt32(sDate.Substring(6, 2)));
    }

    /// <summary>
    /// Public: Add a new TFileDocument document to the TFile container.
    /// </summary>
    public long AddDocument(CSISDBDocument clsDocument)
    {
        return AddDocument(clsDocument, true);
    }

    /// <summary>
    /// When bIgnoreVersionCheck is false and an entry with the same name exists, that entry is
    /// checked in against the new ID so the new document becomes its next version.
    /// </summary>
    public long AddDocument(CSISDBDocument clsDocument, bool bIgnoreVersionCheck)
    {
        long lNewDocumentID, lParentDocumentID;
        DateTime dtTFileModified = default;
        string sDocumentName;
        long lInstanceCount = 0;
        long returnID = 0;
        using var TFile = CTFileIO.Open(FileSpec, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite);
        sDocumentName = clsDocument.DocumentName;
        // These buffers only size the reads; their initial contents are overwritten by Read.
        byte[] b4Date = BitConverter.GetBytes(dtTFileModified.ToOADate());
        byte[] b4Count = BitConverter.GetBytes((int)lInstanceCount);
        TFile.ReadAt(b4Date, TFILE_MODIFIED_POSITION, b4Date.Length);
        TFile.ReadAt(b4Count, TFILE_INSTANCE_COUNT, b4Count.Length);
        dtTFileModified = DateTime.FromOADate(BitConverter.ToDouble(b4Date, 0));
        lInstanceCount = BitConverter.ToInt32(b4Count, 0);
        // *** Refresh the file information only if needed.
        if (dtTFileModified != mdtTFileModified || mlInstanceCount != lInstanceCount)
        {
            Refresh();
        }

        // *** Get a data poistion to store the document.
        lNewDocumentID = mclsIndexes.NextFreeIndex(msFileSpec, FileSize);
        // An ID of 0 or less means no free index slot; nothing is written and 0 is returned.
        if (lNewDocumentID > 0)
        {
            // *** Did they want to create a new version?
            if (!bIgnoreVersionCheck)
            {
                // *** Find parent document if it exists
                lParentDocumentID = mclsIndexes.FindLastFile(sDocumentName);
                if (lParentDocumentID > 0)
                {
                    mclsIndexes.CheckInEntry(lParentDocumentID, lNewDocumentID, msFileSpec);
                }
            }

            if (mclsIndexes.AddEntry(clsDocument, msFileSpec, lNewDocumentID, FileSize))
            {
                if (mclsDocuments.AddDocument(clsDocument, msFileSpec))
                {
                    // The in-memory count is advanced before being written so the header and the
                    // cache stay equal.
                    mlDocumentCount++;
                    byte[] b8Count = BitConverter.GetBytes((int)mlDocumentCount);
                    TFile.WriteAt(b8Count, DOCUMENT_COUNT_POSITION, b8Count.Length);
                    returnID = lNewDocumentID;
                    clsDocument.DocumentID = lNewDocumentID;
                }
                else
                {
                    mlLastError = mclsDocuments?.LastError ?? 0;
                    msLastError = mclsDocuments?.LastErrorDesc ?? "";
                    msLastState = mclsDocuments?.LastErrorState ?? "";
                }
            }
            else
            {
                mlLastError = mclsIndexes?.LastError ?? 0;
                msLastError = mclsDocuments?.LastErrorDesc ?? "";
                msLastState = mclsIndexes?.LastErrorState ?? "";
            }
            // CloseFile runs only when a slot was obtained, stamping the modified date and
            // instance count if mbUpdateFile is set.
            CloseFile();
        }

        TFile.Close();
        // Returns 0 on any failure; LastError, LastErrorDesc and LastErrorState hold the cause.
        return returnID;
    }

    /// <summary>
    /// Public: Set's or retrieves the file allocation block size.
    /// </summary>
    public long AllocateBlockSize
    {
        // While indexes exist, their block size wins over the locally stored one.
        get
        {
            if (mclsIndexes != null)
            {
                return mclsIndexes.AllocateBlockSize;
            }

            return mlAllocateBlockSize;
        }
        // Stored locally too so that a later CreateFile or OpenFile can pass it to new index
        // objects.
        set
        {
            mlAllocateBlockSize = value;
            if (mclsIndexes != null)
            {
                mclsIndexes.AllocateBlockSize = value;
            }
        }
    }


    /// <summary>
    /// Public: Removes any unused space resulting from DELETED documents.
    /// </summary>
    public bool CompressTFile()
    {
        return CompressTFile(enumTFileCompressMethods.tfCompressDeletedInPlace, 0);
    }

    /// <summary>
    /// eCompressMethod and lQuitTime do not change the work done; CompressQuick is always used.
    /// </summary>
    public bool CompressTFile(enumTFileCompressMethods eCompressMethod, long lQuitTime)
    {
        bool returnValue;
        using var TFile = CTFileIO.Open(FileSpec, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite);
        if (mclsIndexes.CompressQuick(msFileSpec, mclsDocuments))
        {
            // After compression the header count is reset to the number of remaining index items.
            mlDocumentCount = mclsIndexes.Items;
            byte[] b8Count = BitConverter.GetBytes((int)mlDocumentCount);
            TFile.WriteAt(b8Count, DOCUMENT_COUNT_POSITION, b8Count.Length);
            returnValue = true;
        }
        else
        {
            mlLastError = -1;
            msLastError = mclsIndexes.LastErrorDesc;
            msLastState = mclsIndexes.LastErrorState;
            returnValue = false;
        }

        CloseFile();
        TFile.Close();
        return returnValue;
    }

    /// <summary>
    /// Public: Marks a document within the TFile container as deleted.
    /// </summary>
    public bool DeleteDocument(long lDocumentID)
    {
        // Only marks the entry as deleted; the space stays used until CompressTFile runs.
        bool returnValue = false;
        try
        {
            using var TFile = CTFileIO.Open(FileSpec, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite);
            // The delete flags the container open and changed, as DocumentContains does, so the
            // CloseFile after it rewrites the modified date and instance count.
            mbFileOpen = true;
            mbUpdateFile = true;
            if (mbFileOpen)
            {
                if (Refresh())
                {
                    if (mclsIndexes.DeleteEntry(lDocumentID, msFileSpec))
                    {
                        returnValue = true;
                    }
                    else
                    {
                        mlLastError = mclsIndexes.LastError;
                        msLastError = mclsIndexes.LastErrorDesc;
                        msLastState = mclsIndexes.LastErrorState;
                    }
                }

                CloseFile();
                TFile.Close();
            }
            else
            {
                mlLastError = -1;
                msLastError = "Unable to lock the TFile file";
                msLastState = "Deleting Document file";
            }
            TFile.Close();
            return returnValue;
        }
        catch (Exception e)
        {
            mlLastError = e.HResult;
            msLastError = e.Message;
            msLastState = "Deleting Document File: ";
            return false;
        }
    }

    /// <summary>
    /// Public: Searches a specific document to to see if it contains a string.
    /// </summary>
    public bool DocumentContains(long lDocumentID, string sSearchCriteria)
    {
        string sLocState = "";
        long lDataPosition;
        bool returnValue = false;
        try
        {
            using var TFile = CTFileIO.Open(FileSpec, System.IO.FileMode.Open, System.IO.FileAccess.Write);
            // Forces the open flag so that the following CloseFile also rewrites the modified date
            // and instance count.
            if (!mbFileOpen)
            {
                mbFileOpen = true;
                mbUpdateFile = true;
            }

            if (mbFileOpen)
            {
                Refresh();
                mclsDocuments.SearchCriteria = sSearchCriteria;
                lDataPosition = mclsIndexes.DocumentPosition(lDocumentID);
                returnValue = mclsDocuments.SearchDocument(lDataPosition, msFileSpec);
                CloseFile();
            }

            TFile.Close();
            return returnValue;
        }
        catch (Exception e)
        {
            mlLastError = e.HResult;
            msLastError = e.Message;
            msLastState = sLocState;
            return false;
        }
    }

    /// <summary>
    /// Public: Finds the current document document of a document in a version chain.
    /// </summary>
    public long FindCurrentDocument(string sDocumentName)
    {
        try
        {
            return mclsIndexes.FindLastFile(sDocumentName);
        }
        catch (Exception e)
        {
            mlLastError = e.HResult;
            msLastError = e.Message;
            msLastState = "Finding Current Document: " + sDocumentName;
            return 0;
        }
    }

    /// <summary>
    /// Public: Returns a new reference to a NEW document stored in the TFile container.
    /// </summary>
    public CSISDBDocument NewDocument()
    {
        // The document shares this container's document handler so it can load data later.
        CSISDBDocument clsDocument = new CSISDBDocument();
        try
        {
            clsDocument.Source = mclsDocuments;
            return clsDocument;
        }
        catch (Exception e)
        {
            mlLastError = e.HResult;
            msLastError = e.Message;
            msLastState = "Creating a new TFileDocument reference";
            return clsDocument;
        }
    }

    /// <summary>
    /// Public: Refreshes the local variables associated with the actual TFile file.
    /// </summary>
    public bool Refresh()
    {
        bool bCloseFile = false;
        DateTime dtDateLocModified = default;
        long lInstanctLocCount = 0;
        string sLocState = "";
        bool bLocValidFile = false;
        try
        {
            using var TFile = CTFileIO.Open(msFileSpec, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite);

            // If the file was not already open, Refresh closes it again at the end so the caller's
            // open state is kept.
            if (!mbFileOpen)
            {
                sLocState = "Opening file";
                bCloseFile = true;
            }

            mbFileOpen = true;
            byte[] b4Date = BitConverter.GetBytes(dtDateLocModified.ToOADate());
            byte[] b8Count = BitConverter.GetBytes((int)lInstanctLocCount);
            byte[] b4Version = BitConverter.GetBytes((short)miTFileVersion);
            byte[] b4Created = BitConverter.GetBytes(mdtTFileCreated.ToOADate());
            byte[] b4Modified = BitConverter.GetBytes(mdtTFileModified.ToOADate());
            byte[] b8DocumentCount = BitConverter.GetBytes((int)mlDocumentCount);
            byte[] b8ItemCount = BitConverter.GetBytes((int)mlInstanceCount);

            if (mbFileOpen)
            {
                TFile.ReadAt(b4Date, TFILE_MODIFIED_POSITION, b4Date.Length);
                TFile.ReadAt(b8Count, TFILE_INSTANCE_COUNT, b8Count.Length); // *** Advance to the position of the instance count

                dtDateLocModified = DateTime.FromOADate(BitConverter.ToDouble(b4Date, 0));
                lInstanctLocCount = BitConverter.ToInt32(b8Count, 0);

                // *** Ratify the last depository date and instance count with the actual Timestamp.
                if (dtDateLocModified != mdtTFileModified || lInstanctLocCount != mlInstanceCount)
                {
                    TFile.ReadAt(b4Version, VERSION_POSITION, b4Version.Length);
                    TFile.ReadAt(b4Created, TFILE_DATE_POSITION, b4Created.Length);
                    TFile.ReadAt(b4Modified, TFILE_MODIFIED_POSITION, b4Modified.Length);
                    TFile.ReadAt(b8DocumentCount, DOCUMENT_COUNT_POSITION, b8DocumentCount.Length);
                    TFile.ReadAt(b8ItemCount, TFILE_INSTANCE_COUNT, b8ItemCount.Length);

                    miTFileVersion = BitConverter.ToInt16(b4Version, 0);
                    mdtTFileCreated = DateTime.FromOADate(BitConverter.ToDouble(b4Created, 0));
                    mdtTFileModified = DateTime.FromOADate(BitConverter.ToDouble(b4Modified, 0));
                    mlDocumentCount = BitConverter.ToInt32(b8DocumentCount, 0);
                    mlInstanceCount = BitConverter.ToInt32(b8ItemCount, 0);
                    sLocState = "Reading intial TFile structure information";

                    // Only versions 1 and 2 are read; any other version leaves bLocValidFile
                    // false.
                    switch (miTFileVersion)
                    {
                        case 2:
                            bLocValidFile = mclsIndexes.InitializeRead(TFILE_HEADER_LENGTH_V2 + 1, msFileSpec, FileSize);
                            break;
                        case 1:
                            bLocValidFile = mclsIndexes.InitializeRead(TFILE_HEADER_LENGTH_V1 + 1, msFileSpec, FileSize);
                            break;
                    }

                    if (!bLocValidFile)
                    {
                        mlLastError = -1;
                        msLastError = mclsIndexes.LastErrorDesc;
                        msLastState = "Caching Indec Structure (" + mclsIndexes.LastErrorState + ")";
                    }
                }
                else
                {
                    // Header unchanged, so the cached index is still valid.
                    bLocValidFile = true;
                }
            }
            if (bCloseFile)
            {
                this.CloseFile();
            }

            TFile.Close();
            return bLocValidFile;
        }
        catch (Exception e)
        {
            mlLastError = e.HResult;
            msLastError = e.Message;
            msLastState = sLocState;
            if (bCloseFile)
            {
                this.CloseFile();
            }
            return bLocValidFile;
        }
    }

    /// <summary>
    /// Public: Determines if the document exists int eh TFile container.
    /// </summary>
    public bool DocumentExists(string sDocumentName)
    {
        if (mclsIndexes.FindLastFile(sDocumentName) > 0)
        {
            return true;
        }

        return false;
    }

    /// <summary>
    /// Public: Returns the total number or documents inside a particular TFile container.
    /// </summary>
    public long ItemCount()
    {
        // *** Since ATTACS 5.7 we no longer range check when reading documents from the TFile container, therefore we don't count documents.
        if (miTFileVersion == 2)
        {
            return mlDocumentCount;
        }

        return mclsIndexes.Items;
    }

    /// <summary>
    /// Public: Retrieves document information from the TFile container by loading the specified document by its ID.
    /// </summary>
    public CSISDBDocument? Document(long lDocumentID)
    {
        CSISDBDocument returnDocument = null;
        // IDs run from 1 to the document count; outside that range null is returned.
        if ((lDocumentID >= 1) && (lDocumentID <= mlDocumentCount))
        {
            var lTFilePosition = mclsIndexes.DocumentPosition(lDocumentID);
            var clsDocument = mclsDocuments.Document(lTFilePosition, msFileSpec);
            clsDocument.DocumentID = lDocumentID;
            returnDocument = clsDocument;
            CloseFile();
        }

        return returnDocument;
    }

    /// <summary>
    /// Public: Returns the docuemntContents into a byte array and the length of the Document
    /// </summary>
    public bool DocumentContents(long lDocumentID, ref byte[] baNullBuffer)
    {
        long lTFilePosition;
        bool returnValue = false;
        // Range is checked against index items here, not the header count used by Document.
        if ((lDocumentID > 0) && (lDocumentID <= mclsIndexes.Items))
        {
            lTFilePosition = mclsIndexes.DocumentPosition(lDocumentID);
            returnValue = mclsDocuments.DocumentContents(lTFilePosition, msFileSpec, ref baNullBuffer);
            CloseFile();
        }

        return returnValue;
    }

    /// <summary>
    /// Public: Sets / Returns the number of retries to open 
    /// </summary>
    public long Retry
    {
        get
        {
            return mlRetires;
        }
        set
        {
            mlRetires = value;
        }
    }

    /// <summary>
    /// Public: Searches through the entire document container return a collection of all documents. Passing a blank string will return all documents found.
    /// </summary>
    public bool SearchContentsFor(string sSearchCriteria, long lFlags)
    {
        const string sLocState = "";
        long lTFilePosition;
        bool bCancel;
        bool returnValue = false;
        try
        {
            Refresh();
            mclsDocuments.SearchCriteria = sSearchCriteria;
            // Starts with cancel false, because returnValue is still false here.
            bCancel = returnValue;
            var i = 1L;
            while (i <= mclsIndexes.Items)
            {
                lTFilePosition = mclsIndexes.DocumentPosition(i);
                if (mclsDocuments.SearchDocument(lTFilePosition, msFileSpec))
                {
                    if (mevtSearchFound != null)
                    {
                        var args = new SearchFoundEventArgs(i, bCancel);
                        mevtSearchFound(args);
                        bCancel = args.CancelSearch;
                    }

                    if (bCancel)
                    {
                        break;
                    }
                }
                i++;
            }

            CloseFile();
            return true;
        }
        catch (Exception e)
        {
            mlLastError = e.HResult;
            msLastError = e.Message;
            msLastState = sLocState;
            return false;
        }
    }

    /// <summary>
    /// Public: Binds a user defined tag
    /// </summary>
    public object? Tag
    {
        get
        {
            return mvTag;
        }
        set
        {
            mvTag = value;
        }
    }

    /// <summary>
    /// Returns the contents of the index file while the document is opened.
    /// </summary>
    public string ItemInfo(long lDocumentID)
    {
        return mclsIndexes.ItemInfo(lDocumentID);
    }

    /// <summary>
    /// Public: Closes the TFile file.
    /// </summary>
    public bool CloseFile()
    {
        // Calling this when not open does nothing and still returns true.
        if (mbFileOpen)
        {
            using var TFile = CTFileIO.Open(FileSpec, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite);
            var TFileInfo = new System.IO.FileInfo(msFileSpec);
            FileSize = (int)TFileInfo.Length;
            if (mbUpdateFile)
            {
                mbUpdateFile = false;
                mdtTFileModified = DateTime.Now;
                byte[] b4Date = BitConverter.GetBytes(mdtTFileModified.ToOADate());
                TFile.WriteAt(b4Date, TFILE_MODIFIED_POSITION, b4Date.Length);
                // The instance count wraps to 0 after 2,000,000,000 writes, so change detection
                // relies on inequality, not ordering.
                mlInstanceCount++;
                if (mlInstanceCount > 2E+9)
                {
                    mlInstanceCount = 0;
                }
                byte[] b8Count = BitConverter.GetBytes((int)mlInstanceCount);
                TFile.WriteAt(b8Count, TFILE_INSTANCE_COUNT, b8Count.Length);
            }
            mbFileOpen = false;
            TFile.Close();
        }

        return true;
    }

    /// <summary>
    /// Public: Creates the TFile file.
    /// </summary>
    public bool CreateFile(string sFullFileSpec)
    {
        return CreateFile(sFullFileSpec, enumBRADATECFileCreateFlags.tfCreateDefault);
    }

    public bool CreateFile(string sFullFileSpec, enumBRADATECFileCreateFlags eFlags)
    {
        string sLocState = "";
        bool returnValue = false;
        try
        {
            using var TFile = CTFileIO.Open(sFullFileSpec, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite);

            // The default flag always turns on read-optimized, so new files from the default
            // overload are version 2.
            if ((eFlags & enumBRADATECFileCreateFlags.tfCreateDefault) == enumBRADATECFileCreateFlags.tfCreateDefault)
            {
                eFlags |= enumBRADATECFileCreateFlags.tfCreateWithReadOptimized;
            }

            // An already open container is closed first so its header update goes to the previous
            // file.
            if (mbFileOpen)
            {
                CloseFile();
            }

            msFileSpec = sFullFileSpec;

            sLocState = "Opening file for locking";
            mbFileOpen = true;
            mdtTFileCreated = DateTime.Now;
            mlDocumentCount = 0;

            sLocState = "Creating Intenral Object References";
            if ((eFlags & enumBRADATECFileCreateFlags.tfCreateWithReadOptimized) == enumBRADATECFileCreateFlags.tfCreateWithReadOptimized)
            {
                COptimizedReader clsIndexes = new COptimizedReader();  // *** Index files
                clsIndexes.Source = this;
                mclsIndexes = clsIndexes;
                mclsDocuments = new CSISDBDocuments();
                miTFileVersion = 2;
            }
            else
            {
                mclsIndexes = new CSISDBIndexPages();
                mclsDocuments = new CSISDBDocuments();
                miTFileVersion = 1;
            }

            // *** Intialize the header information of the TFile
            sLocState = "Intializing TFile Header Information";
            byte[] b4Version = BitConverter.GetBytes((short)miTFileVersion);
            byte[] b4Created = BitConverter.GetBytes(mdtTFileCreated.ToOADate());
            byte[] b8Count = BitConverter.GetBytes((int)mlDocumentCount);

            // *** Write to the main structure of the tfile
            TFile.WriteAt(b4Version, VERSION_POSITION, b4Version.Length);
            TFile.WriteAt(b4Created, TFILE_DATE_POSITION, b4Created.Length);
            TFile.WriteAt(b8Count, DOCUMENT_COUNT_POSITION, b8Count.Length);

            // *** Set TFile Property values
            mclsIndexes.AllocateBlockSize = mlAllocateBlockSize;
            sLocState = "Intializing TFile Internal Structures";
            // Index data always starts after the V1 header length; both versions share the 26-byte
            // size.
            if (!mclsIndexes.InitializeNew(TFILE_HEADER_LENGTH_V1 + 1, msFileSpec))
            {
                mlLastError = mclsIndexes.LastError;
                msLastError = mclsIndexes.LastErrorDesc;
                msLastState = mclsIndexes.LastErrorState;
            }
            else
            {
                returnValue = true;
            }

            // *** Let's rest
            CloseFile();

            TFile.Close();
            return returnValue;
        }
        catch (Exception e)
        {
            mlLastError = e.HResult;
            msLastError = e.Message;
            msLastState = sLocState;
            return returnValue;
        }
    }

    /// <summary>
    /// Public: Locks a particular document by checking it out.
    /// </summary>
    public bool LockDocument(long lDocumentID)
    {
        string sLocState = "";
        string sInfo;
        bool returnValue = false;
        try
        {
            string sUser = "SYS";
            if (Refresh())
            {
                // The seventh line of ItemInfo is taken as the check-out field; a blank value means
                // the document is free.
                sInfo = ItemInfo(lDocumentID).Split(new string[] { Environment.NewLine }, StringSplitOptions.None)[6];

                if (sInfo.Trim().Length == 0)
                {
                    // Check-out is always recorded under the user "SYS".
                    if (mclsIndexes.CheckOutEntry(lDocumentID, sUser, msFileSpec))
                    {
                        returnValue = true;
                    }
                }
                else
                {
                    mlLastError = -1;
                    msLastError = "This file is currently been checked out. Please refresh and try again.";
                    msLastState = "Validating Document file";
                }
            }
            else
            {
                mlLastError = -1;
                msLastError = "Unable to lock the TFile file";
                msLastState = "Validating Document file";
            }

            return returnValue;
        }
        catch (Exception e)
        {
            mlLastError = e.HResult;
            msLastError = e.Message;
            msLastState = sLocState;
            return returnValue;
        }
    }

    /// <summary>
    /// Public: Returns the fully qualified TFile file specification.
    /// </summary>
    public string FileSpec => msFileSpec;

    /// <summary>
    /// Public: Returns the calculated file size.
    /// </summary>
    public long Size
    {
        get
        {
            if (mbFileOpen)
            {
                return FileSize;
            }
            else
            {
                return 0;
            }
        }
    }

    /// <summary>
    /// Public: Clears all fo the internal error variables.
    /// </summary>
    public void ClearError()
    {
        mlLastError = 0;
        msLastError = "";
        msLastState = "";
    }

    /// <summary>
    /// Public: Returns the timestamp when the TFile was created.
    /// </summary>
    public DateTime DateCreated => mdtTFileCreated;

    /// <summary>
    /// Public: Returns the last error number.
    /// </summary>
    public long LastError => mlLastError;

    /// <summary>
    /// Public: Return the last error description. _
    /// </summary>
    public string LastErrorDesc => msLastError;

    /// <summary>
    /// Public: Returns the last error location.
    /// </summary>
    public string LastErrorState => msLastState;

    /// <summary>
    /// Public: Initializes the TFile file for processing
    /// </summary>
    public bool OpenFile(string sFullFileSpec)
    {
        return OpenFile(sFullFileSpec, enumBRADATECFileOpenFlags.tfOpenDefault);
    }

    public bool OpenFile(string sFullFileSpec, enumBRADATECFileOpenFlags eFlags)
    {
        string sLocState = "";
        bool returnValue = false;
        try
        {
            using var TFile = CTFileIO.Open(sFullFileSpec, System.IO.FileMode.Open, System.IO.FileAccess.Read);

            // Default opening always adds read-optimized, so lazy index loading is skipped only
            // when the default flag is not set.
            if ((eFlags & enumBRADATECFileOpenFlags.tfOpenDefault) == enumBRADATECFileOpenFlags.tfOpenDefault)
            {
                eFlags |= enumBRADATECFileOpenFlags.tfOpenWithReadOptimized;
            }

            ClearError();
            if (!mbFileOpen)
            {

                msFileSpec = sFullFileSpec;
                sLocState = "Opening TFile";

                sLocState = "Reading TFile header information";
                byte[] b4Version = BitConverter.GetBytes((short)miTFileVersion);
                TFile.ReadAt(b4Version, VERSION_POSITION, b4Version.Length);
                miTFileVersion = BitConverter.ToInt16(b4Version, 0);

                // -1 never matches a stored count, so the Refresh below always reloads the header
                // and index.
                mlInstanceCount = -1;
                switch (miTFileVersion)
                {
                    case 2:
                        COptimizedReader clsTFile = new COptimizedReader();
                        clsTFile.Source = this;
                        if ((eFlags & enumBRADATECFileOpenFlags.tfOpenWithReadOptimized) == 0)
                        {
                            clsTFile.Initialized = true;
                        }

                        mclsIndexes = clsTFile;
                        mclsDocuments = new CSISDBDocuments();
                        break;
                    case 1:
                        mclsIndexes = new CSISDBIndexPages();
                        mclsDocuments = new CSISDBDocuments();
                        break;
                    default:
                        mlLastError = -1;
                        msLastError = "Invalid file version - unable to determine file structure";
                        msLastState = "Verify file version";
                        return false;
                }

                mclsIndexes.AllocateBlockSize = mlAllocateBlockSize;
                returnValue = Refresh();

                sLocState = "Closing file";
                CloseFile();

                TFile.Close();
                // The file is marked open after CloseFile, so later calls treat the container as
                // open.
                mbFileOpen = true;
            }

            return returnValue;
        }
        catch (Exception e)
        {
            mlLastError = e.HResult;
            msLastError = e.Message;
            msLastState = sLocState;
            return returnValue;
        }
    }
}
