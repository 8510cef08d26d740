''' <summary>
''' The print object the listings and frmProductPriceLevels hand their grid to (iPrintInterface):
''' the listing print of AdvancedSearch.
''' </summary>
Public Class clsPrintObject
    Inherits AdvancedSearch.clsPrintingClass

End Class
