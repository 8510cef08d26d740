''' <summary>
''' Declares clsCustomerOrderBatchBin as a public class with no members.
''' </summary>
Public Class clsCustomerOrderBatchBin

End Class
