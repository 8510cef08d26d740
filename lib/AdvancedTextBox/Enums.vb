''' <summary>
''' The field a lookup searches on. The business classes name the same three searches under
''' several names, so each name is kept with the value of the search it stands for.
''' </summary>
Public Enum eSearchField
    ID = 0
    Code = 1
    Description = 2
    ''' <summary>No search: the classes answer with no record.</summary>
    eNone = -1
    ''' <summary>A search the classes treat as an error case.</summary>
    ErrorSearch = 3

    eID = ID
    ByID = ID
    BY_ID = ID
    Field_ID = ID
    SEARCH_ID = ID
    sSearchID = ID
    eSearchFieldID = ID
    eSearch_ID = ID
    esfID = ID
    GetByID = ID
    SearchedByID = ID
    IDField = ID
    Key_ID = ID
    PrimaryKey = ID
    FullID = ID
    GET_BY_KEY = ID
    ForignKey = ID
    DebtorID = ID
    eFTBSearchByRecordID = ID
    BooleanField1 = ID
    BIB = ID

    eCode = Code
    ByCode = Code
    GetByCode = Code
    Field_Code = Code
    SEARCH_CODE = Code
    SF_CODE = Code
    sSearchCode = Code
    eSearchFieldCode = Code
    esfCode = Code
    SearchedByCode = Code
    ProductCode = Code
    Barcode = Code
    ConsignmentNumber = Code
    Username = Code
    Ref = Code

    eDescription = Description
    ByDescription = Description
    GetByDescription = Description
    Field_Description = Description
    sSearchDesc = Description
    eSearchFieldDescription = Description
    eSearch_Description = Description
    SearchedByDescription = Description
    Name = Description
    Label = Description
    TEXT = Description
    ConsignmentReference = Description
    ExternalRef = Description
    CodeOrDescriptionOrUsername = Description
End Enum

''' <summary>What an AdvancedTextBox shows: the code, the description, both, or nothing.</summary>
Public Enum DisplayMode
    Codes = 0
    Descriptions = 1
    Codes_Descriptions = 2
    Invisible = 3
End Enum

''' <summary>Where frmProgressBar puts its label beside the bar.</summary>
Public Enum EnumLabelAlignment
    Left = 0
    Right = 1
End Enum
