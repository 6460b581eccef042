/*
 * Builds an AL3 export string from an XSet by walking a recordset of AL3 group definitions row by
 * row. XSetToAL3 binds the XSet, the AL3 builder and the configuration recordset to instance
 * fields, lets CreateOutput fill the builder, serialises it with SaveString and then releases the
 * fields, so CreateOutput only works inside that call. CreateOutput keeps a stack of CQueue
 * entries in a VBA Collection keyed by depth; each entry holds a group's ID range, processing
 * type, AL3 record id and the XLink or IDRef rows it iterates, and a child reaches its parent and
 * grandparent through the keys one and two below its own. A group is repeated for each further
 * XLink or IDRef row by rewinding the group recordset to the group's first ID, and finished
 * entries are popped until one with work left is found. Along the way the XSet's LOBFilter is
 * narrowed for package components and some home groups, and each group code is routed to a
 * dedicated Process helper or to ProcessXLink.
 */
using System;
using ADODB;
using ZENNEZO;
using TalleVo;
using MelnoZa;
using System.Data.SqlClient;
using SISXVBA;
using VBA;


namespace GalbeNia
{
    /// <summary>
    /// Keeps the inputs of one conversion in instance fields between XSetToAL3 and CreateOutput, so
    /// an instance can run only one conversion at a time; a second call overwrites the fields of
    /// the first.
    /// </summary>
    public class CPersLOBs : MMain
    {
				/// <summary>
				/// Configuration recordset handed by ref to every helper; XSetToAL3 closes it after
				/// a successful export, so the caller's recordset is closed afterward.
				/// </summary>
				private Recordset mrsConfig;

				/// <summary>
				/// Builder that receives every AddNew record; the strings AddNew returns are stored
				/// as queue AL3IDs and later searched for parent group codes such as 5BPI.
				/// </summary>
				private AL3 mclsAL3;

				/// <summary>
				/// Source XSet; CreateOutput changes its LOBFilter from group to group, and the
				/// helpers receive it by ref.
				/// </summary>
				private CXSet mclsXSet;

				/// <summary>
				/// Counts consecutive 5ATT groups whose parent carries the same group code, so only
				/// the first of each run is written; it is reset whenever that code changes.
				/// </summary>
				private int mlTotalOccurences;

				/// <summary>
				/// Used only to create the VBA Collection objects that hold the queue stack and the
				/// XSet list.
				/// </summary>
				private SISXVBA.Main initializer = new SISXVBA.MainClass();

				public CPersLOBs()
				{
					// geLogging is set through the MMain type, so building an instance turns
					// logging off for everything that reads that shared setting.
					MMain.geLogging = MMain.enumLog.elogNone;
				}

				//===========================================
				public string XSetToAL3(CXSet oXSet, string sLOB, Recordset rsConfig, AL3 oAL3, int iMode, Recordset rsAL3Group, CCodeList oCodeList)
				{
					// Runs one export: CreateOutput appends records to oAL3 while reading oXSet,
					// then SaveString returns the whole AL3 as text. rsAL3Group must be positioned
					// on the first group row, and that row needs an LC value because CreateOutput
					// converts it to an int without a null check.
					var append = "";

					try
					{
						// These fields must be set before CreateOutput runs, because it and the
						// helpers it calls reach the XSet, the builder and the configuration only
						// through them.
						mclsAL3 = oAL3;
						mrsConfig = rsConfig;
						mclsXSet = oXSet;

						//--- Pump it out
						mclsXSet.isExport = true;
						// The whole group tree is written into mclsAL3 here. The cleanup below
						// runs only when CreateOutput returns normally; on an exception the fields
						// keep their references and LOBFilter keeps its last value.
						CreateOutput(rsAL3Group, oCodeList);
						// SaveString is called with two empty arguments, and its result is what
						// the method returns.
						append = mclsAL3.SaveString("", "");

						// CreateOutput leaves LOBFilter at whatever the last group set, so it is
						// cleared on the caller's XSet before returning.
						oXSet.LOBFilter = "";
						mclsAL3 = null;
						// The caller's configuration recordset is closed here, so it cannot be
						// reused after this call without being reopened.
						mrsConfig.Close();
						mrsConfig = null;
						mclsXSet = null;
					}
					catch (SqlException e)
					{
						// Only SQL errors are rewrapped; number, source and message are joined
						// with no separator, so number 208 with source S and message M becomes
						// "208SM". Any other exception passes to the caller unchanged.
						throw (new Exception(e.Number+e.Source+e.Message));
					}
					return append;
				} //===XSetToAL3
				/// <summary>
				/// Walks rsAL3Group from its current row to EOF, writing AL3 groups into mclsAL3.
				/// Each loop pass either visits the current row for the first time (bGetNext false)
				/// or repeats it for the next XLink or IDRef row of its queue (bGetNext true);
				/// afterward it decides whether to push a child queue, repeat the row, or pop
				/// finished queues.
				/// </summary>
				private void CreateOutput(Recordset rsAL3Group, CCodeList oCodeList)
				{
					var sAL3Data = "";

					Collection colProcessing;
					Collection colXSets;
					CQueue oQueue = null;
					var iQueueItem = 0;
					// Holds the Filter field split on ';' when a group has a filter list; it stays
					// null otherwise.
					object aFilters = null;
					int iMax;
					var bGetNext = false;
					// linknode and currnode carry the XSet ids handed to each helper; RelType sets
					// them from the parent queue, and they keep their previous values when RelType
					// is empty.
					var linknode = "";
					var currnode = "";
					// Set from the 5BPI group's queue XSetID and then used as the policy node by
					// later groups such as 6PVH, APTT and 6VIO.
					var sPolicyNode = "";
					// sPriorAL3 saves LOBFilter during a 5ATT group so it can be restored
					// afterward; sPriorLOB remembers the parent group code of the previous 5ATT.
					var sPriorAL3 = "";
					var sPriorLOB = "";
					var sIDLOB = "";
					var sCommand = "";
					var sFilter = "";
					var sNodeRef = "";
					var bBreak = false;
					// Lets the 5PUL command case write its group once per CreateOutput call,
					// however many times that row is reached.
					var b5PULDone = false;
					// XSet id captured from the 5BIS group's XLink and used as currnode by a 5NID
					// group beneath a 5BIS parent.
					var iLOBObj = 0;
					//== Collection will remember AL3ID assigned for other replication, type of process
					//=== and XSetID to export from.
					//== Command contains SQL constraint for which members of the group will be processed.
					//== A queue object is used to steer the flow.  Each execution cycle (which is a specific
					//== group and xlink) is contained within a queue, which contains the reference for the
					//== range of group occurrences to execute, the XLINK or ID or IDRef list to use for processing,
					//== the group's AL3 ID, and the original object (used for repeating groups).
					//=== Each step in the loop follows this patterh
					//=== Get the next node for the group.  It returns an XLINK, ID,  or IDRef table to open under the queue
					//=== Process what is in the node, setting the AL3ID to use the next time
					//=== When the end of the node is reached, the group enumerator is advanced.
					//=== When the enumerator is complete, the queue is discarded and the prior queue is continued.
					//=== If there is complex branching, the application will execute multiple groups under a single queue,
					//=== or discard several queues.

					try
					{
						// false means the current row is visited for the first time; true means it
						// is repeated for the queue's next XLink or IDRef row.
						bGetNext = false;
						// Set when the group recordset runs past its last row, or when the root
						// queue finishes, to end the main loop.
						var bEOF = false;

						//=== Create two collections to store the process flow control information
						//== One stores the flow control information, the other stores the XSetID and AL3ID.
						//== XSets are stored in a collection to be sure they don't go out of scope
						//=== Flow control can be done in VBScript better also.  FOuse time on correctness of the V6 app
						//=== rather than the new C# app. Also, performance is not consistently better in C#
						oQueue = new CQueue();
						// Queues are stored under string keys "0", "1", "2" and so on, so the
						// entry at depth n is fetched with n.ToString(); this collection is the
						// only stack, and iQueueItem is its top.
						colProcessing = initializer.CreateVBACollection();
						colXSets = initializer.CreateVBACollection();


						iQueueItem = 0;
						// The same oQueue object is added under both "0" and "1", so the first
						// groups can look up iQueueItem-1 and, one level deeper, iQueueItem-2
						// without a missing key.
						colProcessing.Add(oQueue, iQueueItem.ToString());
						// The first group reads this ten-space AL3ID as its parent id before its
						// own AddNew result replaces it, since keys "0" and "1" hold the same
						// object.
						oQueue.AL3ID = "          ";
						iQueueItem = 1;
						colProcessing.Add(oQueue, iQueueItem.ToString());


						//=== Point director to the first group
						oQueue.IndexStart = Convert.ToInt32(rsAL3Group.Fields[0].Value);
						// The first group's range runs from its own first field to its LC value;
						// LC must be present on this row, because Convert.ToInt32 of a database
						// null throws.
						oQueue.IndexEnd = Convert.ToInt32(rsAL3Group.Fields["LC"].Value);
						// A missing ProcType, whether null or database null (whose ToString is
						// empty), is stored as 0, which later selects XLink processing for this
						// queue.
						oQueue.ProcType = Convert.ToInt32(rsAL3Group.Fields["ProcType"].Value == null || rsAL3Group.Fields["ProcType"].Value.ToString() == "" ? 0 : rsAL3Group.Fields["ProcType"].Value);

						//==============Commercial auto, not personal.  Need to set prefix for AL3 Tags  'Comml' if commercial or blank
						if (mclsXSet.LOBType == "C") {
							// Commercial XSets use the "Comml" tag prefix and personal ones none;
							// any other LOBType leaves gsCommlPrefix as it was.
							gsCommlPrefix = "Comml";
						}
						else if (mclsXSet.LOBType == "P") {
							gsCommlPrefix = "";
						}

						//==== LOOP through whole group ====
						do
						{
							// First visit of a row: choose the XSet nodes from RelType, narrow
							// LOBFilter, create the group's AL3 record and run its helper.
							if (bGetNext == false)
							{
								//=== Define XLINK Filter, based on Relationship type of current group
								if (!(rsAL3Group.Fields["RelType"].Value == null || rsAL3Group.Fields["RelType"].Value.ToString() == ""))
								{
									// RelType is unboxed straight to int, so the field must hold
									// an int; a value of another numeric type throws
									// InvalidCastException.
									switch ((int)rsAL3Group.Fields["RelType"].Value)
									{
										// RelType 0 clears both nodes, so the helper receives no
										// parent link.
										case 0:
											linknode = "";
											currnode = "";
											break;
										// RelType 1 passes the parent queue's XSetID as the link
										// node and leaves the current node empty.
										case 1:
											// In a personal package, G2-level groups take the
											// grandparent's XSetID instead of the parent's,
											// skipping one queue level.
											if ((mclsXSet.LOB == "PPKGE") && (rsAL3Group.Fields["Level"].Value.ToString() == "G2"))
											{
												linknode = "" + ((CQueue)colProcessing.Item((iQueueItem - 2).ToString())).XSetID;
											}
											else
											{
												linknode = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).XSetID;
											}
											currnode = "";
											break;

										// RelTypes 2 and 3 do the same thing: the parent's XSetID
										// (the grandparent's for package G2 groups) becomes the
										// current node and the link is cleared.
										case 2:
											linknode = "";
											if ((mclsXSet.LOB == "PPKGE") && (rsAL3Group.Fields["Level"].Value.ToString() == "G2"))
											{
												currnode = "" + ((CQueue)colProcessing.Item((iQueueItem - 2).ToString())).XSetID;
											}
											else
											{
												currnode = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).XSetID;
											}
											break;

										case 3:
											linknode = "";
											if (mclsXSet.LOB == "PPKGE" && rsAL3Group.Fields["Level"].Value.ToString() == "G2")
											{
												currnode = "" + ((CQueue)colProcessing.Item((iQueueItem - 2).ToString())).XSetID;
											}
											else
											{
												currnode = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).XSetID;
											}
											break;
									}
								}

								// Cleared when a package component's line of business is absent
								// from the package; everything up to DumpNode is then skipped for
								// this row, though DumpNode itself still runs.
								bool bProcess = true;
								// Four-character IDs in a personal package belong to a component
								// picked by their first character, e.g. ID "2105" starts with "2"
								// and maps to HOME. A first character outside 1 to 6 leaves
								// LOBFilter as it was and still processes the row.
								if ((mclsXSet.LOB == "PPKGE") && (rsAL3Group.Fields["ID"].Value.ToString().Length == 4))
								{
									// The clone gives a separate cursor, so the Find calls below
									// leave the package node recordset's own position unchanged.
									var rsPacks = mclsXSet.PackageNode().Clone(LockTypeEnum.adLockUnspecified); //PackageNode()
									switch (rsAL3Group.Fields["ID"].Value.ToString().Substring(0, 1))
									{
										case "1":
											// The last argument 1 is adBookmarkFirst, so each
											// search covers the whole clone from its first row;
											// EOF afterward means no package row has that LobCd.
											rsPacks.Find("LobCd = 'AUTOP'", 0, SearchDirectionEnum.adSearchForward, 1);
											if (!rsPacks.EOF)
											{
												mclsXSet.LOBFilter = "AUTOP";
											}
											else
											{
												bProcess = false;
											}
											break;
										case "2":
											rsPacks.Find("LobCd = 'HOME'", 0, SearchDirectionEnum.adSearchForward, 1);
											if (!rsPacks.EOF)
											{
												mclsXSet.LOBFilter = "HOME";
											}
											else
											{
												bProcess = false;
											}
											break;
										case "3":
											rsPacks.Find("LobCd = 'BOAT'", 0, SearchDirectionEnum.adSearchForward, 1);
											if (!rsPacks.EOF)
											{
												mclsXSet.LOBFilter = "BOAT";
											}
											else
											{
												bProcess = false;
											}
											break;
										case "4":
											rsPacks.Find("LobCd = 'DFIRE'", 0, SearchDirectionEnum.adSearchForward, 1);
											if (!rsPacks.EOF)
											{
												mclsXSet.LOBFilter = "DFIRE";
											}
											else
											{
												bProcess = false;
											}
											break;
										case "5":
											rsPacks.Find("LobCd = 'INMRP'", 0, SearchDirectionEnum.adSearchForward, 1);
											if (!rsPacks.EOF)
											{
												mclsXSet.LOBFilter = "INMRP";
											}
											else
											{
												bProcess = false;
											}
											break;
										case "6":
											rsPacks.Find("LobCd = 'PUMBR'", 0, SearchDirectionEnum.adSearchForward, 1);
											if (!rsPacks.EOF)
											{
												mclsXSet.LOBFilter = "PUMBR";
											}
											else
											{
												bProcess = false;
											}
											break;

									}//== KEEP AT END
									rsPacks = null;
								}
								else if ((mclsXSet.LOB == "PPKGE") && (rsAL3Group.Fields["ID"].Value.ToString().Length == 3))
								{
									// Three-character IDs are package-level groups and use the
									// package LOB itself as the filter.
									mclsXSet.LOBFilter = "PPKGE";
								}
								//== Auto is unaffected
								else if (mclsXSet.LOB == "HOME" || mclsXSet.LOB == "MHOME")
								{
									// Home policies route these groups to INMRP or BOAT data; the
									// filter is set back to the LOB after DumpNode, and any other
									// group keeps the current filter.
									switch (rsAL3Group.Fields["Group"].Value.ToString())
									{
										case "5PPS":
										case "RMKM":
											mclsXSet.LOBFilter = "INMRP";
											break;
										case "6WAL":
										case "5DRV":
										case "6PDR":
										case "RMKB":
										case "APTQ":
										case "APTX":
										case "APTY":
											mclsXSet.LOBFilter = "BOAT";
											break;
									} //== KEEP AT END
								}
								else if (mclsXSet.LOB == "BOP" && rsAL3Group.Fields["ID"].Value.ToString().Length == 4)
								{
									// Business-owner IDs of four characters split the same way: a
									// first character of 1 selects BOPPR and 2 selects BOPGL,
									// while other digits keep the current filter.
									var rsPacks = mclsXSet.PackageNode().Clone(LockTypeEnum.adLockUnspecified);
									switch (rsAL3Group.Fields["ID"].Value.ToString().Substring(0, 1))
									{
										case "1":
											rsPacks.Find("LobCd = 'BOPPR'", 0, SearchDirectionEnum.adSearchForward, 1);
											if (!rsPacks.EOF)
											{
												mclsXSet.LOBFilter = "BOPPR";
											}
											else
											{
												bProcess = false;
											}
											break;
										case "2":
											rsPacks.Find("LobCd = 'BOPGL'", 0, SearchDirectionEnum.adSearchForward, 1);
											if (!rsPacks.EOF)
											{
												mclsXSet.LOBFilter = "BOPGL";
											}
											else
											{
												bProcess = false;
											}
											break;
									} //== KEEP AT END
								}
								else if ((mclsXSet.LOB == "BOP") && (rsAL3Group.Fields["ID"].Value.ToString().Length == 3))
								{
									mclsXSet.LOBFilter = "BOP";
								}
								else if ((mclsXSet.LOB == "CPKGE") && (rsAL3Group.Fields["ID"].Value.ToString().Length == 4))
								{
									//== Selected component is numeric
									var rsPacks = mclsXSet.PackageNode().Clone(LockTypeEnum.adLockUnspecified); //PackageNode()
									// Commercial package IDs are parsed as numbers and divided by
									// 1000 with integer division, e.g. 3120 / 1000 = 3 selects
									// PROP; a quotient outside 1 to 8 keeps the current filter,
									// and a non-numeric ID throws here.
									switch (Convert.ToInt32(rsAL3Group.Fields["ID"].Value) / 1000)
									{
										case 1:
											rsPacks.Find("LobCd = 'AUTOB'", 0, SearchDirectionEnum.adSearchForward, 1);
											if (!rsPacks.EOF)
											{
												mclsXSet.LOBFilter = "AUTOB";
											}
											else
											{
												bProcess = false;
											}
											break;
										case 2:
											rsPacks.Find("LobCd = 'CGL'", 0, SearchDirectionEnum.adSearchForward, 1);
											if (!rsPacks.EOF)
											{
												mclsXSet.LOBFilter = "CGL";
											}
											else
											{
												bProcess = false;
											}
											break;
										case 3:
											rsPacks.Find("LobCd = 'PROP'", 0, SearchDirectionEnum.adSearchForward, 1);
											if (!rsPacks.EOF)
											{
												mclsXSet.LOBFilter = "PROP";
											}
											else
											{
												bProcess = false;
											}
											break;
										case 4:
											rsPacks.Find("LobCd = 'WORK'", 0, SearchDirectionEnum.adSearchForward, 1);
											if (!rsPacks.EOF)
											{
												mclsXSet.LOBFilter = "WORK";
											}
											else
											{
												bProcess = false;
											}
											break;
										case 5:
											rsPacks.Find("LobCd = 'CUMBR'", 0, SearchDirectionEnum.adSearchForward, 1);
											if (!rsPacks.EOF)
											{
												mclsXSet.LOBFilter = "CUMBR";
											}
											else
											{
												bProcess = false;
											}
											break;
										case 6:
											rsPacks.Find("LobCd = 'CRIM'", 0, SearchDirectionEnum.adSearchForward, 1);
											if (!rsPacks.EOF)
											{
												mclsXSet.LOBFilter = "CRIM";
											}
											else
											{
												bProcess = false;
											}
											break;
										case 7:
											rsPacks.Find("LobCd = 'CONTR'", 0, SearchDirectionEnum.adSearchForward, 1);
											if (!rsPacks.EOF)
											{
												mclsXSet.LOBFilter = "CONTR";
											}
											else
											{
												bProcess = false;
											}
											break;
										case 8:
											rsPacks.Find("LobCd = 'EDP'", 0, SearchDirectionEnum.adSearchForward, 1);
											if (!rsPacks.EOF)
											{
												mclsXSet.LOBFilter = "EDP";
											}
											else
											{
												bProcess = false;
											}
											break;
									} //== KEEP AT END
								}
								else if ((mclsXSet.LOB == "CPKGE") && (rsAL3Group.Fields["ID"].Value.ToString().Length == 3))
								{
									mclsXSet.LOBFilter = "CPKGE";
								}
								else
								{
									// Every other LOB, auto included, filters on itself.
									mclsXSet.LOBFilter = mclsXSet.LOB;
								}
								if (bProcess)
								{

									// A non-empty Filter field takes precedence over ProcType and
									// the group code: the group record is created once and
									// ProcessXLink runs once per ';'-separated filter.
									if (((rsAL3Group.Fields["Filter"].Value.ToString()) ?? "") != "")
									{
										if (rsAL3Group.Fields["Filter"].Value == null)
										{
											iMax = 0;
										}
										else
										{
											// E.g. "A;B;C" splits into three elements, so iMax is
											// 2 and the loop below runs for indexes 0, 1 and 2.
											aFilters = rsAL3Group.Fields["Filter"].Value.ToString().Split(';');
											iMax = ((Array)aFilters).GetUpperBound(0);
										}
										//=== Put the group name in the AL3
										oQueue.AL3ID =
											mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).XSetID);

										//=== Common filter, multiple fields, and always process AL3ID to be sure no AL3 group is missed in a group.
										//=== Only works for XLINKs.

										for (var i = 0; i <= iMax; i++)
										{
											// Link and current nodes are empty here, so each call
											// is constrained only by its filter string; all the
											// calls share the same queue and AL3 record.
											ProcessXLink("", "", "", "" + ((Array)aFilters).GetValue(i), ref mrsConfig,
												ref mclsXSet, ref mclsAL3, ref oQueue, false, ref colXSets, "",
												"" + rsAL3Group.Fields["Level"].Value, "" + rsAL3Group.Fields["Group"].Value,
												(bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
										}
									}
									//=== Figure out from the XSet to create the LOB/Claim unit/package units
									else if (rsAL3Group.Fields["ProcType"].Value != null && rsAL3Group.Fields["ProcType"].Value.ToString() != "" && (int)rsAL3Group.Fields["ProcType"].Value < 2)
									{

										//=== Pass the group name to the functions
										sCommand = "" + rsAL3Group.Fields["group"].Value;
										sNodeRef = "";
										// Most cases create the group's AL3 record with AddNew
										// under the parent's AL3ID and then pick the XSet node,
										// extra condition and XOR filter the helper gets. The
										// parent's AL3ID is tested for group codes with
										// IndexOf(...) > 0, so a code found only at position 0
										// does not count.
										switch (sCommand)
										{
											case "6CVA":
												//--- Create LOB and link to policy
												Process6CVA(currnode, ref mclsXSet, ref mclsAL3, ref mrsConfig,
													((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, ""
													+ rsAL3Group.Fields["Level"].Value, ref oCodeList);
												break;
											case "6CVH":
												//--- Create the AL3ID, under the LOB, directly below hpobject.
												Process6CVH(currnode, ref mclsXSet, ref mclsAL3, ref mrsConfig, ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, ""
													+ rsAL3Group.Fields["Level"].Value, ref oCodeList);
												break;
											case "5CVG":
												//--- Create a claim unit, i.e. directly in HOTORT: Link for each Location
												sAL3Data = ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												// Under a 5BPI parent the current node becomes the
												// XSet's LOBFilterID instead of the value RelType
												// gave.
												if ((sAL3Data.IndexOf(@"5BPI", 0) > 0))
												{
													currnode = "" + mclsXSet.LOBFilterID;
												}
												Process5CVG(currnode, ref mclsXSet, ref mclsAL3, ref mrsConfig,
													((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, ""
													+ rsAL3Group.Fields["Level"].Value, ref oCodeList);

												break;
											case "5UQG": //=== Coverage, repeats directly below claim unit
												sAL3Data = ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												if ((sAL3Data.IndexOf(@"5BPI", 0) > 0))
												{
													currnode = "" + mclsXSet.LOBFilterID;
												}


												Process5UQG(currnode, ref mclsXSet, ref mclsAL3, ref mrsConfig, ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, ref oCodeList, "" + rsAL3Group.Fields["Level"].Value);
												break;

											case "6GPC":
											case "6GUW":
												// The question/answer helper gets a filter on this
												// group's own code, e.g. GroupID = '6GPC'.
												sFilter = "GroupID = '" + sCommand + "'";
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												if ((sAL3Data.IndexOf(@"5BPI", 0) > 0))
												{
													currnode = "" + mclsXSet.LOBFilterID;
												}

												ProcessQuestionAnswer(sCommand, currnode, ref mclsXSet, ref mclsAL3, ref mrsConfig, ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, oCodeList, ""
													+ rsAL3Group.Fields["Level"].Value, sFilter);
												break;
											case "6WCT":
												sFilter = "GroupID = '" + sCommand + "'";
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;

												// Uses currnode as RelType set it; unlike the
												// neighbouring cases there is no 5BPI substitution
												// here.
												ProcessIncludeExcludeState(sCommand, currnode, ref mclsXSet, ref mclsAL3, ref mrsConfig,
													((CQueue)colProcessing.Item((iQueueItem - 1).ToString()))
													.AL3ID, ref oCodeList, ""
													+ rsAL3Group.Fields["Level"].Value, sFilter);
												break;
											case "CIAI":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												if ((sAL3Data.IndexOf(@"5BPI", 0) > 0))
												{
													currnode = "" + mclsXSet.LOBFilterID;
												}
												sFilter = " XOR = NULL";
												// CIAI is written in two passes under the same
												// parent id: first the XLink rows whose XOR is null,
												// then the question/answer rows tagged QA for this
												// group.
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												ProcessXLink(linknode, currnode, "", sFilter, ref mrsConfig, ref mclsXSet, ref mclsAL3,
													ref oQueue, false, ref colXSets, sAL3Data, ""
													+ rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												sFilter = "GroupID = '" + sCommand + "' AND XOR = 'QA'";
												if ((sAL3Data.IndexOf(@"5BPI", 0) > 0))
												{
													currnode = "" + mclsXSet.LOBFilterID;
												}
												ProcessQuestionAnswer(sCommand, currnode, ref mclsXSet, ref mclsAL3, ref mrsConfig, ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, oCodeList, ""
													+ rsAL3Group.Fields["Level"].Value, sFilter);
												break;
											case "6GIC":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												// A 6GIC under 5BPI or 5PIG clears the current node
												// for the XLink pass; the QA pass below then uses
												// LOBFilterID instead.
												if (sAL3Data.IndexOf(@"5BPI", 0) > 0 || sAL3Data.IndexOf(@"5PIG", 0) > 0)
												{
													currnode = "";
												}
												sFilter = " XOR = NULL";
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												ProcessXLink(linknode, currnode, "", sFilter, ref mrsConfig, ref mclsXSet, ref mclsAL3,
													ref oQueue, false, ref colXSets, sAL3Data, ""
													+ rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												// A current node of "0" skips the QA pass; an empty
												// node from the step above does not.
												if (currnode != "0")
												{
													sFilter = "GroupID = '" + sCommand + "' AND XOR = 'QA'";
													if (sAL3Data.IndexOf(@"5BPI", 0) > 0 || sAL3Data.IndexOf(@"5PIG", 0) > 0)
													{
														currnode = "" + mclsXSet.LOBFilterID;
													}
													ProcessQuestionAnswer(sCommand, currnode, ref mclsXSet, ref mclsAL3, ref mrsConfig, ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, oCodeList, ""
														+ rsAL3Group.Fields["Level"].Value, sFilter);
												}
												break;
											case "5CSI":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												sFilter = "GroupID = '" + sCommand + "' AND XOR = NULL";
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												ProcessXLink(linknode, currnode, "", sFilter, ref mrsConfig, ref mclsXSet, ref mclsAL3,
													ref oQueue, false, ref colXSets, sAL3Data, ""
													+ rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												// XLink is read only if ProcessXLink left one on the
												// queue; the value GetXSetField returns for xsetid
												// with argument 1 becomes the node for the CSR pass
												// of Process5CSI.
												if (oQueue.XLink != null)
												{
													currnode = oQueue.XLink.GetXSetField("xsetid", 1).ToString();
													sFilter = "GroupID = '" + sCommand + "' AND XOR = 'CSR'";
													Process5CSI(sCommand, currnode, ref mclsXSet, ref mclsAL3, ref mrsConfig,
														((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, ref oCodeList, ""
														+ rsAL3Group.Fields["Level"].Value, sFilter);
												}
												break;
											case "6GCM":
											case "AMME":
											case "APTA":
											case "APTD":
											case "DFAI":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												// currnode and sNodeRef are passed by ref, so
												// ProcessSingleGroup may change the variable it
												// receives; under 5BPI that variable is currnode,
												// which later groups then see.
												if (sAL3Data.IndexOf(@"5BPI") > 0)
												{
													currnode = "" + mclsXSet.LOBFilterID;
													ProcessSingleGroup(linknode, sPolicyNode, ref mclsXSet, ref mclsAL3, ref mrsConfig, ref oQueue,
														((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, ref colXSets, ""
														+ rsAL3Group.Fields["Level"].Value, "" + rsAL3Group.Fields["Group"].Value, ref oCodeList, ref currnode);
												}
												else
												{
													ProcessSingleGroup(linknode, sPolicyNode, ref mclsXSet, ref mclsAL3, ref mrsConfig, ref oQueue,
														((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, ref colXSets, ""
														+ rsAL3Group.Fields["Level"].Value, "" + rsAL3Group.Fields["Group"].Value, ref oCodeList, ref sNodeRef);
												}
												break;
											case "RMKB":
											case "RMKM":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												// Unlike the 5BPI tests this one uses == -1, so a
												// 6HRU anywhere in the parent id, even at position
												// 0, keeps the RelType node; otherwise LOBFilterID
												// is used.
												if (sAL3Data.IndexOf(@"6HRU", 0) == -1)
												{
													currnode = "" + mclsXSet.LOBFilterID;
												}
												ProcessXLink(linknode, currnode, "", "", ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												break;
											case "5FOR":
											case "SIAI":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												// A current node of "0" means no node: the record is
												// still created, but no XLink rows are written under
												// it.
												if ((!(currnode == "0")))
												{
													if ((sAL3Data.IndexOf(@"5BPI", 0) > 0))
													{
														currnode = "" + mclsXSet.LOBFilterID;
													}
													else if (sCommand == "5FOR" && sAL3Data.IndexOf(@"5LAG", 0) > 0)
													{
														try
														{
															// GetValue(0) takes the first location reference
															// only; if the lookup throws, the error is swallowed
															// and currnode keeps its previous value.
															currnode = "" + mclsXSet.QueryLocationRef(currnode, null).GetValue(0);
														}
														catch
														{ }
													}

													ProcessXLink(linknode, currnode, "", "", ref mrsConfig,
														ref mclsXSet, ref mclsAL3, ref oQueue, false, ref colXSets,
														sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
														+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												}
												break;

											case "5AOI":
											case "9AOI":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												if (sAL3Data.IndexOf(@"5LAG") > 0)
												{
													try
													{
														currnode = "" + mclsXSet.QueryLocationRef(currnode, null).GetValue(0);
													}
													catch
													{ }

												}
												else if ((sAL3Data.IndexOf(@"5BPI", 0) > 0))
												{
													currnode = "" + mclsXSet.LOBFilterID;
												}

												ProcessXLink(linknode, currnode, "", "", ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, ""
													+ rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												break;

											case "6PVH":
											case "5ISI":
											case "APGN":
											case "6PDR":
											case "6PIS":
												// These groups hang off the policy node recorded by
												// the 5BPI case, not off currnode; sNodeRef is reset
												// to empty before each switch.
												ProcessSingleGroup(linknode, sPolicyNode, ref mclsXSet, ref mclsAL3, ref mrsConfig, ref oQueue,
													((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, ref colXSets, ""
													+ rsAL3Group.Fields["Level"].Value, "" + rsAL3Group.Fields["Group"].Value, ref oCodeList, ref sNodeRef);
												break;
											case "APTB":
											case "6PUS":
											case "6WCU":
											case "BOPJ":
											case "BOPH":
												// Same helper as the case above, but rooted at the
												// RelType current node instead of the policy node.
												ProcessSingleGroup(linknode, currnode, ref mclsXSet, ref mclsAL3, ref mrsConfig, ref oQueue,
													((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, ref colXSets, ""
													+ rsAL3Group.Fields["Level"].Value, "" + rsAL3Group.Fields["Group"].Value, ref oCodeList, ref sNodeRef);
												break;
											case "APHO":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												sFilter = " XOR = 'INS'";
												// Two passes under one AL3 record: rows tagged INS
												// from the link node, then DWELL rows where currnode
												// serves as link, current node and required
												// RefXSETID.
												ProcessXLink(linknode, currnode, "", sFilter, ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, ""
													+ rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												sFilter = " XOR = 'DWELL'";
												ProcessXLink(currnode, currnode, "RefXSETID=" + currnode, sFilter, ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, ""
													+ rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												break;
											case "CGLA":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												sFilter = " XOR = 'CPS'";
												// The CPS rows are written before the untagged ones,
												// so their output order follows this call order.
												ProcessXLink(linknode, currnode, "", sFilter, ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, ""
													+ rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												sFilter = " XOR = NULL";
												ProcessXLink(linknode, currnode, "", sFilter, ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, ""
													+ rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												break;
											case "6CPO":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												sFilter = " XOR = NULL";
												ProcessXLink(linknode, currnode, "", sFilter, ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, ""
													+ rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												if (sAL3Data.IndexOf(@"5BPI") > 0)
												{
													currnode = "" + mclsXSet.LOBFilterID;
												}
												sFilter = " XOR = 'QA'";
												ProcessXLink(linknode, currnode, "", sFilter, ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, ""
													+ rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												break;
											case "5BPI":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												ProcessSingleGroup(linknode, sPolicyNode, ref mclsXSet, ref mclsAL3, ref mrsConfig, ref oQueue,
													((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, ref colXSets, ""
													+ rsAL3Group.Fields["Level"].Value, "" + rsAL3Group.Fields["Group"].Value, ref oCodeList, ref sNodeRef);
												// Records the XSetID left on the queue after
												// ProcessSingleGroup so later policy-level groups
												// can use it; groups processed before 5BPI see an
												// empty policy node.
												sPolicyNode = "" + oQueue.XSetID;
												break;
											// 2ACI writes nothing on its first visit.
											case "2ACI":
												break;
											case "APTT":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												// APTT writes its PSQ rows from the RelType nodes,
												// then its POL rows from the policy node, using
												// LOBFilterID as the current node when the parent is
												// a 5BPI group.
												ProcessAPTT(linknode, currnode, "", "XOR='PSQ'", ref mrsConfig, ref mclsXSet, ref mclsAL3,
													ref oQueue, false, ref colXSets, sAL3Data, ""
													+ rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												if (sAL3Data.IndexOf(@"5BPI") > 0)
												{
													currnode = "" + mclsXSet.LOBFilterID;
													ProcessAPTT(sPolicyNode, currnode, "", "XOR='POL'", ref mrsConfig, ref mclsXSet, ref mclsAL3,
														ref oQueue, false, ref colXSets, sAL3Data, ""
														+ rsAL3Group.Fields["Level"].Value, ""
														+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												}
												else
												{
													ProcessAPTT(sPolicyNode, sPolicyNode, "", "XOR='POL'", ref mrsConfig, ref mclsXSet, ref mclsAL3,
														ref oQueue, false, ref colXSets, sAL3Data, ""
														+ rsAL3Group.Fields["Level"].Value, ""
														+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												}
												break;
											case "APTQ":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												ProcessAPT(linknode, currnode, "", "", ref mrsConfig, ref mclsXSet, ref mclsAL3,
													ref oQueue, false, ref colXSets, sAL3Data, ""
													+ rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												break;
											case "APTX":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												ProcessAPTX(linknode, currnode, "", "", ref mrsConfig, ref mclsXSet, ref mclsAL3,
													ref oQueue, false, ref colXSets, sAL3Data, ""
													+ rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												break;
											case "5PUL":
												// b5PULDone is never reset inside CreateOutput, so
												// later 5PUL rows reached through this case are
												// skipped; the IDRef branch handles 5PUL separately
												// and does not check this flag.
												if (!b5PULDone)
												{
													sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
													oQueue.AL3ID =
														mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
													ProcessXLink(linknode, currnode, "", "", ref mrsConfig, ref mclsXSet,
														ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
														+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
													b5PULDone = true;
												}
												break;
											case "6CAS":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												Process6CAS(currnode, ref mclsXSet, ref mclsAL3, ref mrsConfig,
													((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, ""
													+ rsAL3Group.Fields["Level"].Value, oCodeList);
												break;
											case "5GNA":
											case "6COM":
												sAL3Data = (((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID);
												// A 6COM under 5SNG moves the current node into the
												// link slot and clears the current node.
												if ((sAL3Data.IndexOf(@"5SNG", 0) > 0 && sCommand == "6COM"))
												{
													linknode = currnode;
													currnode = "";
												}
												//=== restrict for incoming/outgoing calls
												sFilter = "";
												// The grandparent's AL3ID decides this first test:
												// under a 5BIS or 5ISI grandparent only evening
												// phones, fax, email and web entries are written.
												if ((sCommand == "6COM" && (((CQueue)colProcessing.Item((iQueueItem - 2).ToString())).AL3ID.IndexOf("5BIS", 0) > 0 || ((CQueue)colProcessing.Item((iQueueItem - 2).ToString())).AL3ID.IndexOf("5ISI", 0) > 0)))
												{
													sFilter =
@"(CommunicationTcd = 'Phone' AND CommunicationUseCd = 'Eve') OR (CommunicationTcd = 'Fax') OR (CommunicationTcd = 'EMail') OR (CommunicationTcd = 'Web')";
												}
												else if ((sCommand == "6COM" && sAL3Data.IndexOf("5AOI") > 0))
												{
													try
													{
														// Under 5AOI the first NameInfo child of the node
														// becomes the current node; a failure leaves
														// currnode unchanged.
														currnode = mclsXSet.ChildRow(currnode, "NameInfo", 0, "")[0].Value.ToString();
													}
													catch
													{ }
												}
												else if ((sCommand == "6COM" && sAL3Data.IndexOf("5BIS") > 0))
												{
													sFilter =
@"(CommunicationTcd = 'Phone' AND CommunicationUseCd = 'Eve') OR (CommunicationTcd = 'Fax') OR (CommunicationTcd = 'EMail') OR (CommunicationTcd = 'Web')";
													// This lookup has no try block, so if ChildRow or
													// its [0] lookup throws, the exception leaves
													// CreateOutput.
													currnode = mclsXSet.ChildRow(currnode, "NameInfo", 0, "SupplementaryNameCd = NULL")[0].Value.ToString();
												}
												// A parent AL3ID that is empty or only spaces, such
												// as the ten-space root value, skips
												// Process5ISIChild.
												if (((sAL3Data.Trim()).Length > 0))
												{
													Process5ISIChild(linknode, currnode, sFilter, "", ref mrsConfig,
														ref mclsXSet, ref mclsAL3, ref oQueue, false, ref colXSets,
														sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
														+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												}
												break;
											case "5PIG":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);

												// Only package rows whose LobCD equals the current
												// LOBFilter are taken, e.g. LobCD='HOME' after a
												// package component selected HOME.
												ProcessXLink(linknode, currnode, "LobCD='" + mclsXSet.LOBFilter + "'", "", ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, "" + rsAL3Group.Fields["Level"].Value, "" + rsAL3Group.Fields["Group"].Value,
													(bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);

												break;
											case "CIPI":
											case "6CPN":
											case "6PUR":
											case "6PSL":
											case "6PSR":
											case "BOPD":
											case "HCAR":
												// These groups take the grandparent's XSetID as
												// current node and require XSETID to equal the
												// parent's, overriding whatever RelType chose.
												currnode = "" + ((CQueue)colProcessing.Item((iQueueItem - 2).ToString())).XSetID;
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;

												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);

												ProcessXLink(linknode, currnode, "XSETID=" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).XSetID, "", ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets,
													sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												break;
											case "6PTI":
												if (currnode != "0")
												{
													// The current node is replaced by the XSETID of the
													// CommlSubLocation whose RefXSETID is the old node.
													currnode = "" + mclsXSet.Node("CommlSubLocation", "RefXSETID = " + currnode).Fields["XSETID"].Value;

													sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
													oQueue.AL3ID =
														mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);

													ProcessXLink(linknode, currnode, "", "", ref mrsConfig, ref mclsXSet, ref mclsAL3,
														ref oQueue, false, ref colXSets, sAL3Data, ""
														+ rsAL3Group.Fields["Level"].Value, ""
														+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												}
												break;
											case "6SPI":
												sFilter = " XOR = 'SPI'";
												// The parent's XSetID replaces the RelType node
												// unless the parent is a 5BPI group, in which case
												// LOBFilterID wins; both the SPI and the QA pass use
												// the result.
												currnode = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).XSetID;
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												if (sAL3Data.IndexOf(@"5BPI") > 0)
												{
													currnode = "" + mclsXSet.LOBFilterID;
												}
												ProcessXLink(linknode, currnode, "", sFilter, ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, ""
													+ rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value,
													(bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												sFilter = "GroupID = '" + sCommand + "' AND XOR = 'QA'";
												ProcessQuestionAnswer(sCommand, currnode, ref mclsXSet, ref mclsAL3, ref mrsConfig, ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, oCodeList, ""
													+ rsAL3Group.Fields["Level"].Value, sFilter);
												break;
											case "BOPS":
												sFilter = " XOR = 'CSL'";
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												// The CSL rows must reference the parent's XSetID;
												// the QA pass that follows is rooted at that same
												// XSetID.
												ProcessXLink(linknode, currnode, "RefXSETID=" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).XSetID, sFilter, ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, ""
													+ rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value,
													(bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												sFilter = "GroupID = '" + sCommand + "' AND XOR = 'QA'";
												currnode = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).XSetID;
												ProcessQuestionAnswer(sCommand, currnode, ref mclsXSet, ref mclsAL3, ref mrsConfig, ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, oCodeList, ""
													+ rsAL3Group.Fields["Level"].Value, sFilter);
												break;
											case "5GIG":
											case "APTM":
											case "SMRE":
											case "6GSU":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												if ((sAL3Data.IndexOf(@"5BPI") > 0))
												{
													currnode = "" + mclsXSet.LOBFilterID;
												}
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);

												ProcessXLink(linknode, currnode, "", "", ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												break;
											case "5ATT":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												sPriorAL3 = mclsXSet.LOBFilter;
												// Takes four characters from offset 2 of the
												// parent's AL3ID as its group code, so that id must
												// be at least six characters long; e.g. a parent id
												// whose characters at offsets 2 to 5 are 6WAL
												// switches LOBFilter to BOAT for this group.
												sIDLOB = sAL3Data.Substring(2, 4);

												switch (sIDLOB)
												{
													case "6HRU":
														mclsXSet.LOBFilter = mclsXSet.LOB;
														break;
													case "6WAL":
														mclsXSet.LOBFilter = "BOAT";
														break;
													case "5PPS":
														mclsXSet.LOBFilter = "INMRP";
														break;
												} //=== KEEP AT END

												// The run counter restarts whenever the parent group
												// code differs from the previous 5ATT's, so parents
												// 6HRU, 6HRU, 6WAL give counts 1, 2, 1 and the first
												// and third are written.
												if ((sPriorLOB != sIDLOB || sPriorLOB.Length == 0 && sIDLOB.Length == 0))
												{
													mlTotalOccurences = 0;
												}

												mlTotalOccurences = mlTotalOccurences + 1;
												// Only the first 5ATT of a run is written. With a
												// HOME filter and a parent code outside 6HRU, 6WAL
												// and 5PPS, nothing is written and the counter goes
												// back to 0, so the next 5ATT is considered anew.
												if (mlTotalOccurences <= 1)
												{
													if (mclsXSet.LOBFilter == "HOME" && "6HRU,6WAL,5PPS".IndexOf(sIDLOB, 0) == -1)
													{
														mlTotalOccurences = 0;
													}
													else
													{
														oQueue.AL3ID =
															mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
														ProcessXLink(linknode, currnode, "", "", ref mrsConfig, ref mclsXSet,
															ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
															+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
													}
												}

												sPriorLOB = sIDLOB;
												// LOBFilter is restored whether or not a record was
												// written, so the temporary switch above never
												// carries over to the next group.
												mclsXSet.LOBFilter = sPriorAL3;
												break;
											case "9BIS":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
														mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), "");
												ProcessXLink(linknode, currnode, "", "", ref mrsConfig, ref mclsXSet,
														ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
														+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												break;
											case "5NID":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												// Under a 5BIS parent the node saved by the 5BIS
												// case replaces currnode and the link is cleared; if
												// no 5BIS has been seen, iLOBObj is still 0 and
												// currnode becomes "0".
												if (sAL3Data.IndexOf(@"5BIS") > 0)
												{
													currnode = "" + iLOBObj;
													linknode = "";
												}

												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												ProcessXLink(linknode, currnode, "", "", ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												break;
											case "6GLC":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												if ((sAL3Data.IndexOf(@"5BPI") > 0))
												{
													currnode = "" + mclsXSet.LOBFilterID;
												}
												else if ((sAL3Data.IndexOf(@"5LAG") > 0))
												{
													try
													{
														currnode = "" + mclsXSet.QueryLocationRef(currnode, null).GetValue(0);
													}
													catch
													{ }
												}

												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);

												ProcessXLink(linknode, currnode, "", "", ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												break;
											case "5PPH":
											case "5OIC":
											case "6WCI":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												// These groups always use LOBFilterID as the current
												// node, regardless of RelType.
												currnode = "" + mclsXSet.LOBFilterID;
												oQueue.AL3ID =
														mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												ProcessXLink(linknode, currnode, "", "", ref mrsConfig, ref mclsXSet,
														ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
														+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												break;
											case "APTC":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												currnode = "" + mclsXSet.LOBFilterID;
												// APTC is written only when the active filter is
												// AUTOP; otherwise the row produces no record.
												if (mclsXSet.LOBFilter == "AUTOP")
												{
													oQueue.AL3ID =
														mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
													ProcessXLink(linknode, currnode, "", "", ref mrsConfig, ref mclsXSet,
														ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
														+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												}
												break;
											case "5LAG":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												if (mclsXSet.LOBType == "C")
												{
													// For commercial XSets a BOPGL filter clears both
													// nodes and other filters use the parent's XSetID;
													// personal XSets keep the RelType nodes.
													if (mclsXSet.LOBFilter == "BOPGL")
													{
														currnode = "";
														linknode = "";
													}
													else
													{
														currnode = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).XSetID;
													}
													oQueue.AL3ID =
														mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
													ProcessXLink(linknode, currnode, "", "", ref mrsConfig, ref mclsXSet,
														ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
														+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												}
												else
												{
													oQueue.AL3ID =
														mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
													ProcessXLink(linknode, currnode, "", "", ref mrsConfig, ref mclsXSet,
														ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
														+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												}
												break;
											case "5REP":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												// The link node serves as link, current node and
												// required RefXSETID for 5REP.
												ProcessXLink(linknode, linknode, "RefXSETID=" + linknode, "", ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												break;
											case "6CUL":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												if ((sAL3Data.IndexOf(@"5LAG") > 0))
												{
													//=== Get the XSet dwelling information.  Take record 0, so it may be the incorrect one.
													try
													{
														currnode = "" + mclsXSet.QueryLocationRef(currnode, null).GetValue(0);
													}
													catch
													{ }

												}
												else if ((sAL3Data.IndexOf(@"5BPI") > 0))
												{
													currnode = "" + mclsXSet.LOBFilterID;
												}

												ProcessXLink(linknode, currnode, "RefXSETID=" + currnode, "", ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												break;
											case "6VIO":
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);

												// The parent's CompanyDrvNo field becomes a
												// CompanyDrvId condition, and the rows are taken
												// under the policy node rather than currnode.
												ProcessXLink(linknode, sPolicyNode, "CompanyDrvId=" + mclsXSet.Field("" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).XSetID, "CompanyDrvNo").Value.ToString(), "", ref mrsConfig,
													ref mclsXSet, ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data, "" + rsAL3Group.Fields["Level"].Value,
													"" + rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												break;
											default:
												// A 5LHG whose parent group is 5BIS is rooted at the
												// policy XSETID from GetPolicyXSETID.
												if ((rsAL3Group.Fields["Group"].Value.ToString() == "5LHG"))
												{
													if ((rsAL3Group.Fields["Parent_GroupName"].Value.ToString() == "5BIS"))
													{
														var xsetid = MMain.GetPolicyXSETID(mclsXSet);
														currnode = "" + xsetid;
													}
												}
												sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
												oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
												// Errors from ProcessXLink in the default case are
												// swallowed, so a failing group still leaves its AL3
												// record and the walk continues.
												try
												{
													ProcessXLink(linknode, currnode, "", "", ref mrsConfig, ref mclsXSet,
													ref mclsAL3, ref oQueue, false, ref colXSets, sAL3Data,
													"" + rsAL3Group.Fields["Level"].Value, ""
													+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
												}
												catch
												{ }
												// The XLink read here is set only if ProcessXLink
												// reached it; a null XLink makes this line throw,
												// which the outer catch passes on to the caller.
												if (sCommand == "5BIS")
												{
													// The value GetXSetField returns for xsetid with
													// argument 2 is kept for 5NID groups under 5BIS and
													// must convert to an int.
													iLOBObj =
														Convert.ToInt32(oQueue.XLink.GetXSetField("xsetid", 2));
												}
												break;
										}

									}
									else
									{
										// Rows that reach this branch iterate IDRef rows instead
										// of XLink rows; the clone gives this queue its own cursor
										// and filter over the IDRef node.
										oQueue.IDRef =
											mclsXSet.Node("IDRef", "").Clone(LockTypeEnum.adLockUnspecified);
										var sIDXSet = "";
										if ((rsAL3Group.Fields["group"].Value.ToString() == "5VEH"))
										{
											// For these object groups LOBFilter is reset to the
											// LOB unless the LOB is a package whose component
											// filter must stay in force.
											if (mclsXSet.LOB != "PPKGE")
											{
												mclsXSet.LOBFilter = mclsXSet.LOB;
											}
											try
											{
												sIDXSet = "" + mclsXSet.QueryLocationRef(currnode, null).GetValue(0);

												// If QueryLocationRef fails the filter matches no
												// rows, so no vehicles are taken for this node.
												oQueue.IDRef.Filter = "IDXSetID=" + sIDXSet + " AND IDRefNodeName='VehicleInfo'";
											}
											catch
											{
												oQueue.IDRef.Filter = "IDXSetID=0";
											}
										}
										else if ((rsAL3Group.Fields["group"].Value.ToString() == "5CAR"))
										{
											// With currnode "0" no filter is set on the clone, and
											// the EOF test below decides using whatever rows it
											// shows.
											if (currnode != "0")
											{
												if (mclsXSet.LOB != "PPKGE" && mclsXSet.LOB != "CPKGE")
												{
													mclsXSet.LOBFilter = mclsXSet.LOB;
												}
												try
												{
													sIDXSet = "" + mclsXSet.QueryLocationRef(currnode, null).GetValue(0);

													oQueue.IDRef.Filter = "IDXSetID=" + sIDXSet + " AND IDRefNodeName='CommlVehicle'";
												}
												catch
												{
													oQueue.IDRef.Filter = "IDXSetID=0";
												}
											}
										}
										else if ((rsAL3Group.Fields["group"].Value.ToString() == "5PPS"))
										{
											// 5PPS and 6WAL also keep the filter for home
											// policies, since the home switch earlier in the pass
											// already chose INMRP or BOAT for them.
											if (mclsXSet.LOB != "PPKGE" && mclsXSet.LOB != "HOME" && mclsXSet.LOB != "MHOME")
											{
												mclsXSet.LOBFilter = mclsXSet.LOB;
											}
											try
											{
												sIDXSet = "" + mclsXSet.QueryLocationRef(currnode, null).GetValue(0);

												oQueue.IDRef.Filter = "IDXSetID=" + sIDXSet + " AND IDRefNodeName='PropertySchedule'";
											}
											catch
											{
												oQueue.IDRef.Filter = "IDXSetID=0";
											}
										}
										else if ((rsAL3Group.Fields["group"].Value.ToString() == "6WAL"))
										{
											if (mclsXSet.LOB != "PPKGE" && mclsXSet.LOB != "HOME" && mclsXSet.LOB != "MHOME")
											{
												mclsXSet.LOBFilter = mclsXSet.LOB;
											}
											try
											{
												sIDXSet = "" + mclsXSet.QueryLocationRef(currnode, null).GetValue(0);

												oQueue.IDRef.Filter = "IDXSetID=" + sIDXSet + " AND IDRefNodeName='WaterCraft'";
											}
											catch
											{
												oQueue.IDRef.Filter = "IDXSetID=0";
											}
										}
										else if ((rsAL3Group.Fields["group"].Value.ToString() == "6HRU" || rsAL3Group.Fields["group"].Value.ToString() == "APTI"))
										{
											if ((mclsXSet.LOB != "PPKGE"))
											{
												mclsXSet.LOBFilter = mclsXSet.LOB;
											}
											try
											{
												sIDXSet = "" + mclsXSet.QueryLocationRef(currnode, null).GetValue(0);

												oQueue.IDRef.Filter = "IDXSetID=" + sIDXSet + " AND IDRefNodeName='Dwell'";
											}
											catch
											{
												oQueue.IDRef.Filter = "IDXSetID=0";
											}
										}
										else if ((rsAL3Group.Fields["group"].Value.ToString() == "RVEH"))
										{
											if (mclsXSet.LOB != "PPKGE")
											{
												mclsXSet.LOBFilter = mclsXSet.LOB;
											}
											try
											{
												sIDXSet = "" + mclsXSet.QueryLocationRef(currnode, null).GetValue(0);

												oQueue.IDRef.Filter = "IDXSetID=" + sIDXSet + " AND IDRefNodeName='RecVehicleInfo'";
											}
											catch
											{
												oQueue.IDRef.Filter = "IDXSetID=0";
											}
										}
										else if ((rsAL3Group.Fields["group"].Value.ToString() == "5PUL"))
										{
											if (mclsXSet.LOB != "PPKGE")
											{
												mclsXSet.LOBFilter = mclsXSet.LOB;
											}
											try
											{
												sIDXSet = "" + mclsXSet.QueryLocationRef(currnode, null).GetValue(0);

												oQueue.IDRef.Filter = "IDXSetID=" + sIDXSet + " AND IDRefNodeName='PersUmbrella'";
											}
											catch
											{
												oQueue.IDRef.Filter = "IDXSetID=0";
											}
										}
										else
										{
											// Other groups filter on the current node directly,
											// and an empty node falls back to IDXSetID=0.
											sIDXSet = "" + currnode;
											if ((sIDXSet.Length) > 0)
											{
												oQueue.IDRef.Filter = "IDXSetID=" + sIDXSet;
											}
											else
											{
												oQueue.IDRef.Filter = "IDXSetID=0";
											}
										}


										// A record is created only when the filtered IDRef has a
										// row; the queue keeps the IDRef so the repeat branch and
										// the pop logic can advance it.
										if (!(oQueue.IDRef.EOF))
										{
											switch (rsAL3Group.Fields["group"].Value.ToString())
											{
												case "5VEH":
												case "5PPS":
												case "RVEH":
												case "5PUL":
												case "5CAR":
													sAL3Data = "" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
													oQueue.AL3ID =
														mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
													// The current IDRef row's IDRefXSetID is the link
													// node; no current node or extra condition is
													// passed.
													ProcessXLink(""
														+ oQueue.IDRef.Fields["IDRefXSetID"].Value, "", "", "",
														ref mrsConfig,
														ref mclsXSet, ref mclsAL3, ref oQueue, false, ref colXSets,
														sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
														+ rsAL3Group.Fields["Group"].Value,
														(bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
													break;
												case "6HRU":
													sAL3Data = ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
													oQueue.AL3ID =
														mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
													ProcessXLink(""
														+ oQueue.IDRef.Fields["IDRefXSetID"].Value, "", "",
														"XOR=NULL", ref mrsConfig,
														ref mclsXSet, ref mclsAL3, ref oQueue, false, ref colXSets,
														sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
														+ rsAL3Group.Fields["Group"].Value,
														(bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);

													// Reads the entry at key iQueueItem, this group's
													// own queue, so the rating credits go under the 6HRU
													// record just created rather than under its parent.
													ProcessRCC(""
														+ ((CQueue)colProcessing.Item(iQueueItem.ToString())).XSetID, ref mclsXSet,
														ref mclsAL3, ref mrsConfig, ((CQueue)colProcessing.Item(iQueueItem.ToString())).AL3ID, ref oCodeList, "" + rsAL3Group.Fields["Level"].Value, "6HRU", "HRCC", "HomeRatingCredit");
													break;
												case "APTI":
													sAL3Data = ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
													oQueue.AL3ID =
														mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
													ProcessXLink(""
														+ oQueue.IDRef.Fields["IDRefXSetID"].Value, "", "",
														"XOR=NULL", ref mrsConfig,
														ref mclsXSet, ref mclsAL3, ref oQueue, false, ref colXSets,
														sAL3Data, "" + rsAL3Group.Fields["Level"].Value, ""
														+ rsAL3Group.Fields["Group"].Value,
														(bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
													break;
												case "6WAL":
													sAL3Data = ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
													oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
													ProcessXLink("" + oQueue.IDRef.Fields["IDRefXSetID"].Value,
														"", "", "XOR=NULL", ref mrsConfig, ref mclsXSet, ref mclsAL3,
														ref oQueue, false, ref colXSets, sAL3Data, ""
														+ rsAL3Group.Fields["Level"].Value, ""
														+ rsAL3Group.Fields["Group"].Value,
														(bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
													ProcessRCC(""
														+ ((CQueue)colProcessing.Item(iQueueItem.ToString())).XSetID, ref mclsXSet,
														ref mclsAL3, ref mrsConfig, ((CQueue)colProcessing.Item(iQueueItem.ToString())).AL3ID, ref oCodeList, "" + rsAL3Group.Fields["Level"].Value, "6WAL", "WRCC", "WatercraftEquipment");
													// After the watercraft, HOME policies switch the
													// filter to BOAT; the home reset after DumpNode sets
													// it back to the LOB.
													if (mclsXSet.LOB == "HOME")
													{
														mclsXSet.LOBFilter = "BOAT";
													}
													break;
											}

										}
									}//===End of !eof argument
								}

								// Runs on every first visit, even when bProcess is false, with
								// whatever node values and sAL3Data the row left; sAL3Data may
								// still hold a previous row's value.
								DumpNode(linknode, currnode, sAL3Data, ""
											+ rsAL3Group.Fields["Level"].Value, ""
											+ rsAL3Group.Fields["Group"].Value,
											rsAL3Group.Fields["Repeating"].Value.ToString());

								// Undoes the home-policy filter changes made for these groups so
								// the next row starts from the LOB again.
								if ((mclsXSet.LOB == "HOME" || mclsXSet.LOB == "MHOME"))
								{
									switch (rsAL3Group.Fields["Group"].Value.ToString())
									{
										case "5PPS":
										case "RMKM":
										case "5DRV":
										case "6PDR":
										case "RMKB":
										case "APTQ":
										case "APTX":
										case "APTY":
											mclsXSet.LOBFilter = "" + mclsXSet.LOB;
											break;
										case "6WAL":
											mclsXSet.LOBFilter = "" + mclsXSet.LOB;
											break;
									} //=== KEEP AT END
								}
							}
							else
							{
								//=== Create each item in IDRef
								//=== Figure out from the XSet to create the LOB/Claim unit/package units
								if (oQueue.ProcType < 2)
								{

									// Repeat visits reuse the node values and LOBFilter from the
									// last first visit; RelType and the LOB switches are not
									// re-run here.
									sCommand = "" + rsAL3Group.Fields["Group"].Value;
									switch (sCommand)
									{
										case "6CVA":
											//--- Create LOB and link to policy
											Process6CVA(currnode, ref mclsXSet, ref mclsAL3, ref mrsConfig,
												((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, ""
												+ rsAL3Group.Fields["Level"].Value, ref oCodeList);
											break;
										case "6CVH":
											//--- Create LOB and link to policy
											Process6CVH(currnode, ref mclsXSet, ref mclsAL3, ref mrsConfig,
												((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, ""
												+ rsAL3Group.Fields["Level"].Value, ref oCodeList);
											break;
										case "5CVG":
											//--- Create a claim unit, i.e. directly in HOTORT: Link for each Location
											sAL3Data = ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
											if ((sAL3Data.IndexOf(@"5BPI", 0) > 0))
											{
												currnode = "" + mclsXSet.LOBFilterID;
											}

											Process5CVG(currnode, ref mclsXSet, ref mclsAL3, ref mrsConfig,
												((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID, ""
												+ rsAL3Group.Fields["Level"].Value, ref oCodeList);
											break;
										case "CIPI":
										case "6CPN":
										case "6PUR":
										case "6PSL":
										case "6PSR":
										case "BOPD":
										case "BOPC":
											// Same as the first visit, plus BOPC; HCAR is not in
											// this list and falls to the default on repeats.
											currnode = "" + ((CQueue)colProcessing.Item((iQueueItem - 2).ToString())).XSetID;
											sAL3Data = ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
											oQueue.AL3ID = mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
											ProcessXLink(linknode, currnode, "XSETID=" + ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).XSetID, "",
												ref mrsConfig, ref mclsXSet, ref mclsAL3, ref oQueue, false, ref colXSets,
												sAL3Data, "" + rsAL3Group.Fields["Level"].Value, "" + rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);

											break;
										default:
											sAL3Data = ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
											oQueue.AL3ID =
												mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
											// This is the only ProcessXLink call in the method
											// that passes true for that flag; the first visit of
											// the same groups passes false.
											ProcessXLink(linknode, currnode, "", "", ref mrsConfig, ref mclsXSet,
												ref mclsAL3, ref oQueue, true, ref colXSets, sAL3Data, ""
												+ rsAL3Group.Fields["Level"].Value, ""
												+ rsAL3Group.Fields["Group"].Value, (bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
											break;
									}//== KEEP AT END
								}
								else
								{
									//=== The value will be the type to process, 5VEH, 5PPS or BPropPerilInd, etc.
									sCommand = "" + rsAL3Group.Fields["Group"].Value;
									switch (sCommand)
									{
										case "6WAL":
											sAL3Data = ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
											oQueue.AL3ID =
													mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
											// Repeated IDRef groups follow the queue's current
											// IDRef row, which the advance logic has already moved
											// forward.
											ProcessXLink(""
												+ oQueue.IDRef.Fields["IDRefXSetID"].Value, "", "", "XOR=NULL",
												ref mrsConfig,
												ref mclsXSet, ref mclsAL3, ref oQueue, false, ref colXSets,
												sAL3Data, ""
												+ rsAL3Group.Fields["Level"].Value, ""
												+ rsAL3Group.Fields["Group"].Value,
												(bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
											ProcessRCC(""
												+ ((CQueue)colProcessing.Item(iQueueItem.ToString())).XSetID, ref mclsXSet,
												ref mclsAL3, ref mrsConfig, ((CQueue)colProcessing.Item(iQueueItem.ToString())).AL3ID, ref oCodeList, "" + rsAL3Group.Fields["Level"].Value, "6WAL", "WRCC", "WatercraftEquipment");
											break;

										default:
											sAL3Data = ((CQueue)colProcessing.Item((iQueueItem - 1).ToString())).AL3ID;
											oQueue.AL3ID = mclsAL3.AddNew(rsAL3Group.Fields["Level"].Value.ToString() + rsAL3Group.Fields["Group"].Value.ToString(), sAL3Data);
											ProcessXLink(""
												+ oQueue.IDRef.Fields["IDRefXSetID"].Value, "", "", "",
												ref mrsConfig,
												ref mclsXSet, ref mclsAL3, ref oQueue, false, ref colXSets,
												sAL3Data, ""
												+ rsAL3Group.Fields["Level"].Value, ""
												+ rsAL3Group.Fields["Group"].Value,
												(bool)rsAL3Group.Fields["Repeating"].Value, ref oCodeList);
											break;
									}//== KEEP AT END
								}
							}
							// Both flags are cleared so the decision below starts fresh; bGetNext
							// is set again only when the current queue still has rows.
							bGetNext = false;
							bBreak = false;
							// A non-empty LC marks a row that opens a range of child groups, so a
							// new queue is pushed for the next row; its parent is the queue just
							// processed.
							if (((rsAL3Group.Fields["LC"].Value).ToString()) != "")
							{
								//=== new xlink or IDRef
								iQueueItem = iQueueItem + 1;
								oQueue = new CQueue();
								colProcessing.Add(oQueue, iQueueItem.ToString());
								rsAL3Group.MoveNext();
								if (rsAL3Group.EOF)
								{
									//== force exit from loop
									bEOF = true;
								}
								else
								{
									oQueue.IndexStart = Convert.ToInt32(rsAL3Group.Fields[0].Value);
									if (((rsAL3Group.Fields["LC"].Value).ToString()) == "")
									{
										// A row without LC gets a one-row range, so IndexEnd
										// equals its own first field.
										oQueue.IndexEnd = Convert.ToInt32(rsAL3Group.Fields[0].Value);
									}
									else
									{
										oQueue.IndexEnd = Convert.ToInt32(rsAL3Group.Fields["LC"].Value);
									}
									oQueue.ProcType = Convert.ToInt32(rsAL3Group.Fields["ProcType"].Value == null || rsAL3Group.Fields["ProcType"].Value.ToString() == "" ? 0 : rsAL3Group.Fields["ProcType"].Value);
								}
							}
							else if (iQueueItem == 1)
							{
								// A row without LC at the root level ends the walk after its own
								// pass.
								colProcessing.Remove(iQueueItem.ToString());
								bEOF = true;
							}
							else if (Convert.ToInt32(rsAL3Group.Fields["ProcType"].Value == null || rsAL3Group.Fields["ProcType"].Value.ToString() == "" ? 0 : rsAL3Group.Fields["ProcType"].Value) > 0 || Convert.ToInt32(rsAL3Group.Fields["ID"].Value) == oQueue.IndexEnd)
							{
								//--- Check to see if there are more members of the XLink collection
								if (oQueue.ProcType < 2)
								{
									// ProcType 0 or 1 queues advance their XLink; a missing XLink,
									// or one with BOF and EOF both true, leaves nothing to repeat.
									if (oQueue.XLink == null || (oQueue.XLink.BOF() && oQueue.XLink.EOF()))
									{
										bBreak = true;
									}
									else
									{
										oQueue.XLink.MoveNext();
										// The group is finished once its XLink is exhausted and
										// the row has reached the queue's IndexEnd; otherwise the
										// same row is visited again.
										if (oQueue.XLink.EOF() && Convert.ToInt32(rsAL3Group.Fields[0].Value) >= oQueue.IndexEnd)
										{
											bBreak = true;
										}
									}
								}
								else
								{
									// IDRef queues follow the same rule using the ADO EOF
									// property.
									if ((oQueue.IDRef.EOF))
									{
										bBreak = true;
									}
									else
									{
										oQueue.IDRef.MoveNext();
										if ((oQueue.IDRef.EOF) && Convert.ToInt32(rsAL3Group.Fields[0].Value) >= oQueue.IndexEnd)
										{
											bBreak = true;
										}
									}
								}


								//===
								if (bBreak)
								{
									//=== If one ID within a range of IDs needs to repeat only one is created
									//=== Remove the Queue item
									do
									{
										// Pops finished queues: each pass drops the top entry,
										// then stops at the first ancestor that still has work,
										// meaning rows left in its XLink or IDRef or a current row
										// below its IndexEnd. The root at key "1" is never removed
										// here.
										colProcessing.Remove(iQueueItem.ToString());
										iQueueItem = iQueueItem - 1;
										//=== Should never hit bottom, but prevent possible errors anyway
										if (iQueueItem == 1)
											break;
										if (((CQueue)colProcessing.Item(iQueueItem.ToString())).ProcType < 2)
										{
											if ((((CQueue)colProcessing.Item(iQueueItem.ToString())).XLink == null))
											{
											}
											else if (((CQueue)colProcessing.Item(iQueueItem.ToString())).XLink.RecordCount() == 0 && Convert.ToInt32(rsAL3Group.Fields[0].Value) < ((CQueue)colProcessing.Item(iQueueItem.ToString())).IndexEnd)
											{
												// An ancestor with an empty XLink still has work
												// while later sibling groups inside its range
												// remain, e.g. row 12 within a range ending at 14.
												break;
											}
											else if (((CQueue)colProcessing.Item(iQueueItem.ToString())).XLink.RecordCount() == 0)
											{

											}
											else if ((((CQueue)colProcessing.Item(iQueueItem.ToString())).XLink.AbsolutePosition != ((CQueue)colProcessing.Item(iQueueItem.ToString())).XLink.RecordCount()) && ((CQueue)colProcessing.Item(iQueueItem.ToString())).ProcType > 0 || Convert.ToInt32(rsAL3Group.Fields[0].Value) < ((CQueue)colProcessing.Item(iQueueItem.ToString())).IndexEnd)
											{
												// && binds tighter than ||, so this reads (rows left
												// and ProcType > 0) or (row below IndexEnd); either
												// keeps the ancestor.
												break;
											}
										}
										else
										{
											// An exhausted or empty IDRef lets the popping
											// continue to the next ancestor.
											if ((((CQueue)colProcessing.Item(iQueueItem.ToString())).IDRef.EOF))
											{
											}
											else if (((CQueue)colProcessing.Item(iQueueItem.ToString())).IDRef.RecordCount == 0)
											{

											}
											else if ((Convert.ToInt32(((CQueue)colProcessing.Item(iQueueItem.ToString())).IDRef.AbsolutePosition) != ((CQueue)colProcessing.Item(iQueueItem.ToString())).IDRef.RecordCount) && ((CQueue)colProcessing.Item(iQueueItem.ToString())).ProcType > 0 || Convert.ToInt32(rsAL3Group.Fields[0].Value) < ((CQueue)colProcessing.Item(iQueueItem.ToString())).IndexEnd)
											{
												break;
											}
										}

									} while ((true));

									// The surviving ancestor becomes the active queue.
									oQueue = (CQueue)colProcessing.Item(iQueueItem.ToString());

									// If that ancestor repeats and the current row is its
									// IndexEnd, its next XLink or IDRef row is taken and the group
									// recordset rewinds to the ancestor's first row; e.g. for
									// range 10 to 14, after row 14 the walk returns to ID=10 and
									// visits it again with bGetNext true.
									if (oQueue.ProcType > 0 && Convert.ToInt32(rsAL3Group.Fields[0].Value) == oQueue.IndexEnd)
									{
										if (oQueue.ProcType < 2)
										{
											oQueue.XLink.MoveNext();
										}
										else
										{
											oQueue.IDRef.MoveNext();
										}
										// Find with no start bookmark searches backward from the
										// current row, so the ancestor's first row, earlier in the
										// recordset, is found.
										rsAL3Group.Find("ID=" + oQueue.IndexStart, 0, SearchDirectionEnum.adSearchBackward);
										bGetNext = true;
									}
									else
									{
										//=== CREATE NEW QUEUE,Try to move to the next item

										iQueueItem = iQueueItem + 1;
										// Otherwise the walk moves on to the next row in a new
										// queue under the ancestor.
										oQueue = new CQueue();
										colProcessing.Add(oQueue, iQueueItem.ToString());
										rsAL3Group.MoveNext();
										if (rsAL3Group.EOF)
										{
											//== force exit from loop
											bEOF = true;
										}
										else
										{
											oQueue.IndexStart = Convert.ToInt32(rsAL3Group.Fields[0].Value);
											if (((rsAL3Group.Fields["LC"].Value).ToString()) == "")
											{
												oQueue.IndexEnd = Convert.ToInt32(rsAL3Group.Fields[0].Value);
											}
											else
											{
												oQueue.IndexEnd = Convert.ToInt32(rsAL3Group.Fields["LC"].Value);
											}
											oQueue.ProcType = Convert.ToInt32(rsAL3Group.Fields["ProcType"].Value == null || rsAL3Group.Fields["ProcType"].Value.ToString() == "" ? 0 : rsAL3Group.Fields["ProcType"].Value);
										}
									}
								}
								else
								{
									// Rows remain in the queue, so the same row is repeated on the
									// next loop pass without moving rsAL3Group.
									bGetNext = true;
								}//== KEEP AT END
							}

						} while (!bEOF);

						//== Close all objects
						ProcessCUCompanyUnique(mrsConfig, mclsXSet, mclsAL3, ref oQueue);
						// ProcessCUCompanyUnique has just run with the queue active when the loop
						// ended; the stack and XSet list are released afterward.
						oQueue = null;
						colProcessing = null;
						colXSets = null;
					}
					catch (Exception)
					{
						// Rethrowing with throw keeps the original exception and stack, so
						// XSetToAL3 can still turn SQL errors into its combined message.
						throw;
					}

				} //CreateOutput
    }
}
