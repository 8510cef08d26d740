' Describes the XML layout of consignment data for the standard XmlSerializer. Public fields
' become elements named after the fields, while the attributes set the root and list names. A
' Consignments root holds repeated Consignment elements, each with Customer, Sender and Receiver
' parts, a Consignment_Lines list of Line elements and an Extra_Charges list of ExtraCharge
' elements. All values except a few numeric ones are held as strings, so formatting is up to
' whoever fills the objects.
Imports System.Collections.Generic
Imports System.Xml.Serialization

''' <summary>
''' A consignment object with defined attributes for serialization to XML.
''' </summary>
<XmlType("Consignment")>
Public Class clsXMLConsignment
    Public ConsignmentNo As String
    Public Reference As String
    Public ConsignmentDate As String
    Public PickupDate As String
    Public DeliveryDate As String
    ''' <summary>
    ''' The serializer leaves out string fields that are Nothing. Starting these at "" makes them
    ''' appear as empty elements instead.
    ''' </summary>
    Public DeliveryTimeFrom As String = ""
    Public DeliveryTimeTo As String = ""
    Public Instructions As String
    Public CustomerReference As String
    Public Notes As String
    Public TransportMode As String
    Public AutoPickup As String
    Public AutoDelivery As String
    Public FinancialStatus As String
    Public OperationalStatus As String
    Public FreightType As String
    Public ManifestReferenceNo As String
    Public Category As String
    Public ConsignmentSubTotal As String
    Public OverrideConsignmentSubTotal As String
    Public ChargeType As String
    Public JobReference As String = ""
    Public Customer As clsXMLConsignmentCustomer
    Public Sender As clsXMLConsignmentSender
    Public Receiver As clsXMLConsignmentReceiver
    ''' <summary>
    ''' Each list item must be a clsXMLConsignmentLine, the only type declared for this ArrayList.
    ''' Starting with an empty list writes an empty Consignment_Lines element rather than none.
    ''' </summary>
    <XmlArray("Consignment_Lines")>
    <XmlArrayItem("Line", GetType(clsXMLConsignmentLine))>
    Public ConsignmentLinesList As ArrayList = New ArrayList()
    ''' <summary>
    ''' Items must be clsXMLConsignmentExtraCharges, the type declared here, and each is written as
    ''' an ExtraCharge element.
    ''' </summary>
    <XmlArray("Extra_Charges")>
    <XmlArrayItem("ExtraCharge", GetType(clsXMLConsignmentExtraCharges))>
    Public extraChargesList As ArrayList = New ArrayList()
    Public Item_Barcode_Format As String


End Class

Public Class clsXMLConsignmentCustomer
    Public Code As String
    Public Name As String
    Public Address As String
    Public Suburb_Code As String
    Public Suburb_Name As String
    Public State_Code As String
    Public State_Name As String
    Public Post_Code As String
    Public Country_Code As String
    Public Country_Name As String
    Public ContactName As String
End Class

''' <summary>
''' Element names follow field names, so a sender writes State_CodeField and ContactPhoneNoField
''' where a receiver writes State_Code and ContactPhoneNo.
''' </summary>
Public Class clsXMLConsignmentSender
    ''' <summary>
    ''' As an Int32 value field it is always written, as 0 when unset.
    ''' </summary>
    Public ManualAddress As Int32
    Public Code As String
    Public Name As String
    Public Address As String
    Public Suburb_Code As String
    Public Suburb_Name As String
    Public State_CodeField As String
    Public State_Name As String
    Public Post_Code As String
    Public Country_Code As String
    Public Country_Name As String
    Public ContactName As String
    Public ContactPhoneNoField As String
    Public Area_Code As String
End Class

Public Class clsXMLConsignmentReceiver
    Public ManualAddress As Int32
    Public Code As String
    Public Name As String
    Public Address As String
    Public Suburb_Code As String
    Public Suburb_Name As String
    Public State_Code As String
    Public State_Name As String
    Public Post_Code As String
    Public Country_Code As String
    Public Country_Name As String
    Public ContactName As String
    Public ContactPhoneNo As String
    Public Area_Code As String
End Class

Public Class clsXMLConsignmentLine
    ''' <summary>
    ''' Numeric fields are value types, so each line always writes them, with 0 when unset.
    ''' </summary>
    Public LineNo As Long
    Public Reference As String
    Public Description As String
    Public CommodityCode As String
    Public Comment As String
    Public Quantity_Item As Decimal
    Public Quantity_Pallet As Decimal
    Public Weight As Decimal               ' Must be a decimal for consolidation sums to be correct 
    Public Weight_ForFirstLineOnly As Int32
    Public Length As Decimal
    Public Length_ForFirstLineOnly As Int32
    Public Width As Decimal
    Public Width_ForFirstLineOnly As Int32
    Public Height As Decimal
    Public Height_ForFirstLineOnly As Int32
    Public Cubic_Metres As Decimal        ' Must be a decimal for consolidation sums to be correct 
    Public Cubic_ForFirstLineOnly As Int32
    Public Line_FreightType As String
    Public Line_UNCode As String
    Public Line_DG_Shipping_Desc As String
    Public Line_DGClass As String
    Public Line_DGPackGroup As String
End Class

Public Class clsXMLConsignmentExtraCharges
    Private LineNoField As Long
    Private CodeField As String
    Private DescriptionField As String
    Private QuantityField As Decimal
    Private RatesField As Decimal
    Private TotalField As Decimal
    Private OverrideField As String
End Class


''' <summary>
''' A consignments object containing a list of Consignment objects
''' </summary>
<XmlRoot("Consignments")>
Public Class clsXMLConsignments
    ''' <summary>
    ''' XmlElement with no wrapper writes each list item as a Consignment element directly under the
    ''' Consignments root.
    ''' </summary>
    <XmlElement("Consignment")>
    Public ConsignmentList As List(Of clsXMLConsignment) = New List(Of clsXMLConsignment)
End Class
