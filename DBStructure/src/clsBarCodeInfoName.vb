''' <summary>
''' Defines public string constants, each a distinct upper-case underscore-separated key, with no
''' state or methods, so callers use them as clsBarCodeInfoName.Name without an instance.
''' </summary>
Public Class clsBarCodeInfoName

    Public Const BatchCardLabel As String = "BATCH_CARD_LABEL"
    Public Const BatchCardLabelBatch As String = "BATCH_CARD_LABEL_BATCH"
    Public Const BinLabel As String = "BIN_LABEL"
    Public Const BulkPickSlip As String = "BULK_PICK_SLIP"
    Public Const Consignment As String = "CONSIGNMENT"
    Public Const ConsignmentLabel As String = "CONSIGNMENT_LABEL"
    ''' <summary>
    ''' Customer and stock orders each get two keys: one for the order number and one for the
    ''' reference.
    ''' </summary>
    Public Const CustomerOrder_OrderNo As String = "CUSTOMERORDER_ORDERNO"
    Public Const CustomerOrder_Reference As String = "CUSTOMERORDER_REFERENCE"
    Public Const Manifest As String = "MANIFEST"
    Public Const PackageLabel As String = "PACKAGE_LABEL"
    Public Const PackageAltLabel As String = "PACKAGE_ALT_LABEL"
    Public Const PackageProdLabel As String = "PACKAGE_PROD_LABEL"
    Public Const PackageAltProdLabel As String = "PACKAGE_ALT_PROD_LABEL"
    Public Const PackageSheet As String = "PACKAGE_SHEET"
    Public Const ProductLabel As String = "PRODUCT_LABEL"
    Public Const ProductBatchLabel As String = "PRODUCT_BATCH_LABEL"
    Public Const ProductLine As String = "PRODUCT_LINE"
    ''' <summary>
    ''' Values need not match the constant names: PurchaseOrderReceipt holds "PO_RECEIPT", so
    ''' compare against the constant, not a string built from its name.
    ''' </summary>
    Public Const PurchaseOrderReceipt As String = "PO_RECEIPT"
    Public Const PurchaseOrderReceiptBatch As String = "PO_RECEIPT_BATCH"
    Public Const RMS_RecordLabel As String = "RMS_RECORDLABEL"
    Public Const StockOrder_OrderNo As String = "STOCKORDER_ORDERNO"
    Public Const StockOrder_Reference As String = "STOCKORDER_REFERENCE"

End Class
