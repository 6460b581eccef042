using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using ObmeVo.Insurance.Policy.XSet;

namespace ObmeVo.Insurance.Policy
{
    /// <summary>
    /// Class that represents a doc that has properties that is an XSET Table.  For example
    /// Remark is a table of remarks by doc (i.e., InnerRemarks, OuterRemarks)
    /// 
    /// </summary>
    [DataContract]
    public class PolicyNode
    {
        /// <summary>
        /// Shared with every wrapper this node creates. All reads and additions go through it
        /// directly, not through a copy.
        /// </summary>
        [DataMember]
        protected XSetData xsetData;

        /// <summary>
        /// The XSetID of the record this node wraps. Every child lookup and link matches against
        /// it.
        /// </summary>
        [DataMember]
        protected Int32 baseXSetId;

        /// <summary>
        /// Construct a new node, using an existing XSET as the data.  No data is copied so careful not to modify the XSET
        /// from outside this object.
        /// </summary>
        /// <param name="xsetData"></param>
        protected internal PolicyNode(XSetData xsetData, Int32 baseXSetId)
        {
            // Stores the reference as given, so changes made elsewhere to the same XSetData show
            // up here, and rows added here show up there.
            this.xsetData = xsetData;
            this.baseXSetId = baseXSetId;
        }


        #region Node object members that are tables

        /// <summary>
        /// Cached group rows, filled lazily by the Get...Row methods. They are not data members, so
        /// a deserialized node starts with them null and looks them up again in the shared data.
        /// </summary>
        private AdditionalInterestsRow additionalInterestsRow;
        private CoveragesRow coveragesRow;
        private FormsRow formsRow;
        private QuestionAnswersRow questionAnswersRow;

        #endregion

        #region Object members that are tables

        /// <summary>
        /// Retrieve the XSET children XSETs that correspond to table AdditionalInterest.  Will be an empty list if no current
        /// children.  
        /// </summary>
        public IList<AdditionalInterest> GetAdditionalInterests()
        {
            // Always returns a new list, which is empty when nothing matches. Changing the list
            // does not add or remove rows in the table.
            List<AdditionalInterest> additionalInterestList = new List<AdditionalInterest>();

            XSetTable<AdditionalInterestRow> additionalInterestTable = xsetData.GetTable<AdditionalInterestRow>();
            // Matches on VRefXSETID, the field AddAdditionalInterest sets to this record, not on
            // ParentXSETID, which holds the group row's ID.
            IEnumerable<AdditionalInterestRow> additionalInterests = additionalInterestTable.Where(i => i.VRefXSETID == this.baseXSetId);
            foreach (AdditionalInterestRow curRow in additionalInterests)
            {
                // Each wrapper shares xsetData and locates its row by XSetID, so edits through it
                // change the shared data.
                AdditionalInterest additionalInterest = new AdditionalInterest(xsetData, curRow.XSetID);
                additionalInterestList.Add(additionalInterest);
            }
            return additionalInterestList;
        }

        /// <summary>
        /// Construct an XSET wrapper of type AdditionalInterest, 
        /// using a newly created XSET row associated with the child table AdditionalInterest.
        /// </summary>
        public AdditionalInterest AddAdditionalInterest()
        {
            XSetTable<AdditionalInterestRow> additionalInterestTable = xsetData.GetTable<AdditionalInterestRow>();
            AdditionalInterestRow additionalInterestRow = new AdditionalInterestRow();
            // Passing true means a group row is found or created, so its XSetID can be used as the
            // parent without a null check.
            AdditionalInterestsRow additionalInterestsRow = this.GetAdditionalInterestsRow(true);
            // An additional interest is linked twice: ParentXSETID points to the group row, and
            // VRefXSETID points to this record. GetAdditionalInterests filters on VRefXSETID only,
            // so an entry without it would not be listed.
            additionalInterestRow.ParentXSETID = additionalInterestsRow.XSetID;
            additionalInterestRow.VRefXSETID = this.baseXSetId;
            // The XSetID is read only after the row is added to the table, so the wrapper is built
            // from the ID the row holds once it is in the table.
            additionalInterestTable.Add(additionalInterestRow);
            AdditionalInterest additionalInterest = new AdditionalInterest(xsetData, additionalInterestRow.XSetID);
            return additionalInterest;
        }

        /// <summary>
        /// Retrieve the XSET children XSETs that correspond to table Attachment.  Will be an empty list if no current
        /// children.  
        /// </summary>
        public IList<Attachment> GetAttachments()
        {
            List<Attachment> attachmentList = new List<Attachment>();

            XSetTable<AttachmentRow> attachmentTable = xsetData.GetTable<AttachmentRow>();
            // Attachments have no group row and hang directly off this record through RefXSETID,
            // so the filter uses that field.
            IEnumerable<AttachmentRow> attachments = attachmentTable.Where(i => i.RefXSETID == this.baseXSetId);
            foreach (AttachmentRow curRow in attachments)
            {
                Attachment attachment = new Attachment(xsetData, curRow.XSetID);
                attachmentList.Add(attachment);
            }
            return attachmentList;
        }

        /// <summary>
        /// Construct an XSET wrapper of type Attachment, 
        /// using a newly created XSET row associated with the child table Attachment.
        /// </summary>
        public Attachment AddAttachment()
        {
            XSetTable<AttachmentRow> attachmentTable = xsetData.GetTable<AttachmentRow>();
            AttachmentRow attachmentRow = new AttachmentRow();
            // Unlike the grouped tables, no placeholder row is needed here. RefXSETID alone ties
            // the attachment to this record.
            attachmentRow.RefXSETID = this.baseXSetId;
            attachmentTable.Add(attachmentRow);
            Attachment attachment = new Attachment(xsetData, attachmentRow.XSetID);
            return attachment;
        }

        /// <summary>
        /// Retrieve the XSET children XSETs that correspond to table Communication.  Will be an empty list if no current
        /// children.  
        /// </summary>
        public IList<Communication> GetCommunications()
        {
            List<Communication> communicationList = new List<Communication>();

            XSetTable<CommunicationRow> communicationTable = xsetData.GetTable<CommunicationRow>();
            // Communications use ParentXSETID to point straight at this record, not at a group
            // row. This is the field AddCommunication sets.
            IEnumerable<CommunicationRow> communications = communicationTable.Where(i => i.ParentXSETID == this.baseXSetId);
            foreach (CommunicationRow curRow in communications)
            {
                Communication communication = new Communication(xsetData, curRow.XSetID);
                communicationList.Add(communication);
            }
            return communicationList;
        }

        /// <summary>
        /// Construct an XSET wrapper of type Communication, 
        /// using a newly created XSET row associated with the child table Communication.
        /// </summary>
        public Communication AddCommunication()
        {
            XSetTable<CommunicationRow> communicationTable = xsetData.GetTable<CommunicationRow>();
            CommunicationRow communicationRow = new CommunicationRow();
            // Set to the record itself, which keeps new communications visible to
            // GetCommunications.
            communicationRow.ParentXSETID = this.baseXSetId;
            communicationTable.Add(communicationRow);
            Communication communication = new Communication(xsetData, communicationRow.XSetID);
            return communication;
        }

        /// <summary>
        /// Retrieve the XSET children XSETs that correspond to table Coverage.  Will be an empty list if no current
        /// children.  
        /// </summary>
        public IList<Coverage> GetCoverages()
        {
            List<Coverage> coverageList = new List<Coverage>();

            XSetTable<CoverageRow> coverageTable = xsetData.GetTable<CoverageRow>();
            // Filtered on VRefXSETID, because ParentXSETID on a coverage holds the Coverages group
            // row's ID.
            IEnumerable<CoverageRow> coverages = coverageTable.Where(i => i.VRefXSETID == this.baseXSetId);
            foreach (CoverageRow curRow in coverages)
            {
                Coverage coverage = new Coverage(xsetData, curRow.XSetID);
                coverageList.Add(coverage);
            }
            return coverageList;
        }

        /// <summary>
        /// Construct an XSET wrapper of type Coverage, 
        /// using a newly created XSET row associated with the child table Coverage.
        /// </summary>
        public Coverage AddCoverage()
        {
            XSetTable<CoverageRow> coverageTable = xsetData.GetTable<CoverageRow>();
            CoverageRow coverageRow = new CoverageRow();
            // Creates the Coverages group row on the first added coverage if none exists yet.
            CoveragesRow coveragesRow = this.GetCoveragesRow(true);
            coverageRow.ParentXSETID = coveragesRow.XSetID;
            coverageRow.VRefXSETID = this.baseXSetId;
            coverageTable.Add(coverageRow);
            Coverage coverage = new Coverage(xsetData, coverageRow.XSetID);
            return coverage;
        }

        /// <summary>
        /// Retrieve the XSET children XSETs that correspond to table Form.  Will be an empty list if no current
        /// children.  
        /// </summary>
        public IList<Form> GetForms()
        {
            List<Form> formList = new List<Form>();

            XSetTable<FormRow> formTable = xsetData.GetTable<FormRow>();
            // Filtered on VRefXSETID, because ParentXSETID on a form holds the Forms group row's
            // ID.
            IEnumerable<FormRow> forms = formTable.Where(i => i.VRefXSETID == this.baseXSetId);
            foreach (FormRow curRow in forms)
            {
                Form form = new Form(xsetData, curRow.XSetID);
                formList.Add(form);
            }
            return formList;
        }

        /// <summary>
        /// Construct an XSET wrapper of type Form, 
        /// using a newly created XSET row associated with the child table Form.
        /// </summary>
        public Form AddForm()
        {
            XSetTable<FormRow> formTable = xsetData.GetTable<FormRow>();
            FormRow formRow = new FormRow();
            // Creates the Forms group row on the first added form if none exists yet.
            FormsRow formsRow = this.GetFormsRow(true);
            formRow.ParentXSETID = formsRow.XSetID;
            formRow.VRefXSETID = this.baseXSetId;
            formTable.Add(formRow);
            Form form = new Form(xsetData, formRow.XSetID);
            return form;
        }

        /// <summary>
        /// Retrieve the XSET children XSETs that correspond to table Remark.  Will be an empty list if no current
        /// children.  
        /// </summary>
        public IList<Remark> GetRemarks()
        {
            List<Remark> remarkList = new List<Remark>();

            XSetTable<RemarksRow> remarkTable = xsetData.GetTable<RemarksRow>();
            // Remarks link directly to this record through RefXSETID. No group row is involved.
            IEnumerable<RemarksRow> remarks = remarkTable.Where(i => i.RefXSETID == this.baseXSetId);
            foreach (RemarksRow curRow in remarks)
            {
                Remark remark = new Remark(xsetData, curRow.XSetID);
                remarkList.Add(remark);
            }
            return remarkList;
        }

        /// <summary>
        /// Construct an XSET wrapper of type Remark, 
        /// using a newly created XSET row associated with the child table Remark.
        /// </summary>
        public Remark AddRemark()
        {
            XSetTable<RemarksRow> remarkTable = xsetData.GetTable<RemarksRow>();
            RemarksRow remarkRow = new RemarksRow();
            // Must match the field filtered in GetRemarks, or the new remark would not be returned
            // by it.
            remarkRow.RefXSETID = this.baseXSetId;
            remarkTable.Add(remarkRow);
            Remark remark = new Remark(xsetData, remarkRow.XSetID);
            return remark;
        }

        /// <summary>
        /// Retrieve the XSET children XSETs that correspond to table QuestionAnswer.  Will be an empty list if no current
        /// children.  
        /// </summary>
        public IList<UnderwritingQuestion> GetUnderwritingQuestions()
        {
            List<UnderwritingQuestion> underwritingQuestionList = new List<UnderwritingQuestion>();

            XSetTable<QuestionAnswerRow> questionAnswerTable = xsetData.GetTable<QuestionAnswerRow>();
            // Filtered on VRefXSETID, because ParentXSETID on a question answer holds the
            // QuestionAnswers group row's ID.
            IEnumerable<QuestionAnswerRow> questionAnswers = questionAnswerTable.Where(i => i.VRefXSETID == this.baseXSetId);
            foreach (QuestionAnswerRow curRow in questionAnswers)
            {
                UnderwritingQuestion underwritingQuestion = new UnderwritingQuestion(xsetData, curRow.XSetID);
                underwritingQuestionList.Add(underwritingQuestion);
            }
            return underwritingQuestionList;
        }

        /// <summary>
        /// Construct an XSET wrapper of type UnderwritingQuestion, 
        /// using a newly created XSET row associated with the child table QuestionAnswer.
        /// </summary>
        public UnderwritingQuestion AddUnderwritingQuestion()
        {
            XSetTable<QuestionAnswerRow> questionAnswerTable = xsetData.GetTable<QuestionAnswerRow>();
            QuestionAnswerRow questionAnswerRow = new QuestionAnswerRow();
            // Creates the QuestionAnswers group row on the first added question if none exists
            // yet.
            QuestionAnswersRow questionAnswersRow = this.GetQuestionAnswersRow(true);
            questionAnswerRow.ParentXSETID = questionAnswersRow.XSetID;
            questionAnswerRow.VRefXSETID = this.baseXSetId;
            questionAnswerTable.Add(questionAnswerRow);
            UnderwritingQuestion underwritingQuestion = new UnderwritingQuestion(xsetData, questionAnswerRow.XSetID);
            return underwritingQuestion;
        }

        #endregion

        #region Methods to retrieve root XSET rows for child tables
        /// <summary>
        /// Retrieve the AdditionalInterests XSET row associated with this object.  This row does not typically have 
        /// data to write and is used more as a "placeholder" by the XSET component.  
        /// </summary>
        protected AdditionalInterestsRow GetAdditionalInterestsRow(bool createIfNeeded)
        {
            // Only a cached null triggers a lookup. Once a row is found or created, later calls
            // return it without searching the table again.
            if (this.additionalInterestsRow == null)
            {
                XSetTable<AdditionalInterestsRow> additionalInterestsTable = xsetData.GetTable<AdditionalInterestsRow>();
                // Takes the first group row referencing this record. If the table holds several,
                // only that first one is used as the parent for new entries.
                this.additionalInterestsRow = additionalInterestsTable.FirstOrDefault(i => i.RefXSETID == this.baseXSetId);
                if (this.additionalInterestsRow == null)
                {
                    // With createIfNeeded false and no existing row, null is returned and nothing
                    // is cached, so the next call searches the table again.
                    if (createIfNeeded)
                    {
                        // The new group row links back through RefXSETID and is added to the
                        // shared table right away. A second node over the same record will find it
                        // instead of creating a duplicate.
                        this.additionalInterestsRow = new AdditionalInterestsRow();
                        this.additionalInterestsRow.RefXSETID = this.baseXSetId;
                        additionalInterestsTable.Add(this.additionalInterestsRow);
                    }
                }
            }
            return this.additionalInterestsRow;

        }
        /// <summary>
        /// Retrieve the Coverages XSET row associated with this object.  This row does not typically have 
        /// data to write and is used more as a "placeholder" by the XSET component.  
        /// </summary>
        protected CoveragesRow GetCoveragesRow(bool createIfNeeded)
        {
            if (this.coveragesRow == null)
            {
                XSetTable<CoveragesRow> coveragesTable = xsetData.GetTable<CoveragesRow>();
                this.coveragesRow = coveragesTable.FirstOrDefault(i => i.RefXSETID == this.baseXSetId);
                if (this.coveragesRow == null)
                {
                    if (createIfNeeded)
                    {
                        this.coveragesRow = new CoveragesRow();
                        this.coveragesRow.RefXSETID = this.baseXSetId;
                        coveragesTable.Add(this.coveragesRow);
                    }
                }
            }
            return this.coveragesRow;

        }
        /// <summary>
        /// Retrieve the Forms XSET row associated with this object.  This row does not typically have 
        /// data to write and is used more as a "placeholder" by the XSET component.  
        /// </summary>
        protected FormsRow GetFormsRow(bool createIfNeeded)
        {
            if (this.formsRow == null)
            {
                XSetTable<FormsRow> formsTable = xsetData.GetTable<FormsRow>();
                this.formsRow = formsTable.FirstOrDefault(i => i.RefXSETID == this.baseXSetId);
                if (this.formsRow == null)
                {
                    if (createIfNeeded)
                    {
                        this.formsRow = new FormsRow();
                        this.formsRow.RefXSETID = this.baseXSetId;
                        formsTable.Add(this.formsRow);
                    }
                }
            }
            return this.formsRow;

        }
        /// <summary>
        /// Retrieve the QuestionAnswers XSET row associated with this object.  This row does not typically have 
        /// data to write and is used more as a "placeholder" by the XSET component.  
        /// </summary>
        protected QuestionAnswersRow GetQuestionAnswersRow(bool createIfNeeded)
        {
            if (this.questionAnswersRow == null)
            {
                XSetTable<QuestionAnswersRow> questionAnswersTable = xsetData.GetTable<QuestionAnswersRow>();
                this.questionAnswersRow = questionAnswersTable.FirstOrDefault(i => i.RefXSETID == this.baseXSetId);
                if (this.questionAnswersRow == null)
                {
                    if (createIfNeeded)
                    {
                        this.questionAnswersRow = new QuestionAnswersRow();
                        this.questionAnswersRow.RefXSETID = this.baseXSetId;
                        questionAnswersTable.Add(this.questionAnswersRow);
                    }
                }
            }
            return this.questionAnswersRow;

        }
        #endregion
    }
}
