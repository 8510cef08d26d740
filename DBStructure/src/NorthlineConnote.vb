''' <summary>
''' Plain data classes with auto-implemented properties and no logic or validation describe a
''' consignment note. A header with sender, receiver and booking details owns lists of lines,
''' pallets, additional services and dangerous goods, and each line owns its own cubic measurements
''' and dangerous goods; a separate class holds one tracking milestone.
''' </summary>
Public Class NorthlineConnote

    Property ConnoteDate As Date
    Property ConnoteNo As String
    Property CustCode As String
    Property ReceiverContactName As String
    Property ReceiverContactPhone As String
    Property ReceiverName As String
    Property ReceiverPostCode As String
    Property ReceiverStreet1 As String
    Property ReceiverSuburb As String
    Property SenderContactName As String
    Property SenderContactPhone As String
    Property SenderName As String
    Property SenderPostCode As String
    Property SenderStreet1 As String
    Property SenderSuburb As String
    Property CustomerRefNo As String
    Property SpecialInstructions As String
    Property UserCode As String
    Property SenderStreet2 As String
    Property SenderStreet3 As String
    Property ReceiverStreet2 As String
    Property ReceiverStreet3 As String
    Property DelTimeSlotInstructions As String
    Property TimeSlot As Boolean
    ''' <summary>
    ''' DelBookingTime, OpenAt and CloseAt are nullable, so Nothing means no value, whereas
    ''' ConnoteDate reads as the minimum Date when unset.
    ''' </summary>
    Property DelBookingTime As Date?
    Property OpenAt As Date?
    Property CloseAt As Date?
    ''' <summary>
    ''' These lists have no initializer, so each is Nothing until assigned and must be created
    ''' before items are added.
    ''' </summary>
    Property ConnoteLines As List(Of ConnoteLine)
    Property ConnotePallets As List(Of ConnotePallet)
    Property ConnoteAdditionalServices As List(Of ConnoteAdditionalService)
    ''' <summary>
    ''' Same type as ConnoteLine.ConnoteDangerousGoods, but the two lists are separate and nothing
    ''' here keeps them in step.
    ''' </summary>
    Property ConnoteDangerousGoods As List(Of ConnoteDangerousGood)

End Class
Public Class ConnoteLine
    Property PackageCode As String
    Property PackageDesc As String
    Property Qty As Integer
    Property SendRefNo As String
    Property Weight As Double
    Property ConnoteLineCubics As List(Of ConnoteLineCubic)
    Property ConnoteDangerousGoods As List(Of ConnoteDangerousGood)
End Class
Public Class ConnoteLineCubic
    Property Qty As Integer
    Property Height As Double
    Property Length As Double
    Property Width As Double
    ''' <summary>
    ''' Cubic is nullable so it can be absent, while EquivalentWeight is a plain Double that reads 0
    ''' when unset.
    ''' </summary>
    Property Cubic As Double?
    Property EquivalentWeight As Double

End Class

Public Class ConnoteDangerousGood
    Property HazardClass As String
    Property PackingGroup As String
    Property UnNumber As String
    Property Description As String
    Property Weight As Double
End Class
Public Class ConnotePallet
    Property PalletDocketNo As String
    Property PalletTypeCode As String
    Property PalletDate As Date?
    Property PickupQty As Double
    Property PickupExc As Double
    Property PickupTradingTermsCode As String
    Property PickupAcctNo As String
    Property DeliveryQty As Double
    Property DeliveryExc As Double
    Property DeliveryAcctNo As String
End Class
Public Class ConnoteAdditionalService
    Property AdditionalServiceCode As String
    Property ServiceDate As Date?
    Property Notes As String
    Property Minutes As Integer
    Property Pallets As Integer
    Property Days As Integer
    Property WeightKG As Double
    Property LengthMetres As Double
End Class
Public Class NorthLineLatestMilestone
    Property MilestoneDate As Date
    Property ItemBarcode As String
    Property ItemStatus As String
    ''' <summary>
    ''' ETA is not nullable, so an unset value reads as the minimum Date rather than Nothing.
    ''' </summary>
    Property ETA As Date
End Class
