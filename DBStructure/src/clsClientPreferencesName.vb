''' <summary>
''' Holds preference key strings as constants, one nested class per group, each with a GroupName and
''' the names under it. A constant's identifier can change freely, but its value is the key text
''' itself.
''' </summary>
Public Class clsClientPreferencesName

    Public Class Consignment
        Public Const GroupName = "CONSIGNMENT"
        Public Const Connote_Screen_Operational_Address = "CONNOTE_SCREEN_OPERATIONAL_ADDRESS"
        Public Const DefaultSender = "CN_DEFAULT_SENDER"
        ''' <summary>
        ''' The value lacks the "USER" in the constant name.
        ''' </summary>
        Public Const DefaultUserDepotToReceiver = "DEFAULT_DEPOT_TO_RECEIVER"
        Public Const FreightType = "FREIGHT_TYPE"
        Public Const ReceiverCountry = "RECEIVER_COUNTRY"
        Public Const SenderCountry = "SENDER_COUNTRY"
        Public Const TransportMode = "TRANSPORT_MODE"
    End Class

    Public Class BankReconciliation
        Public Const GroupName = "BANK_RECONCILIATION"
        ''' <summary>
        ''' The value abbreviates the name's words.
        ''' </summary>
        Public Const UseAutoNumberForStatementNo = "USE_AUTONO_FOR_STATEMENTNO"
    End Class

    Public Class ImportPricing
        Public Const GroupName = "IMPORT_PRICING"
        Public Const DefaultTemplate = "DEFAULT_TEMPLATE"
    End Class
End Class
