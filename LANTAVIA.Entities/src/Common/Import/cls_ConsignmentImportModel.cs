/*
 * Holds one imported consignment as mostly raw text, with its freight lines in Lines, and cleans
 * it in place before use. Each mapped property carries an ImportModel attribute giving its column
 * heading and whether it is mandatory. SanitizeAndValidate walks the header fields and then every
 * line, cutting overlong text and clearing numeric line fields that do not parse. Each change is
 * recorded as a ValidationResult and the list is returned; nothing is thrown for bad data. Numbers
 * stay strings so that unparseable input still reaches SanitizeAndValidate, which reports it and
 * clears it.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Globalization;

namespace LANTAVIA.Entities.Common.Import;

public class cls_ConsignmentImportModel
{
    #region Main Entity

    [ImportModel("Customer Reference", true)]
    public string CustomerReference
    {
        get;
        set;
    }

    [ImportModel("Sender Code", true)]
    public string SenderCode
    {
        get;
        set;
    }

    [ImportModel("Sender Name", false)]
    public string SenderName
    {
        get;
        set;
    }

    [ImportModel("Sender Address", false)]
    public string SenderAddress
    {
        get;
        set;
    }

    [ImportModel("Sender Suburb", false)]
    public string SenderSuburb
    {
        get;
        set;
    }

    [ImportModel("Sender State", false)]
    public string SenderState
    {
        get;
        set;
    }

    [ImportModel("Sender Postcode", false)]
    public string SenderPostcode
    {
        get;
        set;
    }

    [ImportModel("Sender Contact", false)]
    public string SenderContact
    {
        get;
        set;
    }

    [ImportModel("Sender Telephone", false)]
    public string SenderTelephone
    {
        get;
        set;
    }

    [ImportModel("Receiver Code", true)]
    public string ReceiverCode
    {
        get;
        set;
    }

    [ImportModel("Receiver Name", false)]
    public string ReceiverName
    {
        get;
        set;
    }

    [ImportModel("Receiver Address", false)]
    public string ReceiverAddress
    {
        get;
        set;
    }

    [ImportModel("Receiver Suburb", false)]
    public string ReceiverSuburb
    {
        get;
        set;
    }

    [ImportModel("Receiver State", false)]
    public string ReceiverState
    {
        get;
        set;
    }

    [ImportModel("Receiver Postcode", false)]
    public string ReceiverPostcode
    {
        get;
        set;
    }

    [ImportModel("Receiver Contact", false)]
    public string ReceiverContact
    {
        get;
        set;
    }

    [ImportModel("Receiver Telephone", false)]
    public string ReceiverTelephone
    {
        get;
        set;
    }

    /// <summary>
    /// Pickup Date is the only typed, nullable column, and SanitizeAndValidate does not touch it,
    /// so an unset value stays null.
    /// </summary>
    [ImportModel("Pickup Date", true)]
    public DateTime? PickupDate
    {
        get;
        set;
    }

    [ImportModel("Dangerous Goods", false)]
    public string DangerousGoods
    {
        get;
        set;
    }

    [ImportModel("Hand Unload", false)]
    public string HandUnload
    {
        get;
        set;
    }

    [ImportModel("Tail Lift", false)]
    public string TailLift
    {
        get;
        set;
    }

    [ImportModel("Special Instructions", false)]
    public string SpecialInstructions
    {
        get;
        set;
    }

    [ImportModel("Freight Profile Name", false)]
    public string FreightProfileName
    {
        get;
        set;
    }

    /// <summary>
    /// Changes this instance and its lines in place and returns messages in call order: header
    /// fields first, then each line in turn. An empty list means nothing was changed. Lines must
    /// not be null, or the foreach throws. A second run adds no messages, because truncated text is
    /// then exactly at the limit and cleared values are null.
    /// </summary>
    public IEnumerable<ValidationResult> SanitizeAndValidate()
    {
        var result = new List<ValidationResult>();

        CustomerReference = Truncate(CustomerReference, 100, nameof(CustomerReference), result);

        // Limits count characters. For example, a 150-character SenderName keeps its first 140 and
        // adds "SenderName exceeded max length of 140 and was truncated."
        SenderName = Truncate(SenderName, 140, nameof(SenderName), result);
        SenderCode = Truncate(SenderCode, 100, nameof(SenderCode), result);
        SenderSuburb = Truncate(SenderSuburb, 500, nameof(SenderSuburb), result);
        SenderState = Truncate(SenderState, 500, nameof(SenderState), result);
        SenderPostcode = Truncate(SenderPostcode, 100, nameof(SenderPostcode), result);
        SenderContact = Truncate(SenderContact, 140, nameof(SenderContact), result);
        SenderTelephone = Truncate(SenderTelephone, 200, nameof(SenderTelephone), result);

        ReceiverCode = Truncate(ReceiverCode, 100, nameof(ReceiverCode), result);
        ReceiverName = Truncate(ReceiverName, 140, nameof(ReceiverName), result);
        ReceiverSuburb = Truncate(ReceiverSuburb, 500, nameof(ReceiverSuburb), result);
        ReceiverState = Truncate(ReceiverState, 500, nameof(ReceiverState), result);
        ReceiverPostcode = Truncate(ReceiverPostcode, 100, nameof(ReceiverPostcode), result);
        ReceiverContact = Truncate(ReceiverContact, 140, nameof(ReceiverContact), result);
        ReceiverTelephone = Truncate(ReceiverTelephone, 200, nameof(ReceiverTelephone), result);

        DangerousGoods = Truncate(DangerousGoods, 10, nameof(DangerousGoods), result);

        SpecialInstructions = Truncate(SpecialInstructions, 500, nameof(SpecialInstructions), result);
        FreightProfileName = Truncate(FreightProfileName, 100, nameof(FreightProfileName), result);

        // Line messages carry the property name but no line index, so the same fault on two lines
        // gives two identical messages.
        foreach (var line in Lines)
        {
            // Text fields are truncated before the numeric checks run, and the numeric fields get
            // no length limit here.
            line.LineReference = Truncate(line.LineReference, 100, nameof(line.LineReference), result);
            line.LineDescription = Truncate(line.LineDescription, 500, nameof(line.LineDescription), result);
            line.Commodity = Truncate(line.Commodity, 200, nameof(line.Commodity), result);
            line.LineType = Truncate(line.LineType, 200, nameof(line.LineType), result);
            line.LineDGUNID = Truncate(line.LineDGUNID, 20, nameof(line.LineDGUNID), result);
            line.LineDGPackGroup = Truncate(line.LineDGPackGroup, 10, nameof(line.LineDGPackGroup), result);

            // Items must be a whole number above zero. "0" or "-2" is cleared with a "must be
            // greater than 0" message, and "2.5" or "ten" is cleared with a non-numeric message.
            line.Items = ValidateWholeNumberOrClear(line.Items, nameof(line.Items), result, true);

            // Numeric messages use display names such as "Total Line Weight", unlike the
            // truncation messages, which use property names.
            line.TotalLineWeight = ValidateDecimalOrClear(line.TotalLineWeight, "Total Line Weight", nameof(line.TotalLineWeight), result);
            line.LineLength = ValidateDecimalOrClear(line.LineLength, "Per Item Length", nameof(line.LineLength), result);
            line.LineWidth = ValidateDecimalOrClear(line.LineWidth, "Per Item Width", nameof(line.LineWidth), result);
            line.LineHeight = ValidateDecimalOrClear(line.LineHeight, "Per Item Height", nameof(line.LineHeight), result);
        }
        return result;
    }


    /// <summary>
    /// Null or empty input is returned unchanged. Otherwise only text longer than maxLength is cut
    /// to its first maxLength characters, spaces included, with one message per field cut.
    /// </summary>
    private static string Truncate(string value, int maxLength, string fieldName, List<ValidationResult> result)
    {
        if (string.IsNullOrEmpty(value))
            return value;

        if (value.Length > maxLength)
        {
            result.Add(new ValidationResult($"{fieldName} exceeded max length of {maxLength} and was truncated."));
            return value.Substring(0, maxLength);
        }

        return value;
    }

    /// <summary>
    /// Blank or whitespace input is returned as is, not nulled. int.TryParse uses the current
    /// culture and accepts surrounding spaces and a sign, and anything outside the int range fails
    /// and counts as non-numeric. On success the original text is returned, so " 5 " keeps its
    /// spaces.
    /// </summary>
    private static string ValidateWholeNumberOrClear(string value, string fieldName, List<ValidationResult> result, bool mustBeGreaterThanZero = false)
    {
        if (string.IsNullOrWhiteSpace(value))
        {
            return value;
        }

        if (!int.TryParse(value, out var parsed))
        {
            result.Add(new ValidationResult($"{fieldName} contained non-numeric data and was removed."));
            return null;
        }

        if (mustBeGreaterThanZero && parsed <= 0)
        {
            result.Add(new ValidationResult($"{fieldName} must be greater than 0 and was removed."));
            return null;
        }

        return value;
    }

    /// <summary>
    /// The text is kept if either the invariant or the current culture reads it with
    /// NumberStyles.Number (sign, decimal point, group separators, surrounding spaces). For
    /// example, "12.5" passes on the invariant attempt, while "12kg" fails both and becomes null.
    /// The parsed value is discarded and the original string returned, so later code must parse it
    /// again.
    /// </summary>
    private static string ValidateDecimalOrClear(string value, string displayName, string fieldName, List<ValidationResult> result)
    {
        if (string.IsNullOrWhiteSpace(value))
        {
            return value;
        }

        if (!decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, out _)
            && !decimal.TryParse(value, NumberStyles.Number, CultureInfo.CurrentCulture, out _))
        {
            result.Add(new ValidationResult($"{displayName} contained non-numeric data and was removed."));
            return null;
        }

        return value;
    }



    #endregion


    #region Lines


    /// <summary>
    /// Starts as an empty list, so a consignment with no lines can still be sanitised.
    /// </summary>
    public List<cls_ConsignmentLinesImportModel> Lines { get; set; } = [];

    #endregion
}

/// <summary>
/// One freight line; its numeric columns are held as strings until SanitizeAndValidate checks them.
/// </summary>
public class cls_ConsignmentLinesImportModel
{
    #region Lines

    [ImportModel("Line - Reference", true)]
    public string LineReference
    {
        get;
        set;
    }

    [ImportModel("Line - Description", true)]
    public string LineDescription
    {
        get;
        set;
    }

    [ImportModel("Line - Items", true)]
    public string Items
    {
        get;
        set;
    }

    [ImportModel("Line - Freight Type", true)]
    public string LineType
    {
        get;
        set;
    }

    [ImportModel("Line - Commodity", true)]
    public string Commodity
    {
        get;
        set;
    }

    [ImportModel("Line - Weight", true)]
    public string TotalLineWeight
    {
        get;
        set;
    }

    [ImportModel("Line - Length", true)]
    public string LineLength
    {
        get;
        set;
    }

    [ImportModel("Line - Width", true)]
    public string LineWidth
    {
        get;
        set;
    }
    [ImportModel("Line - Height", true)]
    public string LineHeight
    {
        get;
        set;
    }

    [ImportModel("Line - DG UNID", false)]
    public string LineDGUNID
    {
        get;
        set;
    }

    [ImportModel("Line - DG Pack Group", false)]
    public string LineDGPackGroup
    {
        get;
        set;
    }

    /// <summary>
    /// True only when all eight freight-profile fields are null or whitespace; reference,
    /// description and item count are ignored. Because SanitizeAndValidate nulls unparseable
    /// weights and dimensions, a line whose only such values were bad reads as blank afterwards.
    /// JsonIgnore keeps this computed value out of Newtonsoft serialisation.
    /// </summary>
    [JsonIgnore]
    public bool FreightProfileRelatedFieldsBlank => string.IsNullOrWhiteSpace(Commodity) && 
                                                    string.IsNullOrWhiteSpace(LineType) && 
                                                    string.IsNullOrWhiteSpace(TotalLineWeight) &&
                                                    string.IsNullOrWhiteSpace(LineLength) && 
                                                    string.IsNullOrWhiteSpace(LineWidth) &&
                                                    string.IsNullOrWhiteSpace(LineHeight) && 
                                                    string.IsNullOrWhiteSpace(LineDGUNID) && 
                                                    string.IsNullOrWhiteSpace(LineDGPackGroup);
    #endregion
}
