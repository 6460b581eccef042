using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

using ADODB;

namespace TalleVo
{
    public partial class CXSet : MMain
    {

        //===============================================================================//
        // NetInfoAPI
//===============================================================================
// Function:ParentName 
// Description: This function will return the name of the parent of the node
//               NOTE: If a TopName is passed, an error will be returned
//===============================================================================

        public string ParentName(string sNodeKey)
        {
            string sLastErrRoutine = "";
            string vTemp;
            string sParentXSetID = "";
            string Name = "";

            try
            {
                mbLastErrSet = false;

                sLastErrRoutine = "Error in NodeKey. Cannot return parent name.";

                // grab the XSetID from the node key (remove the NodeID)
                sParentXSetID = ParentXSetID(sNodeKey);

                // return the parent NodeID 
                if (!string.IsNullOrEmpty(sParentXSetID))
                {
                    sParentXSetID = GetNodeID(sParentXSetID);

                    // The Start value 1 begins the search at the first record, so the result
                    // doesn't depend on where mrsNodeDef was left by an earlier call.
                    mrsNodeDef.Find("NodeID=" + sParentXSetID, 0, SearchDirectionEnum.adSearchForward, 1);

                    // get the native of the Element
                    Name = mrsNodeDef.Fields["NodeName"].Value.ToString();
                }
                return Name;
            }
            catch (System.Exception ex)
            {
                // mbLastErrSet is cleared on entry. The first failure records its source and
                // description, and outer callers that see the flag only prefix their own name to
                // the message.
                if (mbLastErrSet)
                {
                    throw new Exception("ParentName." + ex.Message + ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "ParentName";
                    vTemp = new string('\n', 2);
                    msLastErrDescription = sLastErrRoutine + vTemp + ex.Message;
                    throw new Exception(mlLastErrNumber.ToString() + msLastErrSource + msLastErrDescription);
                }

            }
        }

        //===============================================================================
        //   NetInfoAPI
        //===============================================================================
        // Function:NodeName 
        // Description: This function will return the friendly name of the Node
        //              NOTE:Add IFACE suffix to the name if interface does not exist
        //===============================================================================

        public string NodeName(string sNodeKey)
        {
            string str = "";

            try
            {
                mbLastErrSet = false;

                str = "Error in NodeKey. Cannot return NodeName name.";

                
                // Set NodeID
                string sNodeID = GetNodeID(sNodeKey);

                // find the Node name associated with the NodeID
                mrsNodeDef.Find("NodeID=" + sNodeID, 0, SearchDirectionEnum.adSearchForward, 1);
                return mrsNodeDef.Fields["NodeName"].Value.ToString();
            }
            catch (System.Exception ex)
            {

                if (mbLastErrSet)
                {
                    throw new Exception("NodeName." + ex.Message + ex.Source);
                }

                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "NodeName";
                    string vTemp = new string('\n', 2);
                    msLastErrDescription = str + vTemp + ex.Message;

                    throw new System.Exception((mlLastErrNumber.ToString() +(msLastErrSource + msLastErrDescription)));

                }
            }
        }

        //===============================================================================
        //   NetInfoAPI
        //===============================================================================
        // Function:Parent
        // Description: This function will return the Parent of the Node passed in as
        //              a parameter.
        //===============================================================================
        public ADODB.Fields Parent(string sNodeKey)
        {
            string str = "";
            string sParent;
            string sParentKey;
            ADODB.Fields rsParent = null;
            object vNodeID;

            try
            {
                mbLastErrSet = false;

                str = "Error in NodeKey. Cannot return parent.";

          
                // Set sParent equal to the Node Path (XSetID)
                sParentKey = ParentXSetID(sNodeKey);

                if (!string.IsNullOrEmpty(sParentKey))
                {

                    // Grab the NodeID from the NodeKey
                    sParent = GetNodeID(sParentKey);

                    // Convert sNodeID to a variant for Collection search
                    vNodeID = sParent;

                    // Filter
                    if (!((object)((ADODB.Recordset)mcolNode.Item(ref vNodeID)).Filter).Equals(0))
                    {
                        ((ADODB.Recordset)mcolNode.Item(ref vNodeID)).Filter = 0;
                    }

                    // find the Element ID of the Node
                    ((ADODB.Recordset)mcolNode.Item(ref vNodeID)).Find("XSetID=" + sParentKey, 0, SearchDirectionEnum.adSearchForward, 1);

                    // The Fields of the shared recordset are returned, so they reflect its current
                    // row. If Find matched nothing, the recordset sits at EOF and msLastXSetID
                    // keeps its previous value.
                    rsParent = ((ADODB.Recordset)mcolNode.Item(ref vNodeID)).Fields;
                    if (!((ADODB.Recordset)mcolNode.Item(ref vNodeID)).EOF)
                    {
                        msLastXSetID = ((ADODB.Recordset)mcolNode.Item(ref vNodeID)).Fields[0].Value.ToString();
                    }

                }
                return rsParent;
            }
            catch (System.Exception ex)
            {
                if (mbLastErrSet)
                {
                    throw new Exception("Parent." + ex.Message + ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "Parent";
                    string vTemp = new string('\n', 2);
                    msLastErrDescription = str + vTemp + ex.Message;
                    throw new Exception(mlLastErrNumber.ToString() + msLastErrSource + msLastErrDescription);
                }
            }
        }

        //===============================================================================
        //   NetInfoAPI
        //===============================================================================
        // Function:ChildName 
        // Description: This function will return an array of Childname

//===============================================================================
        public object[] ChildName(string sNodePath)
        {
            string sLastErrRoutine = "";
            object[] vArr;
            string sLinkList = "";
            string ChildNameList = "";
            int i, j;
            string vTemp;

            try
            {
                mbLastErrSet = false;

 
                // Count the number of '.' found. As long as more then one '.' is found, the
                // algorithm will continute to run. If the string count value is only 1,
                // then the value entered is an NodeKey and should be evaluated accordingly.
                vArr = sNodePath.Split('.');
                // A single token with no dot is either a numeric XSetID or a top-level NodePath.
                // Both are resolved through mrsNodeDef.
                if (vArr.GetUpperBound(0) == 0)
                {
                    if (int.TryParse(sNodePath, out i))
                    {
                        sLastErrRoutine = "Error in XSetID. XSetID is invalid. Cannot return ChildName.";

                        // Assign sNodePath to a new value
                        sNodePath = GetNodeID(sNodePath);

                        // find the NodeName
                        mrsNodeDef.Find("NodeID=" + sNodePath, 0, SearchDirectionEnum.adSearchForward, 1);

                    }
                    else
                    {
                        sLastErrRoutine = "Error in NodeName. TopSet NodeName is invalid. Cannot return ChildName.";

                        // find the NodeName
                        mrsNodeDef.Find("NodePath='" + sNodePath + "'", 0, SearchDirectionEnum.adSearchForward, 1);

                    }
                }
                else
                {
                    sLastErrRoutine = "Error in NodePath. Cannot return ChildName.";

                    // Check to make sure the first element in the array is the NodeKey
                    if (int.TryParse(vArr[0].ToString(), out i))
                    {

                        // Check to see if the second element in the array is an XSetID
                        if ((vArr[1] != null) && msRefXSetIDList.Contains(vArr[1].ToString()))
                        {
                            sNodePath = vArr[1].ToString();
                        }
                        // Check to see if the second element in the array is a LinkHolder
                        else if (NODE_HOLDER_LIST.Contains(vArr[1].ToString()))
                        {
                            // A link holder child is addressed as its plural holder path. For
                            // example, "Link" becomes "Links.Link".
                            sNodePath = vArr[1] + "s." + vArr[1];
                        }
                        else
                        {
                            sLastErrRoutine = "Error in NodeKey. NodeKey is invalid. Cannot return ChildName.";

                            // Grab the sNodePath
                            // find the NodeName
                            sNodePath = GetNodeID(vArr[0].ToString());
                            mrsNodeDef.Find("NodeID=" + sNodePath, 0, SearchDirectionEnum.adSearchForward, 1);
                            sNodePath = mrsNodeDef.Fields["NodePath"].Value + "." + vArr[1];
                        }

                    }
                    else
                    {

                        // Run loop to check above
                        j = vArr.GetUpperBound(0);
                        do
                        {

                            // If the next Node is a linkholder, change to linkholder and exit loop
                            if (NODE_HOLDER_LIST.Contains("," + vArr[j] + ","))
                            {
                                // For path "A.B.Link.C", with Link a holder, the result is
                                // "Links.Link.C".
                                sNodePath = vArr[j] + "s." + sNodePath.Substring(sNodePath.IndexOf(vArr[j].ToString(), 0));
                                break;
                            }
                            // If XSetID IDRef list contains this NodeName, exit loop and reset to
                            //                 the NodeName
                            else if (msRefXSetIDList.Contains("," + vArr[j] + ","))
                            {
                                // Padding both strings with dots makes the match whole-element
                                // only. The found index then equals the element's position in the
                                // unpadded path, so "A.B.X.C" with X referenced yields "X.C".
                                sNodePath = sNodePath.Substring(("." + sNodePath + ".").IndexOf("." + vArr[j] + ".", 0));
                                break;

                            }

                            // Decrement Iterator
                            j -= 1;
                        }
                        while (j >= 0);

                    }
 

                    // find the NodeName
                    mrsNodeDef.Find("NodePath='" + sNodePath + "'", 0, SearchDirectionEnum.adSearchForward, 1);

                }

                // Check to ensure ChildNameList is not empty
                ChildNameList = mrsNodeDef.Fields["ChildNameList"].Value.ToString() ?? "";

                // if view is TRUE then get the link list
                if (mbVirtualView)
                {
                    sLinkList = mrsNodeDef.Fields["LinkNameList"].Value.ToString() ?? "";

                }
                // Check Lists.
                if (!string.IsNullOrEmpty(ChildNameList) && !string.IsNullOrEmpty(sLinkList))
                {
                    vArr = (ChildNameList + "," + sLinkList).Split(',');

                }
                else if (!string.IsNullOrEmpty(ChildNameList))
                {
                    vArr = ChildNameList.Split(',');
                }
                else if (!string.IsNullOrEmpty(sLinkList))
                {
                    vArr = sLinkList.Split(',');
                }
                else
                {
                    vArr = new object[0];
                }

                return vArr;

            }
            catch (System.Exception ex)
            {
                if (mbLastErrSet)
                {
                    throw new Exception("ChildName." + ex.Message + ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "ChildName";
                    vTemp = new string('\n', 2);
                    msLastErrDescription = sLastErrRoutine + vTemp + ex.Message;
                    throw new Exception(mlLastErrNumber.ToString() + msLastErrSource + msLastErrDescription);
                }
            }
        }

        //===============================================================================
        //   interface
        //===============================================================================
        // Function:ChildNodeKey 
        // Description: This function will return the nodeKey of the ChildNode
        //===============================================================================

        public string ChildNodeKey(String XSetID, object ChildName)
        {
            string sLastErrRoutine = "";

            try
            {
                mbLastErrSet = false;

                // This is plain concatenation with no lookup or validation. For example, "12" and
                // "Name" give "12.Name".
                string ChildNodeKey1 = XSetID + "." + ChildName;

                return ChildNodeKey1;

            }
            catch (System.Exception ex)
            {
                if (mbLastErrSet)
                {
                    throw new Exception("ChildNodeKey." + ex.Message + ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "ChildNodeKey";
                    string vTemp = new string('\n', 2);
                    msLastErrDescription = sLastErrRoutine + vTemp + ex.Message;
                    throw new Exception(mlLastErrNumber.ToString() + msLastErrSource + msLastErrDescription);
                }

            }
        }

        //===============================================================================
        //   NetInfoAPI
        //===============================================================================
        // Function:Child 
        // Description: This function will return the Child of the given XSetID
//===============================================================================

        public ADODB.Recordset Child(string sXSetID, string sChildName, string sFilter)
        {
            string str = "";
            ADODB.Recordset rsChild;

            try
            {
                mbLastErrSet = false;

                str = "Error in Child Node. Cannot return child node. Child." + sXSetID + "." + sChildName + ", " + sFilter;

                // Determine if the object passed is a Path or Name.
                // Evaluate the returned value.
                if (string.IsNullOrEmpty(sXSetID))
                {
                    // return the Node as a recordset
                    rsChild = Node(sChildName, sFilter);
                }
                else
                {
                    // return the Node as a recordset
                    rsChild = Node(sXSetID + "." + sChildName, sFilter);
                }
                return rsChild;
            }
            catch (System.Exception ex)
            {
                if (mbLastErrSet)
                {
                    throw new Exception("Child." + ex.Message + ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "Child";
                    string vTemp = new string('\n', 2);
                    msLastErrDescription = str + vTemp + ex.Message;
                    throw new Exception(mlLastErrNumber.ToString() + msLastErrSource + msLastErrDescription);
                }
            }
        }


        //===============================================================================
        //   NetInfoAPI
        //===============================================================================
        // Function:ChildRow 
        // Description: This function will return the XSetID value of an Element's
        //              offspring.
        //
        //   Arguments:
        //
        //           vNodeKey      - can be XSetID or NodeName
        //
        //           vChildXSetID  - XSetID of a child Node
        //
        //           vChildName    - Name of the child Node.
        //
        //           vRow          - the current row pointer
        //
        //           vFilter       - an OLEDB Filter object for this Node
        //
        //===============================================================================

        public ADODB.Fields ChildRow(string sXSetID, string sChildName, long lRow, string sFilter = "")
        {
            ADODB.Recordset RS;
            ADODB.Recordset rsChildRow = new ADODB.RecordsetClass();
            string str = "";
            string sChildXSetID;
            object vNodeID;

            try
            {

                str = "Error in Child Node. Cannot return child node.ChildRow." + sXSetID + "." + sChildName + ", " + sFilter;

                // Determine if the object passed is a Path or Name.
                if (string.IsNullOrEmpty(sXSetID))
                {
                    // return Node as a recordset
                    RS = Node(sChildName, sFilter);
                }
                else
                {
                    // return Node as a recordset
                    RS = Node(sXSetID + "." + sChildName, sFilter);
                }

                // do we have a recordset
                if (RS == null)
                    return null;

                // If lRow is greater than 0 the set to the row passed otherwise
                // Verify the row pointer and set to BOF

                if (lRow > 0)
                {
                    // A row past the end clears msLastXSetID and returns null, rather than raising
                    // an ADO position error.
                    if (RS.RecordCount < lRow)
                    {

                        // Set the Last XSetID to Empty
                        msLastXSetID = "";

                        return null;
                    }
                    // Set the EditPointer.
                    RS.AbsolutePosition = (PositionEnum_Param)((int)lRow);
                }
                else if (RS.BOF)
                {
                    // Set the Last XSetID to Empty
                    msLastXSetID = "";

                    return null;
                }
                // Grab the XSetID for the ChildXSetID.

                sChildXSetID = RS.Fields[0].Value.ToString();

                // get the list of child XSetIDs for this exeNode
                vNodeID = GetNodeID(RS.Fields[0].Value.ToString());

                // Search the returned recordset
                // Store the Record for Return
                try
                {
                    ((Recordset)(object)mcolNode.Item(ref vNodeID)).Find("XSetID=" + sChildXSetID, 0, SearchDirectionEnum.adSearchForward, 1);
                    rsChildRow = (Recordset)(object)mcolNode.Item(ref vNodeID);
                }
                catch
                {
                }

                // Return the XSetID that was found.

                // Check EOF flag, just in case we didn't find a match.
                if (RS.EOF || RS.BOF)
                {
                    // Set the Last XSetID to Empty
                    msLastXSetID = "";
                }
                else
                {
                    // Return the ChildXSetID
                    msLastXSetID = sChildXSetID;
                }

                RS = null;
                return rsChildRow.Fields;
            }
            catch (System.Exception ex)
            {
                if (mbLastErrSet)
                {
                    // ChildRow doesn't clear mbLastErrSet on entry, so this branch can see a flag
                    // left from an earlier call. Only node errors are rethrown; any other error
                    // yields null.
                    if (ex.Message.Contains("Error in Node"))
                    {
                        throw new Exception("ChildRow." + ex.Message + ex.Source);
                    }

                    return null;
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "ChildRow";
                    string vTemp = new string('\n', 2);
                    msLastErrDescription = str + vTemp + ex.Message;
                    throw new Exception(mlLastErrNumber.ToString() + msLastErrSource + msLastErrDescription);
                }
            }
        }

        //===============================================================================
        //   NetInfoAPI
        //===============================================================================
        // Function:ChildField
        // Description: This function will return the XSetID value of an Element's
        //              offspring.
        //
        //   Arguments: vNodeKey     - can be XSetID or NodeName
        //              vChildXSetID - XSetID of a child Node
        //              vChildName   - Name of the child Node.
        //              vFieldName   - Name of the field we want to return
        //              vRow         - the current row pointer
        //              vFilter      - an OLEDB Filter object for this Node
        //===============================================================================

        public object ChildField(String sXSetID, String sChildName, string sFieldName, long lRow, string sFilter)
        {
            string str = "";
            try
            {

                str = "Error in Child Field. The field does not exist. Cannot return child field.";

                // Each ChildRow call repeats the node lookup and rewrites msLastXSetID. The value
                // returned comes from the third call.
                if ((ChildRow(sXSetID, sChildName, lRow, sFilter) != null) && (ChildRow(sXSetID, sChildName, lRow, sFilter).Count > 0))
                {
                    return ChildRow(sXSetID, sChildName, lRow, sFilter)[sFieldName].Value;
                }
                else
                {
                    return null;
                }


            }
            catch (System.Exception ex)
            {
                // Set the Last XSetID to Empty
                msLastXSetID = "";

                if (mbLastErrSet)
                {
                    throw new Exception("ChildField." + ex.Message + ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "ChildField";
                    String vTemp = new string('\n', 2);
                    msLastErrDescription = str + vTemp + ex.Message;
                    throw new Exception(mlLastErrNumber.ToString() + msLastErrSource + msLastErrDescription);
                }
            }
        }

        //===============================================================================
        // TopSet
        //===============================================================================
        // Function: This function will return a collection of Child Node Names for
        //           CU Architecture
        //===============================================================================
        
        public object[] TopSet()
        {
            string ChildNameList;
            object[] colChildNames = null;
            string vLastCharRoot;

            // Return all the Child Nodes
            try
            {
                // Grab the last (booleanSuffix) character of the
                if (!string.IsNullOrEmpty(msRootCUChapter))
                {
                    // The last character of msRootCUChapter is appended to the end of the chapter
                    // list before it is split. It therefore joins the final name, unless that
                    // character is itself a comma.
                    vLastCharRoot = msRootCUChapter.Substring(msRootCUChapter.Length - 1);
                }
                else
                {
                    vLastCharRoot = "";
                }
                // Process this section if the request is for the Data Model Views
                // Otherwise,
                // Process the non-view section
                if (mbVirtualView)
                {
                    ChildNameList = msRootVChapter + vLastCharRoot;

                    // Assign Collection to Array and return Array to sender.

                    colChildNames = ChildNameList.Split(',');
                }
                else
                {

                    // First build the Chapters.
                    // Next build the boundries
                    ChildNameList = msRootChapter + vLastCharRoot;

                    // Assign Collection to Array and return Array to sender.

                    colChildNames = ChildNameList.Split(',');

                }

                return colChildNames;

            }
            catch (System.Exception)
            {
                return colChildNames;
            }


        }

        //===============================================================================
        //   NetInfoAPI
        //===============================================================================
        // Function:QueryIDRef
        // Description: This function will return the XSetIDs for the given NodeName,
        //              IDXSetID, or the IDRefXSetID passed in.
        //
        //   Arguments: sNodeName - can be any IDRef NodeName
        //              sIDXSetID	 - the IDXSetID	where the IDRef	Node is	located
        //              sIDRefXSetID	- the IDRefXSetID of where the IDRef belongs
        //===============================================================================
        
        public object[] QueryIDRef(string sNodeName, string sIDXSetID, string sIDRefXSetID)
        {
            string sLastErrRoutine = "";
            long l;
            object[] arrQueryIDRef = null;
            // All IDRef queries run on the one recordset stored under msIDRefIndexKey. The filter
            // set here stays on it after the method returns.
            object sKey = msIDRefIndexKey;

            try
            {

                sLastErrRoutine = "Error in NodeName or XSetIDs. Cannot return QueryIDRef.";

                // Check for NULL values in arguments
                if (!string.IsNullOrEmpty(sIDXSetID) && !string.IsNullOrEmpty(sIDRefXSetID))
                {
                    if (string.IsNullOrEmpty(sNodeName))
                    {
                        ((ADODB.Recordset)mcolNode.Item(ref sKey)).Filter = "IDXSetID=" + sIDXSetID + " AND IDRefXSetID=" + sIDRefXSetID;
                    }
                    else
                    {
                        ((ADODB.Recordset)mcolNode.Item(ref sKey)).Filter = "IDXSetID= " + sIDXSetID + " AND IDRefXSetID= " + sIDRefXSetID + " AND IDNodeName= '" + sNodeName + "'";
                    }
                }
                else if (!string.IsNullOrEmpty(sIDXSetID))
                {
                    if (string.IsNullOrEmpty(sNodeName))
                    {
                        ((ADODB.Recordset)mcolNode.Item(ref sKey)).Filter = "IDXSetID=" + sIDXSetID;
                    }
                    else
                    {
                        ((ADODB.Recordset)mcolNode.Item(ref sKey)).Filter = "IDXSetID=" + sIDXSetID + " AND IDRefNodeName='" + sNodeName + "'";
                    }
                }
                else
                {
                    if (string.IsNullOrEmpty(sNodeName))
                    {
                        ((ADODB.Recordset)mcolNode.Item(ref sKey)).Filter = "IDRefXSetID=" + sIDRefXSetID;
                    }
                    else
                    {
                        ((ADODB.Recordset)mcolNode.Item(ref sKey)).Filter = "IDrefXSetID=" + sIDRefXSetID + " AND IDNodeName='" + sNodeName + "'";
                    }
                }

                // Only return the XSetIDs that are found and run the query against the IDRef collection
                if (((ADODB.Recordset)mcolNode.Item(ref sKey)).RecordCount == 0)
                {
                    return null;

                }
                else
                {

                    // Create a variant array the size of the return array
                    arrQueryIDRef = new object[((ADODB.Recordset)mcolNode.Item(ref sKey)).RecordCount];

                    for (l = 0; !((ADODB.Recordset)mcolNode.Item(ref sKey)).EOF; l++)
                    {
                        arrQueryIDRef[l] = ((ADODB.Recordset)mcolNode.Item(ref sKey)).Fields[0].Value;
                        ((ADODB.Recordset)mcolNode.Item(ref sKey)).MoveNext();
                    }

                    // Return Array object
                    return arrQueryIDRef;

                }
            }
            catch (System.Exception ex)
            {

                // Set the Last XSetID to Empty
                msLastXSetID = "";

                if (mbLastErrSet)
                {
                    throw new Exception("QueryIDRef." + ex.Message + ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "QueryIDRef";
                    string vTemp = new string('\n', 2);
                    msLastErrDescription = sLastErrRoutine + vTemp + ex.Message;
                    throw new Exception(mlLastErrNumber.ToString() + msLastErrSource + msLastErrDescription);
                }
            }
        }


        //===============================================================================
        //   NetInfoAPI
        //===============================================================================
        // Function:QueryNode
        // Description: This function will return an array of XSetIDs for all
        //              NodeName instances.
        //
        //   Arguments: sNodeName - name of the Element to be queried
        //===============================================================================
        public object QueryNode(string sNodeName)
        {
            string sLastErrRoutine = "";
            object[] QueryNode1 = null;   // vbObjectArray
            int l;
            object[] arrEmpty;

            try
            {
                mbLastErrSet = false;

                sLastErrRoutine = "Error in NodeName. Cannot return QueryNode.";


                // Search the recordset for all instances of this Node
                // Find all
                mrsNodeDef.Filter = "NodeName='" + sNodeName + "' AND NodeID<>null";


                // Only return the NodeIDs that are there
                if (mrsNodeDef.RecordCount == 0)
                {
                    // The shared definition is unfiltered again for later Find calls.
                    mrsNodeDef.Filter = 0;
                    // No instance returns a one-element array holding "", not null.
                    arrEmpty = "".Split('.');
                    return arrEmpty;

                }
                else
                {
                    // Create a variant array the size of the return array
                    QueryNode1 = new object[mrsNodeDef.RecordCount];

                    // Loop thru the recordset and assign the NodeIDPaths to QueryNode array
                    // need to append the index because we can have multiple references to the
                    // same NodePath for an Element Name

                    for (l = 0; !mrsNodeDef.EOF; l++)
                    {
                        QueryNode1[l] = mrsNodeDef.Fields["NodeID"].Value;
                        mrsNodeDef.MoveNext();
                    }
                    mrsNodeDef.Filter = 0;

                    // Return Array object
                    return QueryNode1;
                }
            }
            catch (System.Exception ex)
            {
                // Empty array
                arrEmpty = "".Split('|');

                if (mbLastErrSet)
                {
                    throw new Exception("QueryNode." + ex.Message + ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "QueryNode";
                    string vTemp = new string('\n', 2);
                    msLastErrDescription = sLastErrRoutine + vTemp + ex.Message;
                    throw new Exception(mlLastErrNumber.ToString() + msLastErrSource + msLastErrDescription);
                }
            }

        }


        //===============================================================================
        //   NetInfoAPI
        //===============================================================================
        // Function:Query
        // Description: This function receives a collection of Element Names and
        //              returns XSetIDPaths for all instances referenced by the
        //              parameter Element Name Path.
        //
        //   Arguments: sNodePath        - a dot delimited NodePath
        //              vfilterParameter - Array of values used to filter rows
        //===============================================================================
        
        public string[] Query(string sNodePath, string[] vFilterArray)
        {
            string str = "";

            object[] vPathArray;
            string sXSetIDPaths;
            int i, l;

            try
            {
                mbLastErrSet = false;
                // Assign sNodePath string to an array (using the "." as delimiter)
                vPathArray = sNodePath.Split('.');

                // Check the vFilterArray to ensure there is a filter for each array item
                if (vFilterArray == null)
                {

                    // this will assign the value given because ReDim Preserve Not Supported for Simple
                    // arrays,  Thus, I have to dump the array
                    Array.Resize(ref vFilterArray, vPathArray.Length);
                    for (i = 0; i < vFilterArray.Length; i++)
                    {
                        vFilterArray[i] = "";
                    }
                }
                else
                {
                    // Record the orignal dimension
                    l = vFilterArray.Length;

                    // Resize the Array
                    // this will assign the value given because ReDim Preserve Not Supported for Simple
                    // arrays,  Thus, I have to dump the array
                    Array.Resize(ref vFilterArray, vPathArray.Length);

                    // Assign the remaining values to ""
                    for (i = l; i < vFilterArray.Length; i++)
                    {
                        vFilterArray[i] = "";
                    }
                }
                // Call the Private recursive procedure with the array
                str = "Error in NodePath. Cannot return query.";

                // The top path element is looked up by name with no filter. It is cloned so that
                // filtering and moving through it during recursion leave the node's own recordset
                // untouched.
                sXSetIDPaths = QueryRecursion(vPathArray, vFilterArray, 0, (Node(vPathArray[0].ToString(), "")).Clone(LockTypeEnum.adLockUnspecified));

                // Check to ensure the string IS NOT NULL
                if (!string.IsNullOrEmpty(sXSetIDPaths.ToString()))
                {
                    // Return the XSetID String to an Array and exit the procedure!
                    return sXSetIDPaths.ToString().Substring(0, sXSetIDPaths.ToString().Length - 1).Split('|');
                }
                else
                {
                    // With no match, the result is a one-element array holding "", not an empty
                    // array.
                    return "".Split('|');
                }
            }
            catch (System.Exception ex)
            {
                string[] arrEmpty;

                arrEmpty = "".Split('|');

                // Return Error
                // Empty array
                if (mbLastErrSet)
                {
                    throw new Exception("Query." + ex.Message + ex.Source);
                }
                else
                {
                    // On a first error, Query returns the one-element empty result instead of
                    // throwing. The caller finds the cause only in msLastErrSource and
                    // msLastErrDescription.
                    mbLastErrSet = true;
                    msLastErrSource = "Query";
                    string vTemp = new string('\n', 2);
                    msLastErrDescription = str + vTemp + ex.Message;

                    return arrEmpty;
                }

            }

        }

        //===============================================================================
        //    NetInfoAPI Private
        //===============================================================================
        // Function:QueryRecursion
        // Description: This function recursively finds XSetIDs
        //
        //   Arguments: vPath              - a node to be queried
        //              vFilter               - an array of filters
        //              iLevel                   - keep track of the array iterator
        //              rsQuery               - the query recordset passed back
        //===============================================================================
        
        private string QueryRecursion(object[] vPath, object[] vFilter, int iLevel, ADODB.Recordset RS)
        {
            ADODB.Recordset RSTemp = null;
            string sLastErrRoutine = "";
            bool TempBool;
            bool UseChildBool = false;
            bool UseLinkBool = false;
            bool UseParentBool = false;
            int iTemp;
            string sQueryString = "";
            object vNodeID;
            string vTemp;

            // exit and trap the error
            try
            {

                // This logic will determine if the filter applies to the current Node,
                // otherwise set to an Empty String
                if (string.IsNullOrEmpty(vFilter[iLevel].ToString()) || vFilter[iLevel].Equals("*"))
                {
                    // A filter of "*" is treated the same as an empty one, so either means "no
                    // filter at this level" and all rows of this level are kept.
                    vFilter[iLevel] = "";
                }

                // A filter that parses as an integer is a row number, not an ADO filter. It picks
                // one row by 1-based AbsolutePosition instead of filtering. For example, "2"
                // selects the second row.
                TempBool = int.TryParse(vFilter[iLevel].ToString(), out iTemp);

                // if the vpath index is equal to iLevel, then we are at the end of the path string
                // and need to return the XSetID row at Index or EditRow point.
                if (vPath.GetUpperBound(0).Equals(iLevel))
                {
                    // check if the filter is a rowcount
                    if (TempBool)
                    {
                        // if this is a package reference, use the LOB Defined above. Otherwise, use the
                        // ParentXSetID  to filter
                        if (PACKAGE_LIST.ToUpper().Contains("," + vPath[iLevel].ToString().ToUpper() + ",") && !string.IsNullOrEmpty(msLOBFilter))
                        {
                            RS.Filter = "PKGRefXSetID=" + msLOBFilterID;
                        }

                        // If the requested row lies past RecordCount, nothing is appended for this
                        // branch. The path then simply yields no XSetID here, without any error.
                        if (RS.RecordCount >= Convert.ToInt32(vFilter[iLevel]))
                        {
                            RS.AbsolutePosition = (PositionEnum_Param)Convert.ToInt32(vFilter[iLevel]);

                            // Assign the current XSetID to the string
                            sQueryString = RS.Fields[0].Value + "|";
                        }

                    }
                    else
                    {

                        // Check to see if the vPath(iLevel) is "Locations"
                        if (vPath[iLevel].ToString().ToLower().Equals("locations"))
                        {
                            // Create a temporary filter so we can see if the location exists in the RS
                            RSTemp = RS;

                            // Find the Node we are looking for.
                            mrsNodeDef.Find("NodePath='Location'", 0, SearchDirectionEnum.adSearchForward, 1);

                            // Grab the instances from the collection.
                            vNodeID = mrsNodeDef.Fields["NodeID"].Value.ToString();


                            RS = (ADODB.Recordset)mcolNode.Item(ref vNodeID);

                            // Filter
                            RS.Filter = 0;

                            // Set Flag
                            UseParentBool = true;
                        }

                        // if vFilter(iLevel) is not empty, then it has the filter for the recordset
                        // and will not exist in the child recordset, therefore
                        // we need to create another recordset (recursively)
                        if (!string.IsNullOrEmpty(vFilter[iLevel].ToString().ToString()))
                        {
                            sLastErrRoutine = "Error in Filter. Filter must be a valid ADO filter4.";
                            RS.Filter = vFilter[iLevel].ToString();
                        }

                        // Check to see if the value is a package (Data_Access, File_Handling, Comm_Access, Logging, Env_Var_Config )
                        UseChildBool = PACKAGE_LIST.ToUpper().Contains("," + vPath[iLevel].ToString().ToUpper() + ",") && !string.IsNullOrEmpty(msLOBFilter);

                        // Every appended XSetID ends with "|". Query strips the final separator
                        // before splitting.
                        while (!RS.EOF)
                        {
                            if (UseParentBool)
                            {
                                RSTemp.Find("ChildXSetID=" + RS.Fields[0].Value.ToString(), 0, SearchDirectionEnum.adSearchForward, 1);

                                // Check to see if we found something
                                if (!RSTemp.EOF)
                                {
                                    // return XSetIDPaths
                                    sQueryString = sQueryString + RS.Fields[0].Value.ToString() + "|";
                                }
                            }
                            else if (UseChildBool)
                            {
                                // if the two are equal, return
                                if (RS.Fields["PKGRefXSetID"].Value.Equals(msLOBFilterID))
                                {
                                    // return XSetIDPaths
                                    sQueryString = sQueryString + RS.Fields[0].Value.ToString() + "|";
                                }
                            }
                            else
                            {

                                // return XSetIDPaths
                                sQueryString = sQueryString + RS.Fields[0].Value.ToString() + "|";
                            }
                            RS.MoveNext();
                        }
                    }
                }
                else
                {
                    // Check to see if vPath is a number
                    if (TempBool)
                    {
                        // This code handles the creation of Index and Variable Nodes
                        // check if this is a package reference, use the LOB Defined above. Otherwise, use the
                        // ParentXSetID  to filter
                        if (vPath[iLevel] != null && vPath[iLevel].ToString().ToLower().Equals("location"))
                        {
                            RS.Filter = "ParentXSetID=" + msLOBFilterID;
                        }
                        else if (PACKAGE_LIST.ToUpper().Contains("," + vPath[iLevel].ToString().ToUpper() + ",") && !string.IsNullOrEmpty(msLOBFilter))
                        {
                            RS.Filter = "PKGRefXSetID=" + msLOBFilterID;
                        }

                        if (RS.RecordCount >= Convert.ToInt32(vFilter[iLevel]))
                        {
                            RS.AbsolutePosition = (PositionEnum_Param)Convert.ToInt32(vFilter[iLevel]);

                            // Incrememnt the iLevel Nodepath iterator
                            iLevel += 1;

                            sLastErrRoutine = "Error in NodePath. Cannot return Query.";

                            // check if the child is a NODE_HOLDER, in which case we need to create a child recordset
                            if (NODE_HOLDER_LIST.ToUpper().Contains("," + vPath[iLevel].ToString().ToUpper() + ","))
                            {
                                RSTemp = Child(RS.Fields[0].Value.ToString(), vPath[iLevel].ToString(), "");

                                // Go recursively
                                sQueryString = sQueryString + QueryRecursion(vPath, vFilter, iLevel, RSTemp);
                            }
                            else
                            {
                                // otherwise proceed with processing
                                sQueryString = sQueryString + QueryRecursion(vPath, vFilter, iLevel, (ADODB.Recordset)RS.Fields[vPath[iLevel]].Value);
                            }
                        }
                    }
                    else
                    {

                        // Check to see if the vPath(iLevel) is "Locations"
                        if (vPath[iLevel].ToString().ToLower().Equals("locations"))
                        {
                            // Find the Node we are looking for.
                            mrsNodeDef.Find("NodePath='Location'", 0, SearchDirectionEnum.adSearchForward, 1);

                            // Grab the instances from the collection.
                            RS = Node("Location", "");
                        }

                        // if vFilter(iLevel) is not empty, then it has the filter for the recordset
                        // and will not exist in the child recordset, therefore
                        // we need to create another recordset (recursively)
                        if (!string.IsNullOrEmpty(vFilter[iLevel].ToString().ToString()))
                        {
                            sLastErrRoutine = "Error in Filter. Filter must be a valid ADO filter4.";
                            RS.Filter = vFilter[iLevel];
                        }
                        // Check to see if the value is a package (Data_Access, File_Handling, Comm_Access,
                        // Logging, Env_Var_Config ) or an IDREF list (i.e ,Data_Element.Shared.Meta...,etc.)
                        UseChildBool = PACKAGE_LIST.ToUpper().Contains("," + vPath[iLevel].ToString().ToUpper() + ",") && !string.IsNullOrEmpty(msLOBFilter);

                        // Incrememnt the iLevel Nodepath iterator
                        iLevel += 1;

                        sLastErrRoutine = "Error in NodePath. Cannot return Query.";

                        while (!RS.EOF)
                        {

                            if (UseChildBool)
                            {
                                if (RS.Fields["PKGRefXSetID"].Value.ToString().Equals(msLOBFilterID))
                                {
                                    UseLinkBool = true;
                                }
                                else
                                {
                                    UseLinkBool = false;
                                }
                            }
                            else
                            {
                                UseLinkBool = true;
                            }
                            // Rows of a package level that don't match the LOB filter are skipped
                            // entirely, so no descent is made beneath them.
                            if (UseLinkBool)
                            {

                                // Check to see if the path is an IDREF List
                                if (IDREF_LIST.ToUpper().Contains("." + vPath[iLevel].ToString().ToUpper() + ","))
                                {
                                    RSTemp = (Child(RS.Fields[0].Value.ToString(), vPath[iLevel].ToString(), "")).Clone(LockTypeEnum.adLockUnspecified);

                                    // Go recursively based on vPath and return
                                    sQueryString = sQueryString + QueryRecursion(vPath, vFilter, iLevel, RSTemp);
                                }
                                else if (NODE_HOLDER_LIST.ToUpper().Contains("," + vPath[iLevel].ToString().ToUpper() + ","))
                                {
                                    // create recordset of children
                                    RSTemp = (Child(RS.Fields[0].Value.ToString(), vPath[iLevel].ToString(), "")).Clone(LockTypeEnum.adLockUnspecified);

                                    // Go recursively based on vPath and return
                                    sQueryString = sQueryString + QueryRecursion(vPath, vFilter, iLevel, RSTemp);
                                }
                                else if (msRefXSetIDList.ToUpper().Contains("," + vPath[iLevel].ToString() + ","))
                                {
                                    // create a child recordset with the XSetID, this will be the connection
                                    // argument upon entry into this recurse
                                    RSTemp = Child(RS.Fields[0].Value.ToString(), vPath[iLevel].ToString().ToUpper(), "");
                                    vTemp = vFilter[iLevel].ToString();

                                    // check to see if there is a vFilter value
                                    if (!string.IsNullOrEmpty(vFilter[iLevel].ToString()))
                                    {

                                        TempBool = int.TryParse(vFilter[iLevel].ToString(), out iTemp);
                                        if (!TempBool)
                                        {
                                            // The child recordset already carries its own filter.
                                            // The user's filter is ANDed onto it in parentheses so
                                            // that both restrict the rows. A numeric filter is
                                            // left as is, because it is a row number rather than a
                                            // filter expression.
                                            vFilter[iLevel] = "(" + RSTemp.Filter.ToString() + ") AND " + vFilter[iLevel].ToString();
                                        }
                                    }
                                    else
                                    {
                                        vFilter[iLevel] = "(" + RSTemp.Filter.ToString() + ")";
                                    }
                                    // vFilter is shared by all recursion branches, so the
                                    // caller's filter is put back after this row. The next row
                                    // combines its own child filter with it, not with this one.
                                    sQueryString = sQueryString + QueryRecursion(vPath, vFilter, iLevel, RSTemp.Clone(LockTypeEnum.adLockUnspecified));
                                    vFilter[iLevel] = vTemp;

                                }
                                else
                                {

                                    // Go recursively based on vPath and return
                                    sQueryString = sQueryString + QueryRecursion(vPath, vFilter, iLevel, (ADODB.Recordset)RS.Fields[vPath[iLevel]].Value);

                                }
                            }
                            RS.MoveNext();
                        }
                    }
                }
                // Free Resources
                RSTemp = null;

                // if we made it here nothing blew up, so just return sQueryString
                return sQueryString;
            }
            catch (System.Exception ex)
            {
                // Errors are never rethrown from the recursion. The XSetIDs gathered so far are
                // returned, and only the first error's source and description are recorded.
                if (mbLastErrSet)
                {
                    return sQueryString;
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "QueryRecursion";
                    vTemp = new string('\n', 2);
                    msLastErrDescription = sLastErrRoutine + vTemp + ex.Message;
                    return sQueryString;
                }
            }
        }

        //===============================================================================
        //   NetInfoAPI
        //===============================================================================
        // Function:CreateXlink
        // Description: This function will return an ADODB Recordset containing all
        //              nodes referenced by the comma delimited Path.
        //
        //   Arguments: vRelations    - The XSet path from which to create the xlink
        //              vFieldDef     - Override the field definitions for the xlink
        //              vReshapeName -
        //              vReadOnly     - Create an editable recordset
        //              vPrimaryKey   - The set of fields that will uniquely identify the
        //                              "row" of the resulting Recordset
        //              vParentXMark  - ParentXSetID of the Topset
        //              vRootXMark    -
        //              vFilter       -
        //              vMultiRoot    - Indicates if this xlink applies to multiple
        //                              roots in the XSet instance
        //===============================================================================
        public CXLink CreateXlink(string sRelations)
        {
            // Every optional argument is passed as an empty string.
            return CreateXlink(sRelations, "", "", "", "", "", "", "", "");
        }

        //===============================================================================
        // Function:CreateXlink
        // Description: This function will return an ADODB Recordset containing all
        //              nodes referenced by the comma delimited Path.
        //
        //   Arguments: vRelations - The XSet path from which to create the xlink
        //              vFieldDef  - Override the field definitions for the xlink
        //              vReadOnly  - Create an editable recordset
        //              vMultiRoot - Indicates if this xlink applies to multiple
        //                           roots in the XSet instance
        //===============================================================================

        public CXLink CreateXlink(string sRelations, object vFieldDefinition, object vReshapeName, object vReadOnly, object vParentXMark, object vRootXMark, object vFilter, object vMultiRoot)
        {
            return CreateXlink(sRelations, vFieldDefinition, vReshapeName, vReadOnly, vParentXMark, vRootXMark, vFilter, vMultiRoot, "");
        }





    }
}
