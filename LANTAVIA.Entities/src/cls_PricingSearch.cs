/*
 * Holds the inputs and the found rates for one pricing lookup: a pricing code, twelve numbered
 * table IDs, a search date and quantity, and fixed, per-unit, minimum and maximum-quantity values.
 * The CopyFoundValues overloads fill the rates from an effective-date record, a quantity break or
 * another search. SearchChangedQty then picks the break that fits SearchQuantity from QtyBreaks
 * and applies the maximum-quantity limit. The Explain methods turn the limit and cap checks into
 * text.
 */
using LANTAVIA.Enums;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace LANTAVIA.Entities
{
    public class cls_PricingSearch : ICloneable
    {
        /// <summary>
        /// PricingCodeID and the twelve numbered PricingTableID fields are the search keys;
        /// SetPricingTable writes the numbered ones by index.
        /// </summary>
        public long PricingCodeID;
        public long PricingTableID_1;
        public long PricingTableID_2;
        public long PricingTableID_3;
        public long PricingTableID_4;
        public long PricingTableID_5;
        public long PricingTableID_6;
        public long PricingTableID_7;
        public long PricingTableID_8;
        public long PricingTableID_9;
        public long PricingTableID_10;
        public long PricingTableID_11;
        public long PricingTableID_12;
        public DateTime SearchDate;
        /// <summary>
        /// SearchQuantity is the value that break selection and both maximum-quantity checks
        /// compare against.
        /// </summary>
        public double SearchQuantity;
        /// <summary>
        /// These rate fields are set by the CopyFoundValues overloads; SearchChangedQty can
        /// overwrite FixedValue and VariableValue again.
        /// </summary>
        public double FixedValue;
        public double VariableValue;
        public double MinimumValue;
        public double MaximumQty;
        public enumMaximumValueType MaximumQtyTypeEnum;
        public long PricingEffectiveID;
        /// <summary>
        /// QtyFrom and QtyTo record the bounds of the quantity break last applied; the
        /// effective-date overload of CopyFoundValues leaves them untouched.
        /// </summary>
        public double QtyFrom;
        public double QtyTo;
        public Dictionary<int, List<long>> MultiplePricingValues = new Dictionary<int, List<long>>();

        public cls_PricingQuantityBreak[] QtyBreaks;
        public cls_PricingHeader PricingHeader;

        public int IsQuantityBreak = -1;
        public DateTime _ReviewDateStart;
        public DateTime _ReviewDateEnd;
        public DateTime _EndDateStart;
        public DateTime _EndDateEnd;
        public bool _UseDebtorRateOnly;
        public StringBuilder PricingResultDescription = new StringBuilder();

        public Object Clone()
        {
            // MemberwiseClone copies references, so the clone shares MultiplePricingValues and
            // PricingResultDescription with the original; only QtyBreaks and PricingHeader get
            // separate objects below.
            cls_PricingSearch cNew = (cls_PricingSearch)MemberwiseClone();
            // A null QtyBreaks becomes an empty array in the clone, so a clone never has a null
            // QtyBreaks.
            cNew.QtyBreaks = new cls_PricingQuantityBreak[0];
            if (QtyBreaks != null)
            {
                // Copies the entries into a new array so that either search can replace or reorder
                // its breaks without touching the other.
                cNew.QtyBreaks = QtyBreaks.ToList().ToArray();
            }
            if (PricingHeader != null)
            {
                cNew.PricingHeader = (cls_PricingHeader)PricingHeader.Clone();
            }
            return cNew;
        }

        public TrueFalseErrorType SearchChangedQty()
        {
            TrueFalseErrorType rtn = TrueFalseErrorType.TrueResult;

            // With no breaks the current rates are kept and TrueResult is returned without running
            // the maximum-quantity check.
            if (QtyBreaks == null)
            {
                return rtn;
            }
            if (QtyBreaks.Count() == 0)
            {
                return rtn;
            }

            // A double-to-decimal cast throws OverflowException for NaN, infinity or values
            // outside decimal's range.
            decimal decOrdQty = (decimal)SearchQuantity;
            //Check if quantity falls within quantity ranges

            List<cls_PricingQuantityBreak> lstQtyBreaks = QtyBreaks
                                                            .ToList<cls_PricingQuantityBreak>();
            // Each break whose QtyFrom is at or below the quantity overwrites the rates, and the
            // loop stops at the first break above it. The array must therefore be in ascending
            // QtyFrom order for the highest qualifying break to win. Example: breaks from 0, 10
            // and 50 with quantity 25 take the 10 break, then stop at 50. QtyTo is never compared,
            // and if the first break is already above the quantity no value changes.
            foreach (cls_PricingQuantityBreak typQtyBreak in lstQtyBreaks)
            {
                if (decOrdQty >= typQtyBreak.QtyFrom)
                {
                    QtyFrom = (double)typQtyBreak.QtyFrom;
                    QtyTo = (double)typQtyBreak.QtyTo;
                    FixedValue = (double)typQtyBreak.FixedValue;
                    VariableValue = (double)typQtyBreak.ValuePerUnit;
                }
                else
                {
                    break;
                }
            }

            // Runs after break selection; only a MaxSalesOrderQty limit turns the result into
            // FalseResult, and a cap type never does.
            if (FailedMaxQtyLimit())
            {
                rtn = TrueFalseErrorType.FalseResult;
            }

            return rtn;
        }

        public void CopyFoundValues(cls_PricingEffectiveDate typEffDate)
        {
            PricingEffectiveID = typEffDate.ID;
            MinimumValue = typEffDate.MinimumValue;
            MaximumQty = (double)typEffDate.MaximumQty;
            MaximumQtyTypeEnum = typEffDate.MaximumQtyTypeEnum;

            // The effective date record holds no rate a unit; only a quantity break gives one.
            VariableValue = 0;
            FixedValue = typEffDate.FixedValue;
        }

        /// <summary>
        /// Overwrites only the break values; PricingEffectiveID, MinimumValue and the
        /// maximum-quantity fields stay as they were.
        /// </summary>
        public void CopyFoundValues(cls_PricingQuantityBreak typQtyBreak)
        {
            VariableValue = (double)typQtyBreak.ValuePerUnit;
            FixedValue = (double)typQtyBreak.FixedValue;
            QtyFrom = (double)typQtyBreak.QtyFrom;
            QtyTo = (double)typQtyBreak.QtyTo;
        }

        public void CopyFoundValues(cls_PricingSearch typOtherSearch)
        {
            // When the other search has no header, the current PricingHeader is kept rather than
            // cleared.
            if (typOtherSearch.PricingHeader != null)
            {
                //copy the PricingHeader from OtherSearch
                PricingHeader = (cls_PricingHeader)typOtherSearch.PricingHeader.Clone();
            }
            // Enumerable.ToList throws ArgumentNullException on null, so the other search must
            // have a non-null QtyBreaks, such as one produced by Clone.
            QtyBreaks = typOtherSearch.QtyBreaks
                                        .ToList()
                                        .ToArray();
            // QtyFrom, QtyTo, PricingEffectiveID and the search keys are not copied.
            VariableValue = typOtherSearch.VariableValue;
            FixedValue = typOtherSearch.FixedValue;
            MaximumQty = typOtherSearch.MaximumQty;
            MaximumQtyTypeEnum = typOtherSearch.MaximumQtyTypeEnum;
            MinimumValue = typOtherSearch.MinimumValue;
        }

        #region "Pricing Results Checks"

        /// <summary>
        /// Fails only for MaxSalesOrderQty, and only when the quantity is strictly above
        /// MaximumQty: with MaximumQty 100, quantity 100 passes and 100.5 fails.
        /// </summary>
        public bool FailedMaxQtyLimit()
        {
            bool blnFailed = false;
            if (MaximumQtyTypeEnum == enumMaximumValueType.MaxSalesOrderQty)
            {
                if (SearchQuantity > MaximumQty)
                {
                    blnFailed = true;
                }
            }
            else
            {
                blnFailed = false;
            }
            return blnFailed;
        }

        /// <summary>
        /// Uses the same strict test as FailedMaxQtyLimit but for CapMaxSalesOrderQtyAt, so for any
        /// one search at most one of the two can be true.
        /// </summary>
        public bool ExceededMaxQtyCapping()
        {
            bool blnExceeded = false;
            if (MaximumQtyTypeEnum == enumMaximumValueType.CapMaxSalesOrderQtyAt)
            {
                if (SearchQuantity > MaximumQty)
                {
                    blnExceeded = true;
                }
            }
            else
            {
                blnExceeded = false;
            }
            return blnExceeded;
        }

        #endregion

        #region "Explanation Notes"

        public string ExplainSearchSuccess()
        {
            //Used to show if break quantity was limited to something
            string strExplanation = "";

            if (ExceededMaxQtyCapping())
            {
                // {0:n2} gives two decimals with culture group separators, so 1500 shows as
                // 1,500.00 under en-US.
                strExplanation = string.Format("Exceeded Max Qty Capping of {0:n2}.  No charge for the excess.", MaximumQty);
            }

            return strExplanation;
        }

        /// <summary>
        /// Returns an empty string unless FailedMaxQtyLimit is true, so callers can test for an
        /// empty explanation.
        /// </summary>
        public string ExplainSearchFailure()
        {
            string strExplanation = "";

            if (FailedMaxQtyLimit())
            {
                strExplanation = string.Format("Failed Max Qty Limit of {0:n2}", MaximumQty);
            }

            return strExplanation;
        }

        #endregion
        /// <summary>
        /// Numbers 1 to 12 set the matching PricingTableID field; any other number returns without
        /// changing anything.
        /// </summary>
        public void SetPricingTable(int iTableNo, long lValue)
        {
            switch (iTableNo)
            {
                case 1:
                    PricingTableID_1 = lValue;
                    return;
                case 2:
                    PricingTableID_2 = lValue;
                    return;
                case 3:
                    PricingTableID_3 = lValue;
                    return;
                case 4:
                    PricingTableID_4 = lValue;
                    return;
                case 5:
                    PricingTableID_5 = lValue;
                    return;
                case 6:
                    PricingTableID_6 = lValue;
                    return;
                case 7:
                    PricingTableID_7 = lValue;
                    return;
                case 8:
                    PricingTableID_8 = lValue;
                    return;
                case 9:
                    PricingTableID_9 = lValue;
                    return;
                case 10:
                    PricingTableID_10 = lValue;
                    return;
                case 11:
                    PricingTableID_11 = lValue;
                    return;
                case 12:
                    PricingTableID_12 = lValue;
                    return;
            }
        }
    }
}
