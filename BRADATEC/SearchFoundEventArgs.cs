/*
 * Carries a matching document's ID to SearchFound handlers; a handler can set CancelSearch to stop
 * the scan.
 */
using System;

namespace BRADATEC;

public class SearchFoundEventArgs : EventArgs
{
    public SearchFoundEventArgs(long documentID, bool bCancelSearch)
    {
        DocumentID = documentID;
        CancelSearch = bCancelSearch;
    }
    // *** Public: DocumentID
    public long DocumentID { get; set; }

    /// <summary>
    /// SearchContentsFor reads this back after the handlers run and stops at the first true value.
    /// </summary>
    public bool CancelSearch { get; set; }
}
