''' <summary>
''' The QA property category groups (parameters of group QA_PROPERTY_CATEGORY_GROUP, whose NumField1
''' holds the group's number). The groups 1 to 12 are those of ePropertyCategoryGroup; the product
''' code group follows them.
''' </summary>
Public Class clsQAPropertyCategoryGroup

    Public Enum enumQAPropertyCategoryGroup
        ProductCode = 13
    End Enum

End Class
