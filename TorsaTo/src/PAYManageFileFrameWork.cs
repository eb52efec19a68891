/*
 * Defines the WCF message types for the file-management operations of the PAY service. Each
 * request carries a file id, and some also carry a transaction position, an id and optional data
 * fields. Each reply carries an error member. Input rules live entirely in the data-annotation
 * attributes on each member. The child-list request adds sorting, paging and a nested filter, and
 * its deserializing callback sets paging defaults before incoming values are read. Its reply
 * returns a total count, the error and a list of child files.
 */
using DevTrends.WCFDataAnnotations;
using SELLATOR;
using CYVOVO;
using DALLEMEX;
using DTSCOMMONPAY;
using ZALDALIN;
using Microsoft.CSharp;
using Sage.SCDTSServer;
using SwaggerWcf.Attributes;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.IO.Compression;
using System.Linq;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Web;
using XRTLogin;

namespace TorsaTo
{
    public partial class PAY : IPAY
    {


        #region ManageFile

        #region PayManageFileModifData

        /// <summary>
        /// Request to change data on one transaction of a file. Each RegularExpression must match
        /// the whole value: a 36-character guid such as the example passes fileid, and pos and
        /// hpnum accept only 1 to 25 digits, so "0001" passes and "1a" fails. The pattern check
        /// lets null or empty through, which is why Required sits on each mandatory member.
        /// Optional members stay null when absent, and dataecomotif is capped at 16 characters. The
        /// DataType attribute on datadateexec does not check the yyyy-MM-dd form.
        /// </summary>
        [DataContract]
        public class PayManageFileModifDataReq
        {
            /// <summary>It is an guid</summary>
            [Required]
            [RegularExpression("[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [DataMember(IsRequired = true)]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = true, Description = "It is an guid")]
            public string fileid { get; set; }

            /// <summary>Trn position</summary>
            [Required]
            [RegularExpression("[0-9]{1,25}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [DataMember(IsRequired = true)]
            [SwaggerWcfProperty(Example = "1", Required = true, Description = "Trn position")]
            public string pos { get; set; }

            /// <summary>Rm id</summary>
            [Required]
            [RegularExpression("[0-9]{1,25}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [DataMember(IsRequired = true)]
            [SwaggerWcfProperty(Example = "0001", Required = true, Description = "Rm id")]
            public string hpnum { get; set; }

            /// <summary>Urgent 0:no, 1:yes</summary>
            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "0", Required = false, Description = "Urgent 0:no, 1:yes")]
            public string dataurgt { get; set; }

            /// <summary>Fees imputation</summary>
            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "SHARED", "PAYEE", "PAYOR" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "0", Required = false, Description = "Fees imputation")]
            public string datafees { get; set; }

            /// <summary>Execution date : yyyy-MM-dd for a date</summary>
            [DataMember(IsRequired = false)]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Execution date : yyyy-MM-dd for a date")]
            public string datadateexec { get; set; }

            /// <summary>Eco motif</summary>
            [DataMember(IsRequired = false)]
            [StringLength(16, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "308", Required = false, Description = "Eco motif")]
            public string dataecomotif { get; set; }
        }

        /// <summary>
        /// Reply with no payload beyond the error member.
        /// </summary>
        [DataContract]
        public class PayManageFileModifDataRep
        {
            /// <summary>
            /// DataMember defaults to IsRequired false, so a message without this element
            /// deserializes with error left null.
            /// </summary>
            [DataMember]
            public Erreur error { get; set; }
        }
        #endregion PayManageFileModifData


        #region PayManageGenLinkFile
        public partial class PayManageGenLinkFileRep
        {
        }
        #endregion PayManageGenLinkFile

        #region PayManageDelLinkFile
        /// <summary>
        /// Request carrying only a file id. Its pattern matches the modify request: 1 to 50
        /// letters, digits or hyphens covering the whole value. Required rejects a null or empty
        /// id.
        /// </summary>
        [DataContract]
        public class PayManageFileDelLinkFileReq
        {
            /// <summary>It is an guid</summary>
            [Required]
            [RegularExpression("[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [DataMember(IsRequired = true)]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = true, Description = "It is an guid")]
            public string fileid { get; set; }
        }

        /// <summary>
        /// Same single-error reply shape as the modify reply.
        /// </summary>
        [DataContract]
        public class PayManageFileDelLinkFileRep
        {
            /// <summary>
            /// Null when the element is absent from the message.
            /// </summary>
            [DataMember]
            public Erreur error { get; set; }
        }
        #endregion PayManageDelLinkFile

        #region PayManageEndWorkFlowLinkFile
        /// <summary>
        /// Its own contract type, with the same single fileid member and the same validation as the
        /// delete-link request.
        /// </summary>
        [DataContract]
        public class PayManageFileEndWorkFlowLinkFileReq
        {
            /// <summary>It is an guid</summary>
            [Required]
            [RegularExpression("[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [DataMember(IsRequired = true)]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = true, Description = "It is an guid")]
            public string fileid { get; set; }
        }

        /// <summary>
        /// Single-error reply, identical in shape to the other replies in this file.
        /// </summary>
        [DataContract]
        public class PayManageFileEndWorkFlowLinkFileRep
        {
            /// <summary>
            /// Null when the element is absent from the message.
            /// </summary>
            [DataMember]
            public Erreur error { get; set; }
        }
        #endregion PayManageEndWorkFlowLinkFile

        #region PayManageReinitData
        /// <summary>
        /// Same three mandatory members and patterns as the modify request, without the optional
        /// data fields. A missing pos or hpnum fails Required, and a non-digit value such as "1x"
        /// fails the pattern.
        /// </summary>
        [DataContract]
        public class PayManageFileReinitDataReq
        {
            /// <summary>It is an guid</summary>
            [Required]
            [RegularExpression("[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [DataMember(IsRequired = true)]
            [SwaggerWcfProperty(Example = "37166A42-B400-4672-9F4B-54065E3825DC", Required = true, Description = "It is an guid")]
            public string fileid { get; set; }

            /// <summary>Trn position</summary>
            [Required]
            [RegularExpression("[0-9]{1,25}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [DataMember(IsRequired = true)]
            [SwaggerWcfProperty(Example = "1", Required = true, Description = "Trn position")]
            public string pos { get; set; }

            /// <summary>Rm id</summary>
            [Required]
            [RegularExpression("[0-9]{1,25}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [DataMember(IsRequired = true)]
            [SwaggerWcfProperty(Example = "0001", Required = true, Description = "Rm id")]
            public string hpnum { get; set; }
        }

        /// <summary>
        /// Single-error reply for the reinit request.
        /// </summary>
        [DataContract]
        public class PayManageFileReinitDataRep
        {
            /// <summary>
            /// Null when the element is absent from the message.
            /// </summary>
            [DataMember]
            public Erreur error { get; set; }
        }
        #endregion PayManageReinitData


        #region PayManageChildList

        /// <summary>
        /// Paging and sorting values are plain strings and ints checked by attributes before the
        /// call. pageSize and currentPage use Range on int, so values outside 1 to 1000 and 1 to
        /// 100000 are rejected. When a member is absent from the message, the deserializing callback
        /// supplies the value, so an omitted pageSize becomes 1000 and an omitted currentPage
        /// becomes 1.
        /// </summary>
        [DataContract]
        public class PayManageFileChildListReq
        {

            /// <summary>Column for sort</summary>
            [SwaggerWcfProperty(Example = "id", Required = false, Description = "Sorted column : id, dategen (default), status, nbrtrn")]
            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "id", "dategen", "status", "nbrtrn" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string sortedColumn { get; set; } = "ACCOUNT";


            /// <summary>Order for sort</summary>
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string sortOrder { get; set; } = "DESC";


            /// <summary>Page size</summary>
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            [DataMember(IsRequired = false)]
            public int pageSize { get; set; } = 1000;

            /// <summary>Page numer</summary>
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            [DataMember(IsRequired = false)]
            public int currentPage { get; set; } = 1;

            /// <summary>
            /// DataContractSerializer builds the object without running its constructor or member
            /// initializers, so the = 1000 and = 1 initializers above do nothing for incoming
            /// messages. This callback runs before any member is read, so a supplied pageSize of 50
            /// overwrites the 1000 set here, and an omitted one keeps 1000. Only the paging members
            /// are set here, so sortedColumn and sortOrder get no value from this callback.
            /// </summary>
            [OnDeserializing]
            private void SetPagingDefaults(StreamingContext context)
            {
                // 1000 is the top of the Range on pageSize, so an omitted size asks for the
                // largest allowed page.
                pageSize = 1000;
                // Range on currentPage starts at 1, so the default is the first page.
                currentPage = 1;
            }

            /// <summary>Data filter</summary>
            [DataMember(IsRequired = false)]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public PayManageFileChildListFilter filter { get; set; }

        }


        /// <summary>
        /// Every member is optional and stays null when absent. StringLength lets null through and
        /// caps searchaccount at 34 characters and searchpayor at 250. The two dates are plain
        /// strings that DataType does not parse or check, and the member descriptions mark the "to"
        /// date as excluded.
        /// </summary>
        [DataContract]
        public class PayManageFileChildListFilter
        {
            /// <summary>Exact or partial account number</summary>
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "30001", Required = false, Description = "Exact or partial account number")]
            [DataMember(IsRequired = false)]
            public string searchaccount { get; set; }

            /// <summary>Exact or partial company name</summary>
            [StringLength(250, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "COMPANY", Required = false, Description = "Exact or partial company name")]
            [DataMember(IsRequired = false)]
            public string searchpayor { get; set; }

            /// <summary>Execution date from : yyyy-MM-dd for a date</summary>
            [DataMember(IsRequired = false)]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Execution date from : yyyy-MM-dd for a date")]
            public string searchexecdatefrom { get; set; }

            /// <summary>Execution date to (excluded) : yyyy-MM-dd for a date</summary>
            [DataMember(IsRequired = false)]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Execution date to (excluded) : yyyy-MM-dd for a date")]
            public string searchexecdateto { get; set; }


        }


        /// <summary>
        /// Reply to the child-list query, built on public fields instead of properties. DataMember
        /// serializes fields the same way it serializes properties.
        /// </summary>
        [DataContract]
        public class PayManageFileChildListRep
        {
            /// <summary>
            /// An int with no initializer, so it is 0 unless set.
            /// </summary>
            [DataMember]
            public int totalRecords;

            /// <summary>
            /// Same Erreur type as the other replies. It is null unless assigned.
            /// </summary>
            [DataMember]
            public Erreur error;

            /// <summary>
            /// Element type comes from DTSCOMMONPAY.MANAGEFILE. The list is null unless assigned,
            /// and with default DataMember settings a null list is written as a nil element rather
            /// than an empty list.
            /// </summary>
            [DataMember]
            public List<DTSCOMMONPAY.MANAGEFILE.ChildFile> childlist;
        }

        #endregion PayManageChildList

        #endregion ManageFile

    }
}
