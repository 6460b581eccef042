using System;
using ADODB;
using VBA;
using TalleVo;

namespace TalleVo
{
	/// <summary>
	/// Loads the node definition once, then builds, reads, writes and compares XSets against it.
	/// Most methods need Initialize to have succeeded first, because they search mrsNodeDef.
	/// </summary>
	public class CXDB : TalleVo.MMain
	{		
		/// <summary>
		/// NodeID of the node whose path is IdRef, found during Initialize. It is passed into every
		/// XSet this class builds from a stream.
		/// </summary>
		private string msIDRefNodeID;
		/// <summary>
		/// NodeID of the CompanyUnique node. The company unique converters look up their source and
		/// target recordset in the node collection under this key.
		/// </summary>
		private string msCUNodeID;
		private string msTemplatePath;
		/// <summary>
		/// Comma-terminated list of NodeIDs whose NodePath matches a chapter name in msVChapters.
		/// StreamToXSet appends it to every XSet's company unique ID list.
		/// </summary>
		private string msVIDs;
		/// <summary>
		/// Comma-terminated list of chapter names, taken from definition rows with a null NodeID
		/// where NodeName equals NodePath.
		/// </summary>
		private string msVChapters;
		ADODB.Recordset mrsNodeDef;
		/// <summary>
		/// Field names and values shared by every AddNew call in the compare helpers. Each Build or
		/// Create helper replaces both arrays, so a helper must be called just before the loop that
		/// fills its recordset.
		/// </summary>
		System.Object[] mvFieldName;
		System.Object[] mvFieldVal;		

		/// <summary>
		/// Generic Null-value
		/// </summary>
		private object pobjMissing = System.Reflection.Missing.Value;

		
		/// <summary>
		/// Generic constructor
		/// </summary>
		public CXDB()
		{
			// Turn logging off
			geLogging = enumLog.elogNone;
		}

		/// <summary>
		/// Initialize XDatabase as a *.xst file
		/// </summary>
		/// <param name="vNodeDef">Wether a file path or type ADODB.Recordset</param>
		/// <returns>Returns true or false depending on weathers intialization has succeeded or not.</returns>
		public bool Initialize(System.Object vNodeDef)
		{
			// Any failure while loading or scanning the definition returns false instead of
			// throwing, so callers must check the result before using this instance.
			try
			{
				// Allocate memory
				mrsNodeDef = new ADODB.Recordset();
				
				// A string is taken as the folder that holds NodeDef.xst and the .xsr templates,
				// and it is kept as msTemplatePath for CreateXSet.
				if (vNodeDef is string)
				{				
					// vNodeDef is string, or is naming a file.
					// Fire off when a calling programme passes the NodeDef file path.
					// The Template path is assumed to be in a close working directory.
					
					if ((vNodeDef.ToString().Substring(vNodeDef.ToString().Length - 1, 1) != "\\"))
						{ msTemplatePath = vNodeDef + "\\"; }
					else
						{ msTemplatePath  = vNodeDef.ToString(); }

					// Load the file into a Recordset
					mrsNodeDef.Open(msTemplatePath + "NodeDef.xst", Type.Missing, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, -1);
					
				}
				else if (vNodeDef is ADODB.Recordset) 
				{
					// vNodeDef is ADODB.Recordset.
					// Fire off when called from another application that has already
					// loaded the XDatabase.
					mrsNodeDef = (Recordset)vNodeDef; 
				}
				else
					// This should never fire, since we check for variants.
					mrsNodeDef.Open(vNodeDef, Type.Missing, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, -1);

				// Optimize NodeDef recordset
				mrsNodeDef.Fields[0].Properties["Optimize"].Value = true;
				
				// Locate the IdRef Nodes NodeID
				mrsNodeDef.Find("NodePath='IdRef'", 0, SearchDirectionEnum.adSearchForward, BookmarkEnum.adBookmarkFirst);
				
				// Find leaves the cursor at EOF when there is no IdRef row, and in that case
				// msIDRefNodeID stays null.
				if (mrsNodeDef.Fields["NodeID"].Value != null)
				{ msIDRefNodeID = mrsNodeDef.Fields["NodeID"].Value.ToString(); }

				// Rewind so that the next Find does not start from the row or EOF position the
				// previous search left behind.
				mrsNodeDef.MoveFirst();
				
				// Locate the CompanyUnique Node's NodeID
				mrsNodeDef.Find("NodePath='CompanyUnique'", 0, SearchDirectionEnum.adSearchForward, BookmarkEnum.adBookmarkFirst);
				
				if (mrsNodeDef.Fields["NodeID"].Value != null)
				{ msCUNodeID = mrsNodeDef.Fields["NodeID"].Value.ToString(); }

				// Later Filter and Find calls assume a rewound cursor.
				mrsNodeDef.MoveFirst();
				
				// Build Chapter ID list
				mrsNodeDef.Filter = "NodeID=null";

				// With the null-NodeID filter on, this loop sees only chapter header rows.
				while (!mrsNodeDef.EOF)
				{
					// Only rows whose name and path are identical are treated as top-level
					// chapters.
					if (mrsNodeDef.Fields["NodeName"].Value != null && mrsNodeDef.Fields["NodePath"].Value != null)
						if (mrsNodeDef.Fields["NodeName"].Value.ToString() == mrsNodeDef.Fields["NodePath"].Value.ToString())
							msVChapters += mrsNodeDef.Fields["NodePath"].Value.ToString() + ",";
					
					mrsNodeDef.MoveNext();
				}

				// Switch to rows that carry a NodeID so that the Find below can return the ID for
				// each chapter path.
				mrsNodeDef.Filter = "NodeID<>null";
				mrsNodeDef.MoveFirst();

				// Tihs loop builds a list of Virtual ID Nodes
				// to support older SetNet platforms and applications
				foreach (string path in msVChapters.Split(','))
				{
					// The split leaves one empty trailing entry because of the final comma. That
					// entry matches no NodePath, so it adds nothing.
					mrsNodeDef.Find("NodePath='" + path + "'", 0, SearchDirectionEnum.adSearchForward, BookmarkEnum.adBookmarkFirst);
					// add the ID to the list of virtual IDs only if we're not at EOF
					if (mrsNodeDef.EOF == false)
						msVIDs += mrsNodeDef.Fields["NodeID"].Value.ToString() + ",";
					// move back to the first node
					mrsNodeDef.MoveFirst();
				}

				// Clear the filter so that later Find calls by NodeID search the whole definition.
				mrsNodeDef.Filter=0;

				return true;
			}
			catch (Exception e)
			{
				return false;
			}			
		}


		
		/// <summary>
		/// Creates an empty XSet
		/// </summary>
		/// <param name="sLOB">The line of business template to be loaded</param>
		/// <returns>sSet, a CXSet instance of the newly created XSet</returns>
		public CXSet CreateXSet(string sLOB)
		{
			// Reads the blank template for the line of business from msTemplatePath; for example
			// "AUTOP" reads AUTOP.xsr.
			ADODB.Stream strmData;

			try
			{
				// allocate our stream object
				strmData = new Stream();
				// open our stream in binary mode
				strmData.Type = StreamTypeEnum.adTypeBinary;
				// The stream must be binary and open before LoadFromFile, because an XSet is a
				// binary layout and not text.
				strmData.Open(Type.Missing, ADODB.ConnectModeEnum.adModeUnknown, StreamOpenOptionsEnum.adOpenStreamUnspecified, "", "");
				// load a blank XSR file
				strmData.LoadFromFile(this.msTemplatePath + sLOB + ".xsr");
				// convert the XSR to an XSet.
				CXSet clsXSet = StreamToXSet(strmData, null);
				// free up the memory
				strmData = null;

				// The template is parsed exactly like a saved XSet, with no company unique stream.
				return clsXSet;
			}
			catch (Exception e)
			{
				strmData = null;
				// Returns null on any failure, including a missing template file.
				return null;
			}
		}

		/// <summary>
		/// Open and XSet
		/// </summary>
		/// <param name="sFileName">Fully qualified XSet path</param>
		/// <param name="sCompanyUniqueFileName">Fully qualified Company Unique path</param>
		/// <returns>sSet, a CXSet instance of the opened XSet</returns>
		public CXSet OpenXSet(string sFileName, string sCompanyUniqueFileName)
		{
			
			// Both streams are binary. The company unique stream is read only when a file name is
			// given.
			ADODB.Stream strmData;
			ADODB.Stream strmCU;

			try
			{
                //Create the streams for the xset file and the companyunique file if it exists.
                strmData = new Stream();
                strmData.Type = StreamTypeEnum.adTypeBinary;
                strmData.Open(Type.Missing, ConnectModeEnum.adModeUnknown, StreamOpenOptionsEnum.adOpenStreamUnspecified, null, null);
                strmData.LoadFromFile(sFileName);

                CXSet clsXSet;
                // If there is a company unique definition, open that, else give this a null
                if (sCompanyUniqueFileName != "")
                {
                    strmCU = new Stream();
                    strmCU.Type = StreamTypeEnum.adTypeBinary;
                    strmCU.Open(Type.Missing, ConnectModeEnum.adModeUnknown, StreamOpenOptionsEnum.adOpenStreamUnspecified, null, null);
                    strmCU.LoadFromFile(sCompanyUniqueFileName);
                    clsXSet = StreamToXSet(strmData, strmCU);
                }
                else
                {
                    // Without a company unique stream, StreamToXSet leaves the company unique
                    // recordset unopened.
                    clsXSet = StreamToXSet(strmData);
                }

                strmData = null;
                strmCU = null;
                return clsXSet;
			}
			catch (Exception e)
			{
				strmData = null;
				// Returns null on any failure, including a missing or unreadable file.
				return null;
			}
		}


		/// <summary>
		/// Save XSet
		/// </summary>
		/// <param name="oXSet">The XSet to save</param>
		/// <param name="sFileName">Fully qualified Filename</param>
		/// <returns>Boolean on wether the save was successfull or not</returns>
		public bool SaveXSet(CXSet oXSet, string sFileName)
		{
			// Serialises through XSetToStream, so the file layout is the 60-byte header followed
			// by chapters and the index.
			ADODB.Stream strmData;

			try
			{
				// Generate our XSet stream from the .Net object
				strmData = this.XSetToStream(oXSet);

				// Just to make sure, we delete it first, 
				// since ADODB.Stream will not overwrite
				if (System.IO.File.Exists(sFileName))
					System.IO.File.Delete(sFileName);

				// Save it to the specified path
				strmData.SaveToFile(sFileName, SaveOptionsEnum.adSaveCreateNotExist);
				strmData = null;

				// A false result covers conversion, delete and write failures alike.
				return true;
			}
			catch (Exception e)
			{
				strmData = null;
				return false;
			}
		}

		/// <summary>
		/// Save XSet (Wrapped version for VBA)
		/// </summary>
		/// <param name="oXSet">The XSet to save</param>
		/// <param name="sFileName">Fully qualified Filename</param>
		/// <returns>Boolean on wether the save was successfull or not</returns>
		/// <remarks>This version takes the XSet as type "Object" so as not
		/// to confuse VBA with the .Net type CXSet</remarks>
		public bool SaveXSetW(object oXSet, string sFileName)
		{
			// Same save path as SaveXSet. The parameter is typed object so that VBA callers can
			// pass the XSet through COM late binding.
			ADODB.Stream strmData;
			
			try
			{
				// Decast from object type into CXSet so to not confuse VBA
				// as to what we really want.
				CXSet mclsXSet = (CXSet)oXSet;
				
				// Generate our XSet stream from the .Net object
				strmData = this.XSetToStream(mclsXSet);

				// Just to make sure, we delete it first, 
				// since ADODB.Stream will not overwrite
				if (System.IO.File.Exists(sFileName))
					System.IO.File.Delete(sFileName);

				// Save it to the specified path
				strmData.SaveToFile(sFileName, SaveOptionsEnum.adSaveCreateNotExist);
				strmData = null;
				
				return true;
			}
			catch(Exception e)
			{
				strmData = null;
				return false;
			}
		}



		/// <summary>
		/// Creates an Array List object of Recordsets for the purpose of
		/// passing the document's data to the stream generator
		/// </summary>
		/// <returns>VBA.CollectionClass, blank array list containing empty recordsets.</returns>
		/// <remarks>This function will come handy when integrating into VBA applications
		/// that need to create an XSet object from document input.</remarks>
		public  VBA.Collection CreateVBACollection()
		{
			// The collection comes from the SISXVBA helper, so it is a real VBA Collection that
			// can be handed back to VBA code.
			VBA.Collection oColl;
			
			SISXVBA.Main clsMain = new SISXVBA.Main();
			oColl = clsMain.CreateVBACollection();

			return oColl;
		}


		/// <summary>
		/// Creates an XSet stream object based upon data passed in
		/// through an Array List object
		/// </summary>
		/// <param name="colRSNode">An Array List object of Recordsets</param>
		/// <param name="sLOB">Line of Business name</param>
		/// <param name="sLOBType">Line of Business instance type</param>
		/// <param name="btVersion">Version of the XSet format</param>
		/// <param name="rsNodeHeader">This is a blank recordset containing the node schema
		/// of the xstet</param>
		/// <returns>ADODB.Stream initialized with the generated XSet</returns>
		/// <remarks>This function will come handy when integrating into VBA applications
		/// that need to create an XSet object from document input.</remarks>
		public ADODB.Stream CreatePolicyXSET(VBA.Collection colRSNode, string sLOB, string sLOBType, byte btVersion, ADODB.Recordset rsNodeHeader)
		{
			// Returns null when building or serialising the XSet fails.
			CXSet clsXSet;
			ADODB.Stream strmXSet;

			try
			{
				// Create an array of nodes to pass to the Initialize (dynamic constructor) method
				clsXSet = this.CreatePolicyXSetAsXSet(colRSNode, sLOB, sLOBType, btVersion, rsNodeHeader);
            
				// convert it to an XSet
				strmXSet = this.XSetToStream(clsXSet);

				// Return it
				return strmXSet;

			}
			catch (Exception e)
			{
				strmXSet = null;
				clsXSet = null;
				return strmXSet;
			}
		}

		/// <summary>
		/// Creates a full XSet, given a collection and XSet parameters
		/// </summary>
		/// <param name="colRSNode">The List of nodes to be added to the XSet.</param>
		/// <param name="sLOB">The text representation of the LOB.</param>
		/// <param name="sLOBType">The text representation of the LOB Type.</param>
		/// <param name="btVersion">The XSet Format version.</param>
		/// <param name="rsNodeHeader">Recordset that will be filled out as we go, and will hold indexing info for the StringTable piece</param>
		/// <returns>A CXSET containing the XSET.</returns>
		public CXSet CreatePolicyXSetAsXSet(VBA.Collection colRSNode, string sLOB, string sLOBType, byte btVersion, ADODB.Recordset rsNodeHeader)
		{
			// Builds an XSet from recordsets that a macro has filled in. Item 1 of colRSNode must
			// be the header row, and items 2 onward are the chapter recordsets.
			VBA.Collection oReshape = null;
			VBA.Collection colCUID = null;
			VBA.Collection colCUChapter = null;

			try
			{
				SISXVBA.Main clsMain = new SISXVBA.Main();
				ADODB.Recordset rsXSetHeader = new ADODB.Recordset();
				oReshape = clsMain.CreateVBACollection();
				colCUID = clsMain.CreateVBACollection();
				colCUChapter = clsMain.CreateVBACollection();
				CXSet oXSet = new CXSet();
				// Get the original RS 
				Recordset rsOriginal = (Recordset)colRSNode.Item(1);
				Recordset rsTmp;
				// Add all reshaped recordsets to reshape list
				// skip the first node from the list, we already got it.
				for (int index=2; index <= colRSNode.Count(); index++)
				{
					rsTmp = (Recordset)colRSNode.Item(index);
					// Each chapter recordset must carry a "Reshape Name" property equal to a
					// NodePath in the definition. Its NodeID becomes the collection key and a row
					// in rsNodeHeader.
					mrsNodeDef.Find("NodePath='" + rsTmp.Properties["Reshape Name"].Value + "'", 0, SearchDirectionEnum.adSearchForward, BookmarkEnum.adBookmarkFirst);
					oReshape.Add(rsTmp, mrsNodeDef.Fields["NodeID"].Value.ToString(),System.Reflection.Missing.Value, System.Reflection.Missing.Value);
					// rsNodeHeader must already be open with NodeID and NodeName fields. It
					// becomes the chapter index in the same order as colRSNode.
					rsNodeHeader.AddNew();
					rsNodeHeader.Fields["NodeID"].Value = mrsNodeDef.Fields["NodeID"].Value.ToString();
					rsNodeHeader.Fields["NodeName"].Value = mrsNodeDef.Fields["NodeName"].Value.ToString();
					rsNodeHeader.Update();
				}
				
				// Get the header info from the rsOriginal
				long LastXSetID = Convert.ToInt32(rsOriginal.Fields["LastXSETID"].Value);
				long DatabaseKey = Convert.ToInt32(rsOriginal.Fields["DatabaseKey"].Value);
				byte XSetVersion = Convert.ToByte(rsOriginal.Fields["XSETVersion"].Value);


                // The company unique arguments are left empty, so an XSet built here has no
                // company unique definition.
                oXSet.Initialize( oReshape, mrsNodeDef.Clone(), rsNodeHeader.Clone(), rsXSetHeader,
                    rsOriginal.Fields["SourceType"].Value.ToString().Trim(),
                    DateTime.Now, 
                    rsOriginal.Fields["ControllingStateCd"].Value.ToString().Trim(),
                    rsOriginal.Fields["LOB"].Value.ToString().Trim(),
                    rsOriginal.Fields["LOBType"].Value.ToString().Trim(),
                    rsOriginal.Fields["CompanyId"].Value.ToString().Trim(),
                    rsOriginal.Fields["NAICCode"].Value.ToString().Trim(),
                    LastXSetID,
                    DateTime.Now, 
                    rsOriginal.Fields["TransStatus"].Value.ToString().Trim(),
                    DatabaseKey,
                    XSetVersion, 
                    "", "", "", "", "", "", "", false, colCUID, colCUChapter);
				
				return oXSet;
			}
			catch (Exception e)
			{
				// Returns null on any failure, including a missing field in the header row or an
				// unknown reshape name.
				return null;
			}
		}

		/// <summary>
		/// Create an XSet from a byte array read in from a file or wherever
		/// </summary>
		/// <param name="bytaXSet">The byte array representing the XSet</param>
		/// <returns>CXSet containing the XSet.</returns>
		public CXSet BytesToXSet(byte[] bytaXSet)
		{
			// Wraps the bytes in a binary stream and parses them with no company unique
			// definition.
			CXSet clsXSet;
			
			// Create a source stream
            ADODB.Stream srsStream = new Stream();
            srsStream.Type = StreamTypeEnum.adTypeBinary;
            srsStream.Open(Type.Missing, ADODB.ConnectModeEnum.adModeUnknown, StreamOpenOptionsEnum.adOpenStreamUnspecified, String.Empty, String.Empty);
            srsStream.Write(bytaXSet);
            // Rewind after Write, because the parser reads from the current position.
            srsStream.Position = 0;

            //Create an XSet from the source stream
            clsXSet = StreamToXSet(srsStream);

            return clsXSet;
		}
		
		/// <summary>
		/// Same as BytesToXSet, but the second array is loaded as the company unique definition
		/// recordset.
		/// </summary>
		public CXSet BytesToXSetWithUniques(byte[] bytaXSet, byte[] bytaCompanyUnique)
		{
			CXSet clsXSet;
			// Create a source stream
			ADODB.Stream srsStream = new Stream();
            srsStream.Type = StreamTypeEnum.adTypeBinary;
            srsStream.Open(Type.Missing, ADODB.ConnectModeEnum.adModeUnknown, StreamOpenOptionsEnum.adOpenStreamUnspecified, String.Empty, String.Empty);
            srsStream.Write(bytaXSet);
            srsStream.Position = 0;
			

            // create a uniquedefinition source stream
            ADODB.Stream srsuniqueStream = new Stream();
            srsuniqueStream.Type = StreamTypeEnum.adTypeBinary;
            srsuniqueStream.Open(Type.Missing, ADODB.ConnectModeEnum.adModeUnknown, StreamOpenOptionsEnum.adOpenStreamUnspecified, String.Empty, String.Empty);
            srsuniqueStream.Write(bytaCompanyUnique);
            // Both streams are rewound so that the header and the recordset open from their first
            // byte.
            srsuniqueStream.Position = 0;

            //Create an XSet from the source stream
            clsXSet = StreamToXSet(srsStream, srsuniqueStream);

            return clsXSet;
		}


		/// <summary>
		/// Parses a Stream representing an XSet. A new XSet is created from the
		/// parsed XSet, and returned.
		/// </summary>
		/// <param name="strmXSet">Stream containing the XSet data.</param>
		/// <returns>clsXSet. Handle to the created XSet.</returns>
		public CXSet StreamToXSet(ADODB.Stream strmXSet)
		{
			// Same as passing a null company unique stream.
			return StreamToXSet(strmXSet, null);
		}

		/// <summary>
		/// Parses the binary XSet layout. The fixed 60-byte header is followed by each chapter
		/// saved as an ADTG recordset, and then an index recordset. The header field at byte 10
		/// holds the offset of that index.
		/// </summary>
		public CXSet StreamToXSet(ADODB.Stream strmXSet, ADODB.Stream strmCompanyUnique)
		{
			VBA.Collection colRS;
			CXSet clsXSet;
            CXSet returnXSet = null;
			ADODB.Recordset rsXSetIndex    = null;
			ADODB.Recordset rsTmpData      = null; 
			ADODB.Stream    strmTmp        = null; 
			ADODB.Recordset rsUnique       = null;
			VBA.Collection  colCUIDs       = null;
			VBA.Collection  colCUChapter   = null;
			object          ChapterName;
			string          ChapterList    = "";
			string          sCUChapterList = "";
			string          IDList         = "";
			string          sCUList        = "";
			string          recNodeID      = "";
			string          sSourceType;
			long            nIndexStart;
			DateTime        dDateTimeStamp;
			// Placeholder value; the real date is read from the header below.
			DateTime        dXMLFileDate=DateTime.Now;
			string          sControllingStateCd;
			string          sLOB1;
			string          sLOBType1;
			string          sCompanyId;
			long            nNAICCode;
			string          sTransactionStatus;
			long            nDatabaseKey;
			byte            btSetFormat;
			bool            blnIntelligentUnique=false;
			string          sPolUID ="";
			

			try
			{
				SISXVBA.Main clsMain = new SISXVBA.Main();
				clsXSet = new CXSet();
				colRS = clsMain.CreateVBACollection();
				colCUIDs = clsMain.CreateVBACollection(); 
				colCUChapter = clsMain.CreateVBACollection();
				rsXSetIndex = new ADODB.Recordset();
				rsTmpData = new ADODB.Recordset();
				strmTmp = new Stream();
				strmTmp.Type = StreamTypeEnum.adTypeBinary;
				// Scratch stream reused for the index and for each chapter, so that each can be
				// opened as its own recordset.
				strmTmp.Open(pobjMissing, ADODB.ConnectModeEnum.adModeUnknown, StreamOpenOptionsEnum.adOpenStreamUnspecified, "", "");
				
				// Go back to the beginning, to check if this is a valid XSet
				strmXSet.Position = 0;
				sSourceType      = ByteArrayToString((byte[]) strmXSet.Read(1));
				dXMLFileDate				  = GetDateTimeFromStream(strmXSet);
				sControllingStateCd           = ByteArrayToString((byte[]) strmXSet.Read(3)).Trim();
				// This field is the byte offset where the index recordset starts.
				nIndexStart                   = ByteArrayToNum((byte[]) strmXSet.Read(4), 0, 4);
				sLOB1                         = ByteArrayToString((byte[]) strmXSet.Read(6)).Trim();
				sLOBType1                     = ByteArrayToString((byte[]) strmXSet.Read(1)).Trim();
				sCompanyId                    = ByteArrayToString((byte[]) strmXSet.Read(4)).Trim();
				sPolUID						  = ByteArrayToString((byte[]) strmXSet.Read(5)).Trim();			  
				// Skips the 10 reserved bytes at offsets 30 to 39 so that the NAIC code is read
				// from offset 40.
				strmXSet.Position = strmXSet.Position + 10; // Skip blank
				nNAICCode                     = ByteArrayToNum((byte[]) strmXSet.Read(4), 0, 4);
				dDateTimeStamp                = GetDateTimeFromStream(strmXSet);
				sTransactionStatus            = ByteArrayToString((byte[]) strmXSet.Read(1)).Trim();
				nDatabaseKey                  = ByteArrayToNum((byte[]) strmXSet.Read(4), 0, 4);
				btSetFormat                   = (byte) ByteArrayToNum((byte[]) strmXSet.Read(1), 0, 1);
				
				// Copy the StringTable portion of the XSet into a temporary memsream
				strmTmp.Position = 0;
				// SetEOS at position 0 empties the scratch stream, so no earlier content stays
				// behind the new data.
				strmTmp.SetEOS();
				strmXSet.Position = (int) nIndexStart;
				// The index runs from its offset to the end of the stream. For example, a stream
				// of 5000 bytes with offset 4200 gives 800 bytes.
				byte[] btaData  = (byte[]) strmXSet.Read(((int) (strmXSet.Size - nIndexStart)));
				strmTmp.Write(btaData);
				strmTmp.Position = 0;

				// Read Xset Index [SetNetNI]
				rsXSetIndex = new Recordset();
				// Index rows list each chapter's NodeID, NodeName, NodeStart and NodeSize in
				// stored order.
				rsXSetIndex.Open(strmTmp, pobjMissing, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockUnspecified, -1);
				
				// Traverse XSet index, building an XSet to return
				while(rsXSetIndex.EOF == false)
				{
					ChapterName = rsXSetIndex.Fields["NodeName"].Value;

					if (rsXSetIndex.Fields["NodeID"].Value != null)
					{ recNodeID = rsXSetIndex.Fields["NodeID"].Value.ToString(); }

					// Locate node schema for next chapter
					mrsNodeDef.Find("NodeID=" + recNodeID, 0, SearchDirectionEnum.adSearchForward, BookmarkEnum.adBookmarkFirst);

					// Build List of node names
					ChapterList = ChapterList + ChapterName + ",";
					IDList = IDList + recNodeID + ",";

					// Build Company Unique Lists
					if (mrsNodeDef.Fields["VirtHide"].Value != null)
					{
						// Chapters not marked VirtHide = "1" become part of the company unique ID
						// and chapter lists.
						if (mrsNodeDef.Fields["VirtHide"].Value.ToString() != "1")
						{
							sCUChapterList = sCUChapterList + ChapterName + ",";
							sCUList        = sCUList + recNodeID + ",";
						}
					}
						
					
					// Prepare a substream with just this chapter in it
					strmTmp.Position = 0;
					strmTmp.SetEOS();

					// NodeStart and NodeSize are absolute positions in the whole stream, counting
					// the 60-byte header.
					strmXSet.Position = (int) rsXSetIndex.Fields["NodeStart"].Value;
					byte[] b = (byte[]) strmXSet.Read((int) rsXSetIndex.Fields["NodeSize"].Value);
					strmTmp.Write(b);
					
					// Prepare a recordset containing data for this chapter
					strmTmp.Position = 0;
					rsTmpData = new Recordset();
					rsTmpData.Open(strmTmp, pobjMissing, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockUnspecified, -1);
					int j = rsTmpData.RecordCount;
						
					// Build an XSet Node off of this index, call Recursion
					CreateNodeIndexRecursion(colRS, rsTmpData.Clone(), recNodeID);
				
					// Close out the open stream
					rsTmpData.Close();
				
					// Move to next Chapter
					rsXSetIndex.MoveNext();
				}
				
				// append the virtual IDs and chapters to our CU ID and Name list.
				sCUList += msVIDs;
				sCUChapterList += msVChapters;

				// Clip the trailing comma off of the IDList and ChapterList
				IDList = IDList.Substring(0, IDList.Length - 1);
				ChapterList = ChapterList.Substring(0, ChapterList.Length - 1);

				// and if the sCUList is not null, clip the trailing comma off of sCUList and sCUChapterList
				if (sCUList != "")
				{
					sCUList = sCUList.Substring(0, sCUList.Length - 1);
				}
				sCUChapterList = sCUChapterList.Substring(0, sCUChapterList.Length - 1);

				strmTmp.Close();
				
				// Build the Company Unique (if passed in), or the Intelligent CU definition
                rsUnique = new Recordset();
				// Without a company unique stream, rsUnique stays closed. XSetToStream checks its
				// State later to decide whether to rebuild company unique records.
				if (strmCompanyUnique != null)
				{
                    rsUnique.Open(strmCompanyUnique, null, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, 0);

					// Source types A and X, which convert raw company unique records into typed
					// group recordsets, keep this flag set. N also keeps it set but converts
					// nothing. Any other type clears it.
					blnIntelligentUnique = true;
					
					CreateCURecordset(colRS, rsUnique, ref colCUChapter, ref colCUIDs, ref sCUList, ref sCUChapterList);

					if (sSourceType.Equals("A"))
					{
						// Build CU node from XSet data and recordset
						CUToNodeAL3(colRS, rsUnique, colCUIDs);
					}
					else if (sSourceType.Equals("X"))
					{
						// Build CU node from XSet data and recordset
						CUToNodeXML(colRS, rsUnique, colCUIDs);
					}
					else if (sSourceType.Equals("N"))
					{
						// Do nothing, since the XSet is created from the XSR file
					}
					else
					{
						blnIntelligentUnique = false;
					}
				}

				// Put the XSet together.
				if (clsXSet.Initialize(colRS, mrsNodeDef.Clone(), rsXSetIndex.Clone(), rsUnique, sSourceType, dXMLFileDate, sControllingStateCd, sLOB1, sLOBType1, sCompanyId, sPolUID, nNAICCode, dDateTimeStamp, sTransactionStatus, nDatabaseKey, btSetFormat, IDList, ChapterList, sCUList, sCUChapterList, "", "", msIDRefNodeID, blnIntelligentUnique, colCUChapter, colCUIDs))
				{
					returnXSet = clsXSet;
					rsXSetIndex = null;
					rsTmpData = null;
					strmTmp = null;
					rsUnique = null;
				}

				colRS = null;
				clsXSet = null;
				
				return returnXSet;
			}
			catch(Exception e)
			{
				colRS = null;
				clsXSet = null;
				rsXSetIndex = null;
				rsTmpData = null;
				strmTmp = null;
				rsUnique = null;
				// clsXSet was cleared just before, so the failure path always returns null.
				returnXSet = clsXSet;
				return returnXSet;
			}
		}
		
		
		/// <summary>
		/// Each 3-byte value is read as a number. The date packs MMDDYYYY, so 1152010 gives month
		/// 1, day 15, year 2010. The time packs HHMMSS, so 235959 gives 23:59:59. Values that do
		/// not form a valid date make the DateTime constructor throw.
		/// </summary>
		private DateTime GetDateTimeFromStream(ADODB.Stream clsStream)
		{
			long unpack=ByteArrayToNum((byte[]) clsStream.Read(3), 0, 3);
			long year;
			long month=unpack/1000000;
			long day=(unpack/10000)%100;
			year=unpack%10000;
			unpack=ByteArrayToNum((byte[]) clsStream.Read(3), 0, 3);
			int hour=(int)(unpack/10000);
			int minute=(int)((unpack/100)%100);
			int second=(int)(unpack%100);
			int appyear=(int) year;
			int appmonth=(int)month;
			int appday=(int)day;
			
			DateTime retval=new DateTime(appyear,appmonth,appday,hour,minute,second);
			return retval;
		}
				

		/// <summary>
		/// Creates the Estimator CompanyUnique Recordset
		/// </summary>
		/// <param name="clsXSet">XSet Preferences.</param>
		/// <param name="rsCUDef">CompanyUnique Definition.</param>
		/// <returns>Boolean on wether initialization was successful or not.</returns>
		public bool CreateCompanyUnique(CXSet clsXSet, ADODB.Recordset rsCUDef)
		{

			VBA.Collection colNode = null;
			VBA.Collection colCUID = null;
			VBA.Collection colCUChapter = null;
			string sIDList = "";
			string sChapterList = "";
			bool blnUnique = false;

			try
			{
				// Check if we already have a CompanyUnique definition.
				blnUnique = clsXSet.GetCU(ref colNode, blnUnique);		
				
				// If we don't have a definition ...
				if (blnUnique == false)
				{
					// Initialize (dynamic constructor) CompanyUnique recordsets
					blnUnique = true;
					CreateCURecordset(colNode, rsCUDef, ref colCUChapter, ref colCUID, ref sIDList, ref sChapterList);

					// If no CompanyUnique definition is passed in, call apropriate function
					// to build CompanyUnique logic from Node structure
					switch (clsXSet.SourceType)
					{
						// New XSets (source type N) get empty group recordsets and are stored with
						// the flag set to false.
						case "N":
							blnUnique = false;
							break;
						case "A":
							CUToNodeAL3(colNode, rsCUDef, colCUID);
							break;
						case "X":
							CUToNodeXML(colNode, rsCUDef, colCUID);
							break;
						default:
							blnUnique = false;
							break;
					}

					// Put the company unique back in the XSet
					return clsXSet.PutCU(colNode, blnUnique, rsCUDef, colCUChapter, colCUID, sIDList, sChapterList);
				}
				else
				{	
					// This exception is caught below and thrown again wrapped in a generic
					// message, so callers see one exception type for every failure.
					throw new System.Exception("Cannot assign Company Unique Definition more than once.");
				}

			}
			catch(Exception er)
			{
				throw new System.Exception("Error has occured:" + er);
			}
		}

		
		/// <summary>
		/// Creates an XSet byte array.
		/// </summary>
		/// <param name="clsXSet">XSet class that will be converted into an array of bytes.</param>
		/// <returns>XSet in the form of an array of bytes.</returns>
		public byte[] XSetToBytes(CXSet clsXSet)
		{
			// Get the stream
			ADODB.Stream strmXSet = XSetToStream(clsXSet);
			// Set the position to the beginning of the stream
			strmXSet.Position = 0;
			// Read it in as a bytearray
			byte[] zBytes  = (byte[]) strmXSet.Read(-1);

			// Return out
			return zBytes;
		}

		/// <summary>
		/// Create an XSet from a byte array read in from a file or wherever
		/// </summary>
		/// <param name="clsXSet">XSet class that will be converted into a ADODB.Stream class.</param>
		/// <returns>ADODB.Stream object containing the XSet data.</returns>
		public ADODB.Stream XSetToStream(CXSet clsXSet)
		{
			// Writes the XSet in the layout StreamToXSet reads. A 60-byte placeholder header goes
			// first so that chapter offsets can be counted; the real header is written over it at
			// the end.
			SISXVBA.Main clsMain = new SISXVBA.Main();
			VBA.Collection colRS = clsMain.CreateVBACollection();
			
			ADODB.Recordset rsXSetIndex = new ADODB.Recordset();
			ADODB.Recordset rsCompanyUnique = new ADODB.Recordset();
			ADODB.Stream strmXSet = new ADODB.Stream();
            ADODB.Stream strmOut = new Stream();

			byte[] btaData   = null;
			long   indexSize;

			byte[][] bytsDtm;
			object ChildName;
			object ChildID;
			string sCUIDs = "";
			string sCUChapters = "";
			DateTime dXMLFileDate;
			string sControllingStateCd = "";
			string sLOB = "";
			string sLOBType = "";
			string sCompanyId = "";
			long nNAICCode = 0;
			string sTransactionStatus = "";
			long nDatabaseKey = 0;
			DateTime dDateTimeStamp = new DateTime();
			string sPolicyKey = "";
			byte nSetFormat = 0;
			string sSourceType = "";
			
			try
			{
				// Pass a collection object to the XSet, which it will convert
				// into a VBA Collection Class instance, containing recordsets
				// and return them to us here, as sub-recordsets to save recordsets
				// to.
				clsXSet.Terminate(ref colRS, ref rsXSetIndex, ref rsCompanyUnique, ref sCUIDs, ref sCUChapters, ref sSourceType, ref sControllingStateCd, ref sLOB, ref sLOBType, ref sCompanyId, ref sPolicyKey, ref nNAICCode, ref dDateTimeStamp, ref sTransactionStatus, ref nDatabaseKey, ref nSetFormat);

				// Build recordsets, given a document, if a CU Definition has been passed.
				if (rsCompanyUnique.State > 0)
				{
					if (sSourceType.Equals("A"))
					{
						// Build CU node from Accord 3 or 2 document
						NodeToCUAL3(colRS, rsCompanyUnique, sCUIDs, sCUChapters);
					}
					else if (sSourceType.Equals("X"))
					{
						// Build CU node from XML document
						NodeToCUXML(colRS, sCUIDs, sCUChapters);
					}
					else if (sSourceType.Equals("N"))
					{
						// Do nothing, if sourcetype = new, then no values are present.
					}
				}
				
				// Allocate memory
				strmXSet = new ADODB.Stream();
				strmXSet.Type = StreamTypeEnum.adTypeBinary;
				strmXSet.Open(pobjMissing,	ADODB.ConnectModeEnum.adModeUnknown, 
					StreamOpenOptionsEnum.adOpenStreamUnspecified, string.Empty,
					string.Empty);	
			
                strmOut = new Stream();
                strmOut.Type = StreamTypeEnum.adTypeBinary;
                strmOut.Open(pobjMissing,ADODB.ConnectModeEnum.adModeUnknown, 
                    StreamOpenOptionsEnum.adOpenStreamUnspecified, string.Empty,
                    string.Empty);	
				
				// Set array size to 60 bytes
				Array.Resize(ref btaData, 60);
			
				// Write dummy header to stream, so we can generate index starting points.
                strmOut.Write(btaData);

				// Set postion to beginning, erase all of the previous contents
				strmXSet.Position = 0;
				strmXSet.SetEOS();

				// Set the size of the index
				indexSize = 60;

				// Loop through Nodes, saving them all to the stream
				rsXSetIndex.MoveFirst();
				// Chapters are written in index order, and each index row records where its
				// chapter landed.
				while(rsXSetIndex.EOF == false)
				{	
					ChildID  = rsXSetIndex.Fields["NodeID"].Value;       
					ChildName = rsXSetIndex.Fields["NodeName"].Value;       

					// Confirm that all recordsets are unfiltered.
					((ADODB.Recordset) colRS.Item(ref ChildID)).Filter = 0;
					// Clear stream, Write Recordset to destination stream and clear destination resultset (set EOS)
					strmXSet.Position = 0;
					strmXSet.SetEOS();
					((ADODB.Recordset) colRS.Item(ref ChildID)).Save(strmXSet, PersistFormatEnum.adPersistADTG);
					
					// Move stream to start, load it into temp
					strmXSet.Position = 0;
					byte[] temp = (byte[]) strmXSet.Read(strmXSet.Size);
                    strmOut.Write(temp);

					// Update indexes
					rsXSetIndex.Fields["NodeStart"].Value = indexSize;
					rsXSetIndex.Fields["NodeSize"].Value = strmXSet.Size;
					indexSize = indexSize + strmXSet.Size;
					
					// Discard contents of destination stream (EOS)
					strmXSet.Position = 0;
					strmXSet.SetEOS();
					
					// Next chapter
					rsXSetIndex.MoveNext();
				}

				// Save the index to the startingpoint of StringTable
				dXMLFileDate = DateTime.Now;

				// Save the indexing the same way.
				rsXSetIndex.Save(strmXSet, PersistFormatEnum.adPersistADTG);
				// Move stream to start, load it into temp
				strmXSet.Position = 0;
				btaData = (byte[]) strmXSet.Read(strmXSet.Size);
                strmOut.Write(btaData);

				// It's the final home stretch, loose the XSet stream
				strmXSet = null;

				// Build a blank xset stream, since we can't just write a string.
				strmOut.Position = 0;
				// Width-1 field for the source type.
				btaData = this.StringToByteArr(String.Format("{0,1}", sSourceType).ToUpper());
				strmOut.Write(btaData);
				bytsDtm = DateToByte(dXMLFileDate);
				btaData = bytsDtm[0];
				strmOut.Write(btaData);
				btaData = bytsDtm[1];
				strmOut.Write(btaData);
				// State code is padded and then cut to exactly 3 characters; for example "ny"
				// becomes "NY ".
				btaData = this.StringToByteArr(String.Format("{0,-4}", sControllingStateCd + " ").ToUpper().Substring(0, 3));
				strmOut.Write(btaData);
				// Header offset 10 holds the start of the index.
				btaData = (byte[]) this.NumToByteArray(indexSize, 4);
				strmOut.Write(btaData);
				// LOB is padded to 6 characters. A longer LOB would push every later field out of
				// place.
				btaData = this.StringToByteArr(String.Format("{0,-6}", sLOB).ToUpper());
				strmOut.Write(btaData);
				btaData = this.StringToByteArr(String.Format("{0,1}", sLOBType));
				strmOut.Write(btaData);
				// Company ID is cut to exactly 4 characters.
				btaData = this.StringToByteArr(String.Format("{0,-4}", sCompanyId + " ").ToUpper().Substring(0, 4));
				strmOut.Write(btaData);
				// Policy key is cut to exactly 5 characters, which fills bytes 25 to 29.
				btaData = this.StringToByteArr(String.Format("{0,-6}", sPolicyKey + " ").ToUpper().Substring(0, 5));
				strmOut.Write(btaData);
				// Leaves the 10 reserved bytes at offsets 30 to 39 as the zeros from the
				// placeholder.
				strmOut.Position = strmOut.Position + 10;
				btaData = (byte[]) this.NumToByteArray(nNAICCode, 4);
				strmOut.Write(btaData);
				bytsDtm = DateToByte(dDateTimeStamp);
				btaData = bytsDtm[0];
				strmOut.Write(btaData);
				btaData = bytsDtm[1];
				strmOut.Write(btaData);
				// Transaction status is cut to 1 character.
				btaData = this.StringToByteArr(String.Format("{0,2}", sTransactionStatus + " ").ToUpper().Substring(0, 1));
				strmOut.Write(btaData);
				btaData = (byte[]) this.NumToByteArray(nDatabaseKey, 4);
				strmOut.Write(btaData);
				btaData = (byte[]) this.NumToByteArray(nSetFormat, 1);
				strmOut.Write(btaData);
				// The last 4 header bytes, at offsets 56 to 59, hold the total stream size.
				btaData = (byte[]) this.NumToByteArray(strmOut.Size, 4);
				strmOut.Write(btaData);

				return strmOut;
			}
			catch(Exception e)
			{
				// On failure the stream may be empty or only partly written; no exception reaches
				// the caller.
				return strmOut;
			}
		}


		/// <summary>
		/// Updates Company Unique Recordset. 
		/// </summary>
		/// <param name="clsXSet">XSet Preferences.</param>
		public void UpdateCUNode(CXSet clsXSet)
		{
			// Build recordsets, given a document, if a CU Definition has been passed.
			if (clsXSet.CUDef.State > 0)
			{
				// Rebuilds the raw company unique records from the typed group recordsets, using
				// the same rules as XSetToStream, without serialising.
				switch (clsXSet.SourceType)
				{
					case "A":
						NodeToCUAL3(clsXSet.ColNodes, clsXSet.CUDef,
							clsXSet.CUIDs, clsXSet.CUChapters);
						break;
					case "X":
						NodeToCUXML(clsXSet.ColNodes, clsXSet.CUIDs, clsXSet.CUChapters);
						break;
					case "N":
						// Do nothing, if sourcetype = new, then no values are present
						break;
				}
			}
		}

		/// <summary>
		/// Adds rsData to colNode under sNodeID. It then walks the child chapters named in the node
		/// definition, and each child is keyed by its own NodeID.
		/// </summary>
		private bool CreateNodeIndexRecursion(VBA.Collection colNode, ADODB.Recordset rsData, string sNodeID)
		{
			bool blnEOFFlag = false;
			
			try
			{
				// Locate the node definition
				mrsNodeDef.Find("NodeID=" + sNodeID, 0, SearchDirectionEnum.adSearchForward, BookmarkEnum.adBookmarkFirst);

	            colNode.Add(rsData
	                , sNodeID
	                , Type.Missing, Type.Missing);
				// Examine whether this recordset has a Children
				string[] tmp1 = (Convert.ToString(mrsNodeDef.Fields ["ChildIDList"].Value)).Split(',');
				// An empty ChildIDList splits to a single empty string, which means the node has
				// no children.
				if (tmp1.Length > 0 && string.IsNullOrEmpty(tmp1[0]) == false)
				{
					// If so, process the child(ren)
					string[] tmp2 = Convert.ToString(mrsNodeDef.Fields["ChildNameList"].Value).Split(',');
					// With blank recordsets, there will be no data rows
					// to support child nodes, we're creating one, just so the
					// parent doesn't leave blank handed.
					if (rsData.BOF == true)
					{
						rsData.AddNew(Type.Missing, Type.Missing);
						rsData.Update(Type.Missing, Type.Missing);
						blnEOFFlag = true;
					}


					for (int i = 0; i < tmp1.Length; i++)
					{
						try
						{
							rsData.MoveFirst();
							ADODB.Recordset tmpcr;
							// ChildNameList and ChildIDList must be in the same order, because the
							// name at i gives the chapter field for the ID at i.
							tmpcr = (ADODB.Recordset) rsData.Fields[tmp2[i]].Value;
							rsData.MovePrevious();
							// A child that fails is skipped by the empty catch, so one bad child
							// does not stop its siblings.
							CreateNodeIndexRecursion(colNode, tmpcr.Clone(), tmp1[i]);
						}
						catch(Exception g)
						{
						}
					}

					// Removes the temporary row so that the stored recordset stays empty as it was
					// loaded.
					if (blnEOFFlag == true)
					{
						rsData.MoveFirst();
						rsData.Delete();
						rsData.MoveFirst();
					}
				}

				return true;
			}
			catch(Exception e)
			{
				if (blnEOFFlag == true)
				{
					rsData.MoveFirst();
					rsData.Delete();
				}
				return false;
			}
		}
		

		/// <summary>
		/// Dynamic Constructor to Create Recordsets to hold Company Unique Proccessed Data
		/// </summary>
		/// <param name="colNode">Array list of recordsets to hold Accord details.</param>
		/// <param name="rsCUDef">Company Unique Definition Recordset.</param>
		/// <param name="colCUID">Array Lisrt of Company unique Ids.</param>
		/// <param name="colCUName">Array list of Company Unique Names.</param>
		/// <param name="sIDs">List of Ids.</param>
		/// <param name="sChapters">List of Chapters.</param>
		/// <returns>Whether Company Unique is created or not</returns>
		private bool CreateCURecordset(VBA.Collection colNode, ADODB.Recordset rsCUDef, ref VBA.Collection colCUID, ref VBA.Collection colCUName, ref string sIDs, ref string sChapters)
		{

			ADODB.Recordset rs = new ADODB.Recordset();
			string sGroupID = "";
		
			// Initialize (dynamic constructor) CompanyUnique recordsets
			colCUID = new VBA.Collection();
			colCUName = new VBA.Collection();


			try
			{
				// This snippet of code initializes the recordset that will hold the CompanyUnique settings
				string sGroupPrefix = "9001";
				// Sorting by GroupID keeps each group's fields together, so a change of GroupID
				// marks the start of a new group.
				rsCUDef.Sort = "GroupID";
				while(rsCUDef.EOF == false)
				{
					// Detect a change in GroupID.  If the Groupid changes,
					// Create a new root xml node for Estimator.
					if ((string) rsCUDef.Fields["GroupID"].Value != sGroupID)
					{
						// The recordset for the previous group is opened and stored only once its
						// whole field list has been appended.
						if (!string.IsNullOrEmpty(sGroupID))
						{
							// Call Recordset creator function
							rs.Open(null, null, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, 0);

							// Add recordset for next group
							colNode.Add(rs, sGroupPrefix, pobjMissing, pobjMissing);
							sGroupPrefix = (Convert.ToInt32(sGroupPrefix) + 1).ToString();
						}

						rs = new Recordset();
						rs.Fields.Append("XSetID", DataTypeEnum.adInteger, 0, FieldAttributeEnum.adFldIsNullable, null);
						rs.Fields.Append("refXSetID", DataTypeEnum.adInteger, 0, FieldAttributeEnum.adFldIsNullable, null);
						rs.Fields.Append("vrefXSetID", DataTypeEnum.adInteger, 0, FieldAttributeEnum.adFldIsNullable, null);
						rs.Fields.Append("PKGRefXSetID", DataTypeEnum.adInteger, 0, FieldAttributeEnum.adFldIsNullable, null);
						rs.Fields.Append("XCOL5", DataTypeEnum.adInteger, 1, FieldAttributeEnum.adFldIsNullable, null);

						sGroupID = (string) rsCUDef.Fields["GroupID"].Value;
						sIDs = sIDs + "," + sGroupPrefix;
						sChapters = sChapters + "," + sGroupID;

						// colCUName maps group key to GroupID, and colCUID maps GroupID to group
						// key. The converters look groups up by GroupID through the second map.
						colCUName.Add(sGroupPrefix, sGroupID, pobjMissing, pobjMissing);
						colCUID.Add(sGroupID, sGroupPrefix, pobjMissing, pobjMissing);
					}

					// Add colums by the specified data types
					switch (Convert.ToInt32(rsCUDef.Fields["FieldType"].Value))
					{
						case 1 :
							rs.Fields.Append((string) rsCUDef.Fields["FieldName"].Value, DataTypeEnum.adDecimal, 0, FieldAttributeEnum.adFldIsNullable, null);
							break;
						case 3 :
							rs.Fields.Append((string) rsCUDef.Fields["FieldName"].Value, DataTypeEnum.adDecimal, 0, FieldAttributeEnum.adFldIsNullable, null);
							break;
						case 2 :
							rs.Fields.Append((string) rsCUDef.Fields["FieldName"].Value, DataTypeEnum.adDate, 0, FieldAttributeEnum.adFldIsNullable, null);
							break;
						case 4 :
							rs.Fields.Append((string) rsCUDef.Fields["FieldName"].Value, DataTypeEnum.adVarChar, Convert.ToInt32(rsCUDef.Fields["FieldLength"].Value), FieldAttributeEnum.adFldIsNullable, null);
							break;
						case 5 :
							rs.Fields.Append((string) rsCUDef.Fields["FieldName"].Value, DataTypeEnum.adSmallInt, 0, FieldAttributeEnum.adFldIsNullable, null);
							break;
					}

					// Move to next field
					rsCUDef.MoveNext();
				}


				// The last group is never closed inside the loop, so it is opened and stored here.
				rs.Open(null,pobjMissing, CursorTypeEnum.adOpenForwardOnly, 0, 0);

				// Add final recordset after all defintions are read.
				colNode.Add(rs, sGroupPrefix, pobjMissing, pobjMissing);

				sIDs = sIDs + ",";
				sChapters = sChapters + ",";

				rs = null;

				return true;
			}
			catch (Exception e)
			{
				rs = null;
				return false;
			}
		}


		/// <summary>
		/// Processes acord data given a company unique definition
		/// </summary>
		/// <param name="colNode">Recordsets containing Acord Node.</param>
		/// <param name="rsCUDef">Recordset containing company unique definition</param>
		/// <param name="colCUName">Company Unique List.</param>
		/// <returns>Boolean weather process was successful or not.</returns>
		private bool CUToNodeAL3(VBA.Collection colNode, ADODB.Recordset rsCUDef, VBA.Collection colCUName)
		{
			ADODB.Recordset rsCU;
			ADODB.Recordset rsCUGroup;
			string strGroup;
			string strGID;
			string strNGID;
			string strPID;
			string strXSetID;

			// Loop thru each acord record
			try
			{
				object tofind = msCUNodeID;
				rsCU = (ADODB.Recordset) colNode.Item(ref tofind);
			
				// With no company unique records there is nothing to split, and the method reports
				// success.
				if(rsCU.RecordCount > 0)
				{
					rsCU.MoveFirst();
					while(rsCU.EOF == false)
					{
						try
						{
							strGroup = rsCU.Fields["RawData"].Value.ToString();
							strGID = rsCU.Fields["GroupName"].Value.ToString();
							object grpKey = strGID;
							// New ID = group key + the last 5 characters (the sequence) of the XSetID.
							// For example, "123456789" gives "56789".
							strNGID = colCUName.Item(ref grpKey).ToString() + rsCU.Fields["XSetID"].Value.ToString().Substring(rsCU.Fields["XSetID"].Value.ToString().Length - 5, 5);
							strPID = rsCU.Fields["refXSetID"].Value.ToString();
							strXSetID = rsCU.Fields["XSetID"].Value.ToString();
							string PKGRefXSETID = rsCU.Fields["PKGRefXSETID"].Value.ToString();
							// Limits the definition to this group's fields. The inner loop then
							// walks exactly those fields.
							rsCUDef.Filter = "GroupID='" + strGID + "'";
							
							// Initialize a new data unit
							object obj = colCUName.Item(ref grpKey);
							rsCUGroup = ((ADODB.Recordset) colNode.Item(ref obj));
							rsCUGroup.AddNew(null, null);
							rsCUGroup.Fields[0].Value = strNGID;
							rsCUGroup.Fields[1].Value = strPID;
							rsCUGroup.Fields[2].Value = strXSetID;
							rsCUGroup.Fields[3].Value = PKGRefXSETID;

							// Get all fields from a acord record
							while(rsCUDef.EOF == false)
							{
								// The slice starts at FieldStart + 30; for example, FieldStart 10
								// and FieldLength 4 read characters 40 to 43 of the raw data.
								rsCUGroup.Fields[((string) rsCUDef.Fields["FieldName"].Value)].Value 
									= this.FormatValue(strGroup.Substring((Convert.ToInt32(rsCUDef.Fields["FieldStart"].Value)) + 30, (Convert.ToInt32(rsCUDef.Fields["FieldLength"].Value))), 
									Convert.ToInt64(rsCUDef.Fields["FieldType"].Value), Convert.ToInt64(rsCUDef.Fields["FieldDecimal"].Value));
								rsCUDef.MoveNext();
							}
						}
						catch(Exception e)
						{
						}

						rsCU.MoveNext();
					}
				}

				return true;
			}
			catch(Exception e)
			{
				return false;
			} 
		}


		/// <summary>
		/// Converts one fixed-width ACORD slice into a typed value. Text that is empty after "?" is
		/// replaced and trimmed gives null.
		/// </summary>
		private object FormatValue(object sValue, long iType, long iDecimal)
		{
			int n;
			
			sValue = sValue.ToString().Replace('?', ' ').Trim();

			// If the Value is not an empty string
			if (!string.IsNullOrEmpty(sValue.ToString()))
			{
				switch (iType)
				{
					
					case 1 :
						// Decimal
						if (Int32.TryParse(sValue.ToString(),out n))
						{
							// Implied decimals: "12345" with iDecimal 2 becomes 123.45.
							if (iDecimal == 0)
								sValue = Convert.ToInt64(sValue);
							else
								sValue = Convert.ToDouble(sValue) / Math.Pow(10, iDecimal);
						}
						break;
					case 3 :
						// Decimal
						if (Int32.TryParse(sValue.ToString(),out n))
						{
							if (iDecimal == 0)
								sValue = Convert.ToInt64(sValue);
							else
								sValue = Convert.ToDouble(sValue) / Math.Pow(10, iDecimal);
						}
						break;

					case 2 :
                        // Date
						switch (sValue.ToString().Length)
						{
							case 4 :
								// MMyy
								sValue = Convert.ToDateTime("20" + sValue.ToString().Substring(2, 2) + "/" + sValue.ToString().Substring(0, 2) + "/01");
								break;
							case 6 :
								// yyMMdd. Check to see what century we're in ... 1910 or 2010?
								if (Convert.ToInt32(sValue.ToString().Substring(0, 2)) > 10)
									sValue = Convert.ToDateTime("19" + sValue.ToString().Substring(0, 2) + "/" + sValue.ToString().Substring(2, 2) + "/" + sValue.ToString().Substring(sValue.ToString().Length - 2, 2));
								else
									sValue = Convert.ToDateTime("20" + sValue.ToString().Substring(0, 2) + "/" + sValue.ToString().Substring(2, 2) + "/" + sValue.ToString().Substring(sValue.ToString().Length - 2, 2));
								break;
							case 8 :
								// yyyyMMdd
								sValue = Convert.ToDateTime(sValue.ToString().Substring(0, 4) + "/" + sValue.ToString().Substring(4, 2) + "/" + sValue.ToString().Substring(sValue.ToString().Length - 2, 2));
								break;
						}
						break;

					case 4 :
						// String
						break;
					
					// Only "Y", in any case, becomes true. Every other non-empty value becomes
					// false.
					case 5 :
						// Boolean
						if (sValue != null && sValue.ToString().ToUpper().Equals("Y"))
						{
							sValue = true;
						}
						else
						{
							sValue = false;
						}
						break;
				}
			}
			else
			{
				sValue = (object) null;
			}

			return sValue;
		}
		

		/// <summary>
		/// Translates a company unique recordsets into a source ACORD document
		/// </summary>
		/// <param name="colNode">VBA.Collection containing recordsets for each unit of 
		/// company unique information.</param>
		/// <param name="rsCUDef">Recordset containing the definition of the company unique
		/// information contained in the aforementioned recordsets.</param>
		/// <param name="sCUIDS">comma-delimited list of acord-eqivalent ID's for each recordset in
		/// colNode</param>
		/// <param name="sCUChapters">comma-delimited list of acord-equivalent chapter names for
		/// each recordset in colNode</param>
		/// <returns></returns>
		private bool NodeToCUAL3(VBA.Collection colNode, ADODB.Recordset rsCUDef, string sCUIDS, string sCUChapters)
		{
			string[] tmpID;
			string[] tmpChapter;
			ADODB.Recordset rsCUGroup;
			ADODB.Recordset rsGroup;
			VBA.Collection colData = new VBA.Collection();
			string recordID = "";
			string sNewID = "";

			try
			{
				object tofind = msCUNodeID;

				rsCUGroup = (ADODB.Recordset) colNode.Item(ref tofind);
				
				string[] tmp1 = sCUIDS.Split(',');
				string[] tmp2 = sCUChapters.Split(',');
				// Skips the first and last list entries. The lists are built with a leading and a
				// trailing separator, so those entries are empty.
				for (int i = 1; i <= int.Parse(tmp1.GetUpperBound(0).ToString()) - 1; i++) 
				{
					// Locate all chapter names where the chapter name is equal to the current
					// CU definition file chapter.
					rsCUGroup.Filter = "GroupName='" + tmp2[i] + "'";
					// if there IS an entry of that name
					while (rsCUGroup.EOF == false)
					{
						// Get the contents
						object T1 = rsCUGroup.Fields["RawData"].Value.ToString().Substring(0, 30);
						object T2 = rsCUGroup.Fields[0].Value.ToString();
						// Insert current substring into colData with the recordsetID as a lookup key
						colData.Add(T1, T2, System.Reflection.Missing.Value, System.Reflection.Missing.Value);
						// remove it from the original collection object.
						rsCUGroup.Delete();
						// After a Delete the cursor is not on a valid row, so MoveFirst moves to
						// the next remaining match.
						rsCUGroup.MoveFirst();
					}

					// locate the corresponding node collection
					object IDPlaceHolder = tmp1[i];

					rsGroup = (ADODB.Recordset) colNode.Item(ref IDPlaceHolder);

					if (rsGroup.BOF == false)		// is this when there are no Group entries present?
					{
						rsGroup.MoveFirst();
						while (rsGroup.EOF == false)
						{
							if (rsGroup.Fields[0].Value != null)
								sNewID = msCUNodeID + rsGroup.Fields[0].Value.ToString().Substring(rsGroup.Fields[0].Value.ToString().Length - 5, 5);
							
							rsCUDef.Filter = "GroupID='" + tmp2[i] + "'";
							
							// Get the fields as per definitions, call conversion functions etc.
							if (!rsCUDef.EOF)
							{
								
								IDPlaceHolder = sNewID;
								// Blank fields are padded to the group length after the kept
								// prefix, and each field is written over its slice below.
								recordID = colData.Item(ref IDPlaceHolder) + new string(' ', (Convert.ToInt32(rsCUDef.Fields["GroupLength"].Value)));
								
								// Data columns start at index 5, after the four ID columns and
								// XCOL5, in the same order as the definition fields.
								int j = 4;
								while (rsCUDef.EOF == false)
								{
									j++;
									recordID = recordID.Remove((Convert.ToInt32(rsCUDef.Fields["FieldStart"].Value)) + 30, (Convert.ToInt32(rsCUDef.Fields["FieldLength"].Value))).Insert((Convert.ToInt32(rsCUDef.Fields["FieldStart"].Value)) + 30, this.FormatAcord(rsGroup.Fields[j].Value, Convert.ToInt64(rsCUDef.Fields["FieldLength"].Value), Convert.ToInt64(rsCUDef.Fields["FieldType"].Value), Convert.ToInt64(rsCUDef.Fields["FieldDecimal"].Value)));
									rsCUDef.MoveNext();
								}
								
								tmpID = new string[] {"XSetID", "refXSetID", "PKGRefXSETID", "GroupName", "RawData"};
								// Replace Values with Original Values
								tmpChapter = new string[] {sNewID, rsGroup.Fields[1].Value.ToString(), rsGroup.Fields[3].Value.ToString(), tmp2[i], recordID};

								rsCUGroup.AddNew(System.Reflection.Missing.Value, System.Reflection.Missing.Value);

								for (int k = 0; k < tmpID.Length; k++)
								{
									rsCUGroup.Fields[tmpID[k]].Value = tmpChapter[k];
								}

								rsCUGroup.Update(System.Reflection.Missing.Value, System.Reflection.Missing.Value);
							}

							rsGroup.MoveNext();
						
						}
					}
				
				}

				return true;
			}
			catch(Exception e)
			{
				return false;
			}
			
		}


		/// <summary>
		/// Formats one value as a fixed-width ACORD field of exactly iLen characters. Empty or
		/// unparsable values become iLen spaces.
		/// </summary>
		private string FormatAcord(object sValue, long iLen, long iType, long iDecimal)
		{
			sValue = string.Concat(sValue).ToString().Trim();
			string tmpSign;
			int n;
			DateTime t;

			string sNull = new string(' ', ((int) iLen));
			string sZero = new string('0', ((int) iLen));
			
			if (!string.IsNullOrEmpty(sValue.ToString()))
			{
				switch (iType)
				{
					case 1 :
						// Numeric
						if (Int32.TryParse(sValue + string.Empty, out n))
						{
							// A custom format of iLen zeros pads on the left; for example, "123"
							// with iLen 5 and iDecimal 2 gives "12300".
							sValue = String.Format("{0:" + sZero + "}", (long) (Convert.ToDouble(sValue) * System.Math.Pow(10,iDecimal)));
						}
						else
						{
							sValue = sNull;
						}
						break;

					case 2 :
						// Date
						if (DateTime.TryParse(sValue + string.Empty, out t))
						{
							// A 4-character field takes MMyy, as it is read; otherwise keeps the rightmost
							// iLen characters of yyyyMMdd (iLen 6 gives yyMMdd).
							string sDate = String.Format(iLen == 4 ? "{0:MMyy}" : "{0:yyyyMMdd}", t);
							sValue = sDate.Substring(sDate.Length - ((int) iLen), ((int) iLen));

						}
						else
						{
							sValue = sNull;
						}
						break;

					case 3 :
						// Numeric, but with a sign.
						if (Int32.TryParse(sValue + string.Empty, out n))
						{
							if (sValue.ToString().Substring(0, 1) == "-")
							{
								tmpSign = "-";
							}
							else
							{
								tmpSign = " ";
							}
							// The sign goes after the digits; for example, "-45" with iLen 5 and
							// iDecimal 0 gives "00045-".
							sValue = String.Format("{0:" + sZero + "}" + tmpSign, System.Math.Abs((long) (Convert.ToDouble(sValue) * System.Math.Pow(10,iDecimal))));
						}
						else
						{
							sValue = sNull;
						}
						break;

					case 4 :
						// Alphanumeric
						sValue = (string.Concat(sValue) + sNull).Substring(0, ((int) iLen));
						break;

					case 5 :
						// Bool
						// The field's column is a small integer (or a Boolean): nonzero or "True" is yes.
						bool bValue;
						if (bool.TryParse(sValue.ToString(), out bValue) ? bValue : Convert.ToDouble(sValue) != 0)
							sValue = "Y";
						else
							sValue = "N";
						break;
				}
			}
			else
			{
				sValue = sNull;
			}
			return (string) sValue;
		}
		
		/// <summary>
		/// Creates an CU ACORD XML document
		/// </summary>
		/// <param name="colNode">VBA.Collection containing recordsets containing CU node data.</param>
		/// <param name="sCUIDS">comma-delimited list of IDs for the CU recordsets in colNode</param>
		/// <param name="sCUChapters">comma-delimited list of node names for the CU recordsets in colNode</param>
		/// <returns></returns>
		private bool NodeToCUXML(VBA.Collection colNode, string sCUIDs, string sCUChapters)
		{
			try
			{
				string[] tmpID; 
				string[] tmpChapter;
				string[] tmp1;
				string[] tmp2;
				ADODB.Recordset rsCUGroup;
				ADODB.Recordset rsGroup;
				string recordID;
				string sNewID;
				string strTemp;
		        
				object tofind = msCUNodeID;
				rsCUGroup = (ADODB.Recordset) colNode.Item(ref tofind);

				// Create header/CU Lists (built with a leading and a trailing separator)
				tmp1 = sCUIDs.Substring(1, sCUIDs.Length - 2).Split(',');
				tmp2 = sCUChapters.Substring(1, sCUChapters.Length - 2).Split(',');

				//Count thru each definition
				for (int i = 0; i <= int.Parse(tmp1.GetUpperBound(0).ToString()); i++) 
				{
					strTemp = tmp2[i];
					
					rsCUGroup.Filter = "GroupName='" + strTemp + "'";
					
					// All old records of this group are removed before the rows are written again.
					while(rsCUGroup.EOF == false)
					{
						rsCUGroup.Delete();
						rsCUGroup.MoveFirst();
					}
				
					// For the current definition, pull out the XML and create the RAW data
					object tofind2 = tmp1[i];
					rsGroup = (ADODB.Recordset) colNode.Item(ref tofind2);
					rsGroup.MoveFirst();
					
					//For each instance of the definition
					while(rsGroup.EOF == false)
					{
						// The record ID is built the same way as in the ACORD path: CU node ID
						// followed by 5 characters of the group row's XSetID.
						sNewID = msCUNodeID + rsGroup.Fields[0].Value.ToString().Substring(rsGroup.Fields[0].Value.ToString().Length - 5, 5);
						// Add Header, RawData, and FieldID info
						recordID = "<" + strTemp + ">";
						
						//Count all fields
						foreach (ADODB.Field Node in rsGroup.Fields)
						{
							if (Node.Value != null || string.Concat(Node.Value).Length > 0)
								recordID = recordID + "<" + Node.Name + ">" + Node.Value
									+ "</" + Node.Name + ">";
						}
				
						//Add the final ending tag
						recordID = recordID + "</" + strTemp + ">";
				
						// Now store into tmpID: attached to the Data Unit, PKG Chapter,
						// Custom Chapter, RawData
						tmpID = new string[] {"XSetID", "refXSetID", "PKGRefXSETID", "GroupName", "RawData"};
						tmpChapter = new string[] {sNewID, 
							rsGroup.Fields[1].Value.ToString(), 
							rsGroup.Fields[3].Value.ToString(), 
							strTemp, recordID};
						
						// Add all these fields to a new Node 
						rsCUGroup.AddNew(System.Reflection.Missing.Value, System.Reflection.Missing.Value);				

						for (int j = 0; j < tmpID.Length; j++)
						{
							rsCUGroup.Fields[tmpID[j]].Value = tmpChapter[j];							
						}
				
						rsCUGroup.Update(System.Reflection.Missing.Value, System.Reflection.Missing.Value);
						
						rsGroup.MoveNext();
					}
				}
				
				return true;
			}
			catch(Exception e)
			{
				return false;
			}

		}


		/// <summary>
		/// Reads CU Nodes, into a recordset of each defined type of node instance.
		/// </summary>
		/// <param name="colNode">VBA.Collection containing recordsets for each CU node</param>
		/// <param name="rsCUDef">Definition of the CU fields</param> 
		/// <param name="colCUName">collection of chpater names, with ID keys</param>
		/// <returns>Boolean on wether we succeeded or fail.</returns>
		private bool CUToNodeXML(VBA.Collection colNode, ADODB.Recordset rsCUDef, VBA.Collection colCUName)
		{

			//Object Declarations
			ADODB.Recordset rsCU;//Company unique
			
			//Declare strings
			string sChapter = "";
			string strGroup = "";
			string strGID = "";
			string strNGID = "";
			string strPID = "";
			string sRawData = "";
			string sCUTag = "";

			//Declare Longs, etc.
			int I = 0;
			int J = 0;
			int K = 0;
			
			object tofind =msCUNodeID;

			try
			{
				//Loop thru each ACORD record
				rsCU = (ADODB.Recordset) colNode.Item(ref tofind);
				
				//Process each CU Node
				if (rsCU.EOF ==false)
				{
					rsCU.MoveFirst();
					while(rsCU.EOF == false)
					{

						if (rsCU.Fields["RawData"].Value != null)
						{
							sRawData = rsCU.Fields["RawData"].Value.ToString();
						}

						if (rsCU.Fields["GroupName"].Value != null)
						{
							sChapter = rsCU.Fields["GroupName"].Value.ToString();
						}

						try
						{
							object acolist = sChapter;
							// A record whose GroupName is not in colCUName throws here and is
							// skipped.
							strGroup = colCUName.Item(ref acolist).ToString() + rsCU.Fields["XSetID"].Value.ToString().Substring(rsCU.Fields["XSetID"].Value.ToString().Length - 5, 5);
						}
						catch(Exception e)
						{
							rsCU.MoveNext();
							continue;
						}
						strGID = rsCU.Fields["refXSetID"].Value.ToString();
						strNGID = rsCU.Fields["XSetID"].Value.ToString();
						strPID = rsCU.Fields["PKGRefXSetID"].Value.ToString();
						sRawData = rsCU.Fields["Rawdata"].Value.ToString();
               
						//Create a new parent Node
						object acolist2 = sChapter;
						object cuKey = colCUName.Item(ref acolist2);
						ADODB.Recordset cutrs = (ADODB.Recordset) colNode.Item(ref cuKey);
						cutrs.AddNew(null, null);
						cutrs.Fields[0].Value = strGroup;
						cutrs.Fields[1].Value = strGID;
						cutrs.Fields[2].Value = strNGID;
						cutrs.Fields[3].Value = strPID;
					
						//Convert RawData into Nodes
						I = 1;
						// The search starts at index 1, and the loop runs only while a '<' is
						// found after index 0.
						I = sRawData.IndexOf('<', I);
						
						while(I > 0)
						{
							switch (sRawData.Substring(I + 1, 1))
							{
								case "/" :
									// J keeps the end of the previous tag, so the value is the
									// text between that '>' and this '</'.
									J = K;
									K = sRawData.IndexOf('>', I);
									// A value is stored only when the closing tag matches the most
									// recent opening tag. Container elements, whose closing tag
									// follows a different inner tag, are therefore ignored.
									if (sCUTag == sRawData.Substring(I + 2, K - I - 2))
									{
										try
										{
											// Tags with no matching field are ignored by the empty
											// catch.
											cutrs.Fields[sCUTag].Value = sRawData.Substring(J + 1, I - J - 1).Trim();
										}
										catch(Exception e)
										{
										}
									}

									I = sRawData.IndexOf('>', I) + 1;
									break;
								// Processing instructions and declarations are skipped whole.
								case "?" :
									// headers
									I = sRawData.IndexOf('>', I) + 1;
									break;
								case "!" :
									// declaration tags
									I = sRawData.IndexOf('>', I) + 1;
									break;
								default :
									// Check to see what the CU Tag is, using the > as the delimiter
									K = sRawData.IndexOf('>', I);
									sCUTag = sRawData.Substring(I + 1, K - I - 1);
									I = K + 1;
									break;
							}
                   
							// start search from last leftover tag.
							I = sRawData.IndexOf('<', I);
						}
				  
						cutrs.Update(null, null);

						rsCU.MoveNext();
					}
				}

				return true;

			}
			catch(Exception e)
			{
				return false;
			}

		}


		/// <summary>
		/// Compares two AL3/XML ACORD documents based on the published signature of each
		/// node.
		/// </summary>
		/// <param name="clsXSetFrom">The base ACORD document against which another will be compared.</param>
		/// <param name="clsXSetTo">The subject ACORD document that will be compared against the base ACORD document.</param>
		/// <returns></returns>
		public string Compare(CXSet clsXSetFrom, CXSet clsXSetTo)
		{
			long s;
			string strFromID;
			ADODB.Fields FromRow;
			ADODB.Fields ToRow;
			string strToID;
			string parentid;
			string strDiff = "";
			string strChange = "";
			string strToValue;
			
			ADODB.Recordset resultsRS = new ADODB.Recordset();
			ADODB.Recordset rsRelationshipTo = new ADODB.Recordset();
			
			// Collect the relationships of the From XSet
			resultsRS = this.BuildIdRefRS();
			ADODB.Recordset rsFrom = clsXSetFrom.Node("IdRef", null);
            while(rsFrom.EOF == false)
            {
				mvFieldVal[0] = rsFrom.Fields[0].Value;
				mvFieldVal[1] = rsFrom.Fields[6].Value;
				mvFieldVal[2] = rsFrom.Fields[5].Value;
				mvFieldVal[3] = clsXSetFrom.GenerateSignature(clsXSetFrom.Key(rsFrom.Fields[6].Value.ToString()));
				mvFieldVal[4] = rsFrom.Fields[8].Value;
				mvFieldVal[5] = rsFrom.Fields[7].Value;
				mvFieldVal[6] = clsXSetFrom.GenerateSignature(clsXSetFrom.Key(rsFrom.Fields[8].Value.ToString()));
				resultsRS.AddNew(mvFieldName, mvFieldVal);

				rsFrom.MoveNext();
			}
			
			// Collect the relationships of the To XSet
			rsRelationshipTo = this.BuildIdRefRS();
			ADODB.Recordset rsTo = clsXSetTo.Node("IdRef", "");
            while(rsTo.EOF == false)
            {
				mvFieldVal[0] = rsTo.Fields[0].Value;
				mvFieldVal[1] = rsTo.Fields[6].Value;
				mvFieldVal[2] = rsTo.Fields[5].Value;
				mvFieldVal[3] = clsXSetTo.GenerateSignature(clsXSetTo.Key(rsTo.Fields[6].Value.ToString()));
				mvFieldVal[4] = rsTo.Fields[8].Value;
				mvFieldVal[5] = rsTo.Fields[7].Value;
				mvFieldVal[6] = clsXSetTo.GenerateSignature(clsXSetTo.Key(rsTo.Fields[8].Value.ToString()));
				rsRelationshipTo.AddNew(mvFieldName, mvFieldVal);

				rsTo.MoveNext();
			}
			
			// Each CreateIDIndex call resets mvFieldName for the index. CreateMatchIndex then
			// resets it to three columns, which the matching loop depends on.
			ADODB.Recordset rsFromIndex = this.CreateIDIndex(clsXSetFrom);
			ADODB.Recordset rsToIndex = this.CreateIDIndex(clsXSetTo);
			ADODB.Recordset rsMatchIndex = CreateMatchIndex();
			
			// Match indexes by node path, selct as much as needed, and copy
			rsFromIndex.Filter = "Key>''";
			rsFromIndex.Sort = "Key";
			while (rsFromIndex.EOF == false)
			{
				strFromID = rsFromIndex.Fields["Key"].Value.ToString();

				if (!string.IsNullOrEmpty(strFromID))
				{
					// Look for matching node path
					rsToIndex.Filter = "(Key='" + strFromID + "') AND (Matched=0)";
					rsToIndex.Sort = "Key";

					if (rsToIndex.EOF == false)
					{
						// select one and push it into the matched table
						// Set flags (may not be nessesary)
						rsFromIndex.Fields["Matched"].Value = true;
						rsToIndex.Fields["Matched"].Value = true;

						mvFieldVal[0] = rsFromIndex.Fields[0].Value;
						mvFieldVal[1] = rsToIndex.Fields[0].Value;
						mvFieldVal[2] = rsToIndex.Fields[1].Value;
						rsMatchIndex.AddNew(mvFieldName, mvFieldVal);
					}
				}

				rsFromIndex.MoveNext();
			}
			
			rsFromIndex.MoveFirst();
			while(rsFromIndex.EOF == false)
			{
				// Find a chapter that matched
				if (Convert.ToBoolean(rsFromIndex.Fields["Matched"].Value))
				{
					// Get the matched ID
					strFromID = rsFromIndex.Fields["ID"].Value.ToString();
					rsMatchIndex.Find("FromID=" + strFromID, 0, SearchDirectionEnum.adSearchForward, BookmarkEnum.adBookmarkFirst);
					FromRow = clsXSetFrom.Row(rsMatchIndex.Fields["FromID"].Value.ToString());
					ToRow = clsXSetTo.Row(rsMatchIndex.Fields["ToID"].Value.ToString());
					
					// Columns before index 5 are ID and link columns and are not compared.
					for(s = 5; s <= FromRow.Count - 1; s++)
					{
						// Chapter columns hold child recordsets, which are compared as nodes in
						// their own right.
						if (!(FromRow[s].Type == DataTypeEnum.adChapter && ToRow[s].Type == DataTypeEnum.adChapter))
						{
							strToValue = System.Convert.ToString(ToRow[s].Value);
							if(strToValue != Convert.ToString(FromRow[s].Value))
							{
								strChange = strChange + "UPDATE: " + rsFromIndex.Fields["KeyChange"].Value.ToString() + "    " + FromRow[s].Name + "=" + strToValue + "\n";

								string format = new string(' ', 15);
								// Diff line: "U", the ID right-aligned in 9 characters and a
								// space, 15 spaces, the field name padded to 30, then the new
								// value.
								strDiff = strDiff + "U" + 
										string.Format("{0,9} ", strFromID ?? "") + format + string.Format("{0,-30}", FromRow[s].Name) + strToValue + "\n";
							}
						}
					}
				}
				else
				{
					// A From node with no matching key is reported as deleted.
					strChange = strChange + "DELETE: " + rsFromIndex.Fields["KeyChange"].Value.ToString() + "\n";
					strDiff = strDiff + "D" + string.Format("{0,9}", rsFromIndex.Fields["ID"].Value.ToString()) + "\n";
				}

				rsFromIndex.MoveNext();
			}
			
			// To nodes still unmatched are new nodes and are reported as inserts.
			rsToIndex.Filter = "Matched=0";
			rsToIndex.Sort = "Key";
			while(rsToIndex.EOF == false)
			{
				//brute force floater check
				parentid = rsToIndex.Fields["Parent"].Value.ToString();
				string strFloater;
				if (string.IsNullOrEmpty(parentid))
				{
					strFloater = " ";
				}
				else
				{		
					// When the parent was matched, the parent ID is shown in From terms. Otherwise
					// the To parent ID is shown, marked with "#".
					rsMatchIndex.Find("ToID=" + parentid, 0, SearchDirectionEnum.adSearchForward, BookmarkEnum.adBookmarkFirst);
					if (rsMatchIndex.EOF)
					{
						parentid = rsToIndex.Fields["Parent"].Value.ToString();

						strFloater = "#";
					}
					else
					{
						parentid = rsMatchIndex.Fields["FromID"].Value.ToString();
						strFloater = " ";
					}
				}

				strToID = rsToIndex.Fields["ID"].Value.ToString();
				strChange = strChange + "INSERT: " + rsToIndex.Fields["KeyChange"].Value.ToString() + "\n";

				strDiff = strDiff + "A" + string.Format("{0,9}#", strToID) + string.Format("{0,9}", parentid) + strFloater + "\n";

				ToRow = clsXSetTo.Row(rsToIndex.Fields["ID"].Value.ToString());
				// An inserted node lists each non-empty field as an update after its insert line.
				for(s = 5; s <= ToRow.Count - 1; s++)
				{
					if (ToRow[s].Type != DataTypeEnum.adChapter)
					{
						strToValue = ToRow[s].Value.ToString() ?? "";
						if(!string.IsNullOrEmpty(strToValue))
						{
							strChange = strChange + "UPDATE:" + rsToIndex.Fields["KeyChange"].Value + "    " + ToRow[s].Name + "=" +  strToValue + "\n";

							string format = new string(' ', 15);
							strDiff = strDiff + "U" + string.Format("{0,9}#", strToID ?? "") + format + string.Format("{0,-30}", ToRow[s].Name) + System.Convert.ToString(ToRow[s].Value) + "\n";

						}
					}
				}

				rsToIndex.MoveNext();
			}

			strChange = strChange + "\n\n";
			
			// Process ID-Ref Chapter
			strChange = strChange + "####### RELATIONSHIP CHANGES #######";
			strChange = strChange + "\n";
			
			resultsRS.MoveFirst();
			while(resultsRS.EOF == false)
			{
				// A relationship is identified by the IdRef node name and signature and the target
				// node name and signature, so ID numbers that differ between the two sets do not
				// count as a change.
				strFromID = resultsRS.Fields[2].Value.ToString() + resultsRS.Fields[3].Value.ToString() + resultsRS.Fields[5].Value.ToString() + resultsRS.Fields[6].Value.ToString();
				rsRelationshipTo.MoveFirst();
				bool matched = false;
				while(rsRelationshipTo.EOF == false)
				{
					strToID = rsRelationshipTo.Fields[2].Value.ToString() + rsRelationshipTo.Fields[3].Value.ToString() + rsRelationshipTo.Fields[5].Value.ToString() + rsRelationshipTo.Fields[6].Value.ToString();
					if (strFromID == strToID)
					{	
						matched = true;
					}
					
					rsRelationshipTo.MoveNext();
				}

				// Relationships found only in the From set are reported as deleted.
				if (!matched)
				{
					strChange = strChange + "DELETE: " + resultsRS.Fields[2].Value.ToString() + ": " + resultsRS.Fields[3].Value.ToString() + " - " + resultsRS.Fields[5].Value.ToString() + ": " + resultsRS.Fields[6].Value.ToString() + "\n";
				}
				resultsRS.MoveNext();
			}
			
			rsRelationshipTo.MoveFirst();
			while(rsRelationshipTo.EOF == false)
			{
				strToID = rsRelationshipTo.Fields[2].Value.ToString() + rsRelationshipTo.Fields[3].Value.ToString() + rsRelationshipTo.Fields[5].Value.ToString() + rsRelationshipTo.Fields[6].Value.ToString();
				resultsRS.MoveFirst();
				bool matched = false;
				while(!resultsRS.EOF)
				{
					strFromID = resultsRS.Fields[2].Value.ToString() + resultsRS.Fields[3].Value.ToString() + resultsRS.Fields[5].Value.ToString() + resultsRS.Fields[6].Value.ToString();
					if (strToID == strFromID)
					{	
						matched = true;
					}
					
					resultsRS.MoveNext();
				}

				// Relationships found only in the To set are reported as inserted.
				if (!matched)
				{
					strChange = strChange + "INSERT: " + rsRelationshipTo.Fields[2].Value.ToString() + ": " + rsRelationshipTo.Fields[3].Value.ToString() + " - " + rsRelationshipTo.Fields[5].Value.ToString() + ": " + rsRelationshipTo.Fields[6].Value.ToString() + "\n";
				}

				rsRelationshipTo.MoveNext();
			}

			return strChange;
		}
		
		
		/// <summary>
		/// Recursive Function which creates Index contained within an XSetIndex.n xset object.  This index is a flat list
		/// of items contained within the xset, which XSet.Compare can use to do direct 1 level deep comparisons.
		/// </summary>
		/// <param name="sNode">NodePath of the node we want to build an index on</param>
		/// <param name="sParentID">the unique ID of the parent node, in our case, a keypath</param>
		/// <param name="sFromKey">Unique identifier string of node to add to the index.</param>
		/// <param name="sFromChange">human redable change identifier </param>
		/// <param name="RS"></param>
		/// <param name="clsXSet"></param>
		/// <returns></returns>
		private bool CreateIDIndexRecursion(string sNode, string sParentID, string sFromKey, string sFromChange, ADODB.Recordset RS, CXSet clsXSet)
		{
			object[] colChildren;
			string strNodeID;
			string strNodePath;
			string strNodeShortName;
			int nEndChildren;
			int nItr;
			bool blnDummy = false;
			string[] tmp = sNode.Split('.');
			ADODB.Recordset tmprs = clsXSet.Node(sNode, "");
			// There may be multiple instances of this particular chapter, so we loop thru each.
			while(tmprs.EOF == false)
			{
				strNodeID = tmprs.Fields[0].Value.ToString();
				strNodePath = clsXSet.NodePath(strNodeID);
					
				strNodeShortName = clsXSet.NodePath(strNodeID);
				strNodeShortName = strNodeShortName.Substring(strNodeShortName.LastIndexOf('.') + 1);
				string sFromPath = sFromKey + "|" + clsXSet.NodeID(strNodeID) + "." + strNodePath;
				string sChangePath = sFromChange + "|" + strNodeShortName + "." + strNodePath;

				this.mvFieldVal[0] = strNodeID;
				this.mvFieldVal[1] = sParentID;

				if (string.IsNullOrEmpty(sFromPath))
					this.mvFieldVal[2] = "";
				else
					this.mvFieldVal[2] = sChangePath;

				this.mvFieldVal[3] = sChangePath;
				RS.AddNew(mvFieldName, mvFieldVal);

				colChildren = clsXSet.ChildName(strNodeID);
				
				// GetUpperBound gives -1 for an empty array, so a node with no children does not
				// recurse.
				nEndChildren = colChildren.GetUpperBound(0);
                if (colChildren.GetUpperBound(0) > -1)
					for (nItr = 0; nItr <= nEndChildren; nItr++)
                    {
						blnDummy = CreateIDIndexRecursion(strNodeID + "." + colChildren[nItr], strNodeID, sFromPath, sChangePath, RS, clsXSet);
                    }

				tmprs.MoveNext();
			}
			
			return blnDummy;
		}

		/// <summary>
		/// Replaces mvFieldName and mvFieldVal with the three match-index columns.
		/// </summary>
		private ADODB.Recordset CreateMatchIndex()
		{
			
			ADODB.Recordset rs = new ADODB.Recordset();
			
			// Create columns headers for ID's and Keys
			rs.Fields.Append("FromId", DataTypeEnum.adVarChar, 15, FieldAttributeEnum.adFldIsNullable, null);
			rs.Fields.Append("ToID", DataTypeEnum.adVarChar, 15, FieldAttributeEnum.adFldIsNullable, null);
			rs.Fields.Append("Key", DataTypeEnum.adVarChar, 1000, FieldAttributeEnum.adFldIsNullable, null);
			rs.Open(null,null, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, 0);
			
			// Create headers for array, and initial array to blank
			mvFieldName = new object[3];
			for (int i = 0; i < mvFieldName.Length; i++)
			{
				mvFieldName[i] = "";
			}
			mvFieldName[0] = "FromID";
			mvFieldName[1] = "ToID";
			mvFieldName[2] = "Key";

			mvFieldVal = new object[3];
			for (int i = 0; i < mvFieldVal.Length; i++)
			{
				mvFieldVal[i] = "";
			}

			return rs;
		}
		
		
		/// <summary>
		/// Creates an index for an XSet.
		/// </summary>
		/// <param name="clsXSet">XSet class from which to make an index.</param>
		/// <returns>ADODB.Recordset object containing the index of the XSet.</returns>
		private ADODB.Recordset CreateIDIndex(CXSet clsXSet)
		{
			ADODB.Recordset rs = new ADODB.Recordset();
			
			// Create columns headers for ID's and Keys
			rs.Fields.Append("ID", DataTypeEnum.adVarChar,15, FieldAttributeEnum.adFldIsNullable, null);
			rs.Fields.Append("Parent", DataTypeEnum.adVarChar,15, FieldAttributeEnum.adFldIsNullable, null);
			// Matched starts at 0; the compare loop sets it to true when a pair is found.
			rs.Fields.Append("Matched", DataTypeEnum.adTinyInt, 0, FieldAttributeEnum.adFldIsNullable, null);
			rs.Fields.Append("Key", DataTypeEnum.adVarChar,1000, FieldAttributeEnum.adFldIsNullable, null);
			rs.Fields.Append("KeyChange", DataTypeEnum.adVarChar,1000, FieldAttributeEnum.adFldIsNullable, null);
			rs.Open(null,null, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, 0);
			
			// Create headers for array, and initial array to blank
			mvFieldName = new object[5];
			for (int i = 0; i < mvFieldName.Length; i++)
			{
				mvFieldName[i] = "";
			}
			mvFieldName[0] = "ID";
			mvFieldName[1] = "Parent";
			mvFieldName[2] = "Key";
			mvFieldName[3] = "KeyChange";
			mvFieldName[4] = "Matched";

			mvFieldVal = new object[5];
			for (int i = 0; i < mvFieldVal.Length; i++)
			{
				mvFieldVal[i] = "";
			}
			mvFieldVal[4] = 0;
			
			// Enable the virtual view so that every node gets indexed
			clsXSet.VirtualView = true;

			object[] colTopSet = clsXSet.TopSet();
			foreach(object node in colTopSet)
			{
				CreateIDIndexRecursion(node.ToString(), "", "", "", rs, clsXSet);
			}
			
			return rs;
		}
		
	
		/// <summary>
		/// Builds the relationships (IDREF) recordset.
		/// </summary>
		/// <returns>ADODB.Recordset object containing the Relationships (IDREF).</returns>
		private ADODB.Recordset BuildIdRefRS()
		{
			ADODB.Recordset resultsRS = new ADODB.Recordset();
			
			// Create columns headers for ID's and Keys
			resultsRS.Fields.Append("XSetId", DataTypeEnum.adVarChar, 15, FieldAttributeEnum.adFldIsNullable, null);
			resultsRS.Fields.Append("IdXSetId", DataTypeEnum.adVarChar, 15, FieldAttributeEnum.adFldIsNullable, null);
			resultsRS.Fields.Append("IdNodeName", DataTypeEnum.adVarChar, 30, FieldAttributeEnum.adFldIsNullable, null);
			resultsRS.Fields.Append("IdXSetSignature", DataTypeEnum.adVarChar, 40, FieldAttributeEnum.adFldIsNullable, null);
			resultsRS.Fields.Append("IdRefXSetId", DataTypeEnum.adVarChar, 15, FieldAttributeEnum.adFldIsNullable, null);
			resultsRS.Fields.Append("IdRefNodeName", DataTypeEnum.adVarChar, 30, FieldAttributeEnum.adFldIsNullable, null);
			resultsRS.Fields.Append("IdRefXSetSignature", DataTypeEnum.adVarChar, 40, FieldAttributeEnum.adFldIsNullable, null);
			resultsRS.Open(null, null, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, 0);
			
			// Create headers for array, and initial array to blank
			mvFieldName = new object[7];
			for (int i = 0; i < mvFieldName.Length; i++)
			{
				mvFieldName[i] = "";
			}
			mvFieldName[0] = "XSetId";
			mvFieldName[1] = "IdXSetId";
			mvFieldName[2] = "IdNodeName";
			mvFieldName[3] = "IdXSetSignature";
			mvFieldName[4] = "IdRefXSetId";
			mvFieldName[5] = "IdRefNodeName";
			mvFieldName[6] = "IdRefXSetSignature";

			mvFieldVal = new object[7];
			for (int i = 0; i < mvFieldVal.Length; i++)
			{
				mvFieldVal[i] = "";
			}

			return resultsRS;
		}
		
		
		public void AddToExecutionPlan(string ExecutionPlan, string Action, string ParentID, string FieldID, string FieldName, string Value)
		{
			int dummy;
			string full_blank;
			// Framework ID and link columns never appear in the execution plan.
			switch (FieldName.ToUpper())
			{
				case "XSETID" : return;
				case "LINKIND": return;
				case "XCOL3": return;
				case "XCOL4":return;
				case "XCOL5":return;
			}
			
			if (ExecutionPlan.Length > 0)
			{
				ExecutionPlan = ExecutionPlan + "\n";
			}
			
			dummy = ExecutionPlan.Length;
			
			full_blank = new string (' ',5000) ;
			
			ExecutionPlan = ExecutionPlan + full_blank;
			
			switch (Action)
			{
				case "A" :
					ExecutionPlan.Remove(dummy,1);
					ExecutionPlan.Insert(dummy,"A");
					dummy = dummy + 1;
					if (ParentID.Equals("-1"))
					{
						ExecutionPlan.Remove(dummy,10);
						ExecutionPlan.Insert(dummy,String.Format("{0,9}#",FieldID));
						dummy = dummy + 25;
					}
					else
					{
						ExecutionPlan.Remove(dummy,10);
						ExecutionPlan.Insert(dummy,String.Format("{0,9}#",FieldID));
						dummy = dummy + 10;
						if (ParentID.Equals("0"))
						{
							ExecutionPlan.Remove(dummy,9);
							ExecutionPlan.Insert(dummy,String.Format("{0,9}#",FieldID));
							dummy = dummy + 16;
						}
						else
						{
							ExecutionPlan.Remove(dummy,10);
							ExecutionPlan.Insert(dummy,String.Format("{0,9}#",ParentID));
							dummy = dummy + 15;
						}
					}
					
					ExecutionPlan.Remove(dummy,FieldName.Length);
					ExecutionPlan.Insert(dummy,FieldName);
					dummy = dummy + 30;
					ExecutionPlan.Remove(dummy,Value.Length);
					ExecutionPlan.Insert(dummy,Value);
					dummy = dummy + Value.Length;
			
					break;
				case "AU" :
					ExecutionPlan.Remove(dummy,1);
					ExecutionPlan.Insert(dummy,"U");
					dummy = dummy + 1;
					ExecutionPlan.Remove(dummy,10);
					ExecutionPlan.Insert(dummy,String.Format("{0,9}#",FieldID));
					dummy = dummy + 10;
					ExecutionPlan.Remove(dummy,10);
					ExecutionPlan.Insert(dummy,String.Format("{0,9}#",ParentID));
					dummy = dummy + 15;
					ExecutionPlan.Remove(dummy,FieldName.Length);
					ExecutionPlan.Insert(dummy,FieldName);
					dummy = dummy + 30;
					ExecutionPlan.Remove(dummy,Value.Length);
					ExecutionPlan.Insert(dummy,Value);
					dummy = dummy + Value.Length;
					break;
				case "U" :
					ExecutionPlan.Remove(dummy,1);
					ExecutionPlan.Insert(dummy,"U");
					dummy = dummy + 1;
					ExecutionPlan.Remove(dummy,10);
					ExecutionPlan.Insert(dummy,String.Format("{0,9}#",FieldID));
					dummy = dummy + 10;
					ExecutionPlan.Remove(dummy,10);
					ExecutionPlan.Insert(dummy,String.Format("{0,9}#",ParentID));
					dummy = dummy + 15;
					ExecutionPlan.Remove(dummy,FieldName.Length);
					ExecutionPlan.Insert(dummy,FieldName);
					dummy = dummy + 30;
					ExecutionPlan.Remove(dummy,Value.Length);
					ExecutionPlan.Insert(dummy,Value);
					dummy = dummy + Value.Length;
					break;
				case "D" :
					ExecutionPlan.Remove(dummy,1);
					ExecutionPlan.Insert(dummy,"D");
					dummy = dummy + 1;
					ExecutionPlan.Remove(dummy,10);
					ExecutionPlan.Insert(dummy,String.Format("{0,9} ",FieldID));
					dummy = dummy + 25;
					ExecutionPlan.Remove(dummy,FieldName.Length);
					ExecutionPlan.Insert(dummy,FieldName);
					dummy = dummy + 30;
					ExecutionPlan.Remove(dummy,Value.Length);
					ExecutionPlan.Insert(dummy,Value);
					dummy = dummy + Value.Length;
					break;
			}
			
			ExecutionPlan = ExecutionPlan.Trim();
		}

	}
}
