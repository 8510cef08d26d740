' Declares a public class that defines no members or behaviour.
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Public Class clsConsignmentInvoice

End Class
