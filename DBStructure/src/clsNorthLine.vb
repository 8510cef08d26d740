''' <summary>
''' Holds a pickup booking as plain data with no logic: the booking customer, dates and ready/close
''' times, sender and receiver addresses with contacts, references and instructions, plus two lists.
''' The same PickupDangerousGood type is used both for the whole booking and inside each PickupLine,
''' so hazardous items can sit at either level.
''' </summary>
Public Class NorthLinePickup
    Property CustCode As String
    Property CustPhone As String
    Property BookingDate As Date
    Property JobDate As Date
    Property TimeReady As Date
    Property TimeClose As Date
    Property FromName As String
    Property FromAddress1 As String
    Property FromAddress2 As String
    Property FromSuburb As String
    Property FromPostCode As String
    Property FromContactName As String
    Property FromContactPhone As String
    Property ToName As String
    Property ToAddress1 As String
    Property ToAddress2 As String
    Property ToSuburb As String
    Property ToPostCode As String
    Property ToContactName As String
    Property ToContactPhone As String
    Property CallerName As String
    Property BookingBranchCode As String
    Property CustRefNo As String
    Property Company As String
    Property QuoteNo As String
    Property SpecialInstructions As String
    ''' <summary>
    ''' No constructor creates this list, so it stays Nothing until a caller assigns one.
    ''' </summary>
    Property PickupDangerousGoods As List(Of PickupDangerousGood)
    Property PickupLines As List(Of PickupLine)
End Class


Public Class PickupDangerousGood
    Property Description As String
    Property UnNumber As String
    Property HazardClass As String
    Property PackingGroup As String
    Property Weight As Double
End Class
Public Class PickupLine
    Property BranchCode As String
    Property Description As String
    Property Weight As String
    Property Qty As Integer
    Property Length As Double
    Property Width As Double
    Property Height As Double
    ''' <summary>
    ''' Nullable, so a line can leave it unset; nothing here derives it from Length, Width and
    ''' Height.
    ''' </summary>
    Property Cubic As Double?
    ''' <summary>
    ''' Like the booking-level list, this starts as Nothing until assigned.
    ''' </summary>
    Property PickupDangerousGoods As List(Of PickupDangerousGood)
End Class
