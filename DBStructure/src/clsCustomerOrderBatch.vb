''' <summary>
''' Declares clsCustomerOrderBatch as a public class with no members.
''' </summary>
Public Class clsCustomerOrderBatch

End Class
