namespace BRADATEC;

using System;
using System.Data.SqlClient;
using System.IO;

/// <summary>
/// One document with its metadata and contents; contents count as loaded only after Document is
/// set.
/// </summary>
public class CSISDBDocument
{
    #region "Internal Private Variables"
    private CSISDBDocuments? mclsSource;  // *** Source reference to this object
    private long mlDocumentPosition;  // *** TFile position
    private byte[] mbaDocument = null;  // *** Document contents
    private string? msDescription;  // *** User defined description
    private DateTime mdtCreated;  // *** When this document was created
    private string? msAddedBy;  // *** Who created this document
    private string? msFileName;  // *** Name of the document file
    private int mlSize;  // *** Size of the document in bytes
    private string? msBusinessID;  // *** User defined business document ID
    private byte mbtyDocumentType;  // *** User defined document type
    private long mlDocumentID;  // *** Unique document ID
    private bool mbDataLoaded;  // *** Data has not been loaded from then the TFile file
    private long mlLastError;  // *** Last error occurred
    private string? msLastError;  // *** Last error decription
    private string? msLastState;  // *** Last state error occurred.
    #endregion

    #region "Public Properties"

    // *** Public: AddedBy
    public string? AddedBy
    {
        get
        {
            return msAddedBy;
        }
        set
        {
            msAddedBy = value;
        }
    }

    // *** Public: Description
    public string? Description
    {
        get
        {
            return msDescription;
        }
        set
        {
            msDescription = value;
        }
    }

    // *** Public: DescriptionLength
    public int DescriptionLength
    {
        get
        {
            // Throws when no description has been set.
            return msDescription.Length;
        }
    }

    // *** Public: DocumentID
    public long DocumentID
    {
        get
        {
            return mlDocumentID;
        }
        set
        {
            mlDocumentID = value;
        }
    }

    // *** Public: DocumentType
    public byte DocumentType
    {
        get
        {
            return mbtyDocumentType;
        }
        set
        {
            mbtyDocumentType = value;
        }
    }

    // *** Public: LastError
    public long LastError
    {
        get
        {
            return mlLastError;
        }
    }

    // *** Public: LastErrorDesc
    public string? LastErrorDesc
    {
        get
        {
            return msLastError;
        }
    }

    // *** Public: LastErrorState
    public string? LastErrorState
    {
        get
        {
            return msLastState;
        }
    }

    // *** Public: DocumentPosition
    public long DocumentPosition
    {
        get
        {
            return mlDocumentPosition;
        }
        set
        {
            mlDocumentPosition = value;
        }
    }

    // *** Public: Source
    public CSISDBDocuments? Source
    {
        get
        {
            return mclsSource;
        }
        set
        {
            mclsSource = value;
        }
    }

    // *** Public: BusinessID
    public string? BusinessID
    {
        get
        {
            return msBusinessID;
        }
        set
        {
            msBusinessID = value;
        }
    }

    // *** Public: Created
    public DateTime Created
    {
        get
        {
            return mdtCreated;
        }
        set
        {
            mdtCreated = value;
        }
    }
    #endregion

    /// <summary>
    /// Public: Export file to a physical location.  If no filename is supplied then the original filename that was imported is used.
    /// </summary>
    public bool ExportFile(string sPath, string sFilename)
    {
        try
        {
            // Export needs contents present, set through the Document property.
            if (mbDataLoaded)
            {
                // Adds a trailing backslash so path and file name join; an empty sPath makes
                // Substring throw.
                if (sPath.Substring(sPath.Length - 1, 1) != @"\")
                {
                    sPath += @"\";
                }

                // An empty file name falls back to the stored document name.
                if (sFilename.Length == 0)
                {
                    sFilename = msFileName;
                }

                // An existing target is deleted first, so export always replaces it.
                if (System.IO.File.Exists(sPath + sFilename))
                {
                    System.IO.File.Delete(sPath + sFilename);
                }

                using var dataOut = new System.IO.FileStream(sPath + sFilename, System.IO.FileMode.Create);
                using var bwOut = new BinaryWriter(dataOut);
                bwOut.Write(mbaDocument);
                dataOut.Close();
                return true;
            }
            else
            {
                mlLastError = -1;
                msLastError = "Data has not been loaded from the TFile file";
                msLastState = "Exposrting data to external file.";
                return false;
            }
        }
        catch (Exception e)
        {
            mlLastError = e.HResult;
            msLastError = e.Message;
            msLastState = "Exporting data to external file";
            return false;
        }
    }

    /// <summary>
    /// Public: Imports a physical file into this document object
    /// </summary>
    public bool ImportFile(string sFileSpec)
    {
        // Goes through the Document setter, so the document counts as loaded and Size follows.
        try
        {
            bool returnValue;
            using (var dataOut = new System.IO.FileStream(sFileSpec, System.IO.FileMode.Open, System.IO.FileAccess.Read))
            {
                using (var bwIn = new BinaryReader(dataOut))
                {
                    // Reads the whole file into memory; files over int.MaxValue bytes do not fit
                    // the cast.
                    Document = bwIn.ReadBytes((int)dataOut.Length);
                }

                dataOut.Close();
            }

            returnValue = true;
            return returnValue;
        }
        catch (Exception e)
        {
            mlLastError = e.HResult;
            msLastError = e.Message;
            msLastState = "Exporting data to external file";
            return false;
        }
    }

    /// <summary>
    /// Public: Returns the size of the document
    /// </summary>
    public int Size
    {
        get
        {
            return mlSize;
        }
        set
        {
            mlSize = value;
        }
    }

    /// <summary>
    /// Public: Returns the document name.
    /// </summary>
    public string? DocumentName
    {
        get
        {
            return msFileName;
        }
        set
        {
            msFileName = value;
        }
    }

    /// <summary>
    /// Public: Retrieves the contents of the document.
    /// </summary>
    public byte[] Document
    {
        get
        {
            return mbaDocument;
        }
        set
        {
            mbaDocument = value;
            mbDataLoaded = true;
            // Size follows the array length, e.g. a 10-byte array gives upper bound 9 and size 10;
            // a null value throws here.
            mlSize = mbaDocument.GetUpperBound(0) + 1;
        }
    }
}
