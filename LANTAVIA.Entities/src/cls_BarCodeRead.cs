/*
 * Plain data holder for one barcode read definition, with no logic, so splitting a scan and
 * filling the underscore results happens in code that reads and writes these properties. String
 * members start as empty strings rather than null, and IDs and lengths start at zero. Active
 * starts as Yes, so a new definition is active until it is set otherwise.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Barcode read definition (BarCodeRead table): how a scanned string splits into product, batch, serial, grade, UOM and quantity. Underscore members hold the values of the last match.
    /// </summary>
    public class cls_BarCodeRead
    {
        public long ID { get; set; }
        /// <summary>
        /// Only this YesNoType member has an initializer; CanBeCustomerProductCode and
        /// CanBeSupplierProductCode start at default(YesNoType).
        /// </summary>
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public YesNoType CanBeCustomerProductCode { get; set; }
        public YesNoType CanBeSupplierProductCode { get; set; }
        public string CharForBatchDate { get; set; } = "";
        public string CharForBatchLot { get; set; } = "";
        public string CharForGrade { get; set; } = "";
        public string CharForProduct { get; set; } = "";
        public string CharForProductBarcode { get; set; } = "";
        public string CharForProductPart2 { get; set; } = "";
        public string CharForProductPart3 { get; set; } = "";
        public string CharForProductPart4 { get; set; } = "";
        public string CharForQuantity { get; set; } = "";
        public string CharForSerialNo { get; set; } = "";
        public string CharForUOM { get; set; } = "";
        public string CharForUseBy { get; set; } = "";
        public string Code { get; set; } = "";
        public string DefinitionDisplay { get; set; } = "";
        public string Description { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public string LongDescription { get; set; } = "";
        public string MapConstants { get; set; } = "";
        public string MapFields { get; set; } = "";
        /// <summary>
        /// Both bounds start at zero, and nothing here checks that MinLength is not above
        /// MaxLength.
        /// </summary>
        public int MaxLength { get; set; }
        public int MinLength { get; set; }
        public long SpecificPrincipalID { get; set; }
        public long SpecificSupplierID { get; set; }
        public long UserID { get; set; }
        /// <summary>
        /// Before any match has filled them, the result members read as empty strings and zero IDs,
        /// not null.
        /// </summary>
        public string _Batch { get; set; } = "";
        public string _Grade { get; set; } = "";
        public long _GradeID { get; set; }
        public string _MatchErrorMessage { get; set; } = "";
        public string _ProductCode { get; set; } = "";
        public long _ProductID { get; set; }
        public string _sBatchDate { get; set; } = "";
        public string _SerialNo { get; set; } = "";
        public long _SupplierID { get; set; }
        public string _SupplierProductCode { get; set; } = "";
    }
}
