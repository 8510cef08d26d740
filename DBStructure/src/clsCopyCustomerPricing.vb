' Copies and deletes one customer's pricing under a pricing code by forwarding each call to a
' generic pricing copier configured for Debtor tables. The constructor creates a single copier
' that every method reuses, and each method returns that copier's result. Exceptions are reported
' through the connection's handler and become a False result. Disposing this class disposes the
' inner copier, so the object must not be used afterwards.
Imports System.Reflection
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Public Class clsCopyCustomerPricing : Implements IDisposable
    Private _typConnection As IConnectionVars
    Private _typCopyClass As clsCopyPricingGeneric

    Public Sub New(typConnection As IConnectionVars)
        Try
            _typConnection = typConnection
            ' The Debtor table type ties every operation here to customer pricing. If construction
            ' throws, _typCopyClass stays Nothing, and later calls fail into their Catch blocks
            ' and return False.
            _typCopyClass = New clsCopyPricingGeneric(enumPricingTableType.Debtor, typConnection)

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Passes all arguments unchanged and in the same order to CopyPricing. It returns False when
    ''' that call throws.
    ''' </summary>
    Public Function CopyPricingToCustomer(lPricingCode As Long,
                                          lFromCustomerID As Long,
                                          lToCustomerID As Long,
                                          dtUsingEffectiveDate As Date,
                                          bCopyActiveOnly As Boolean,
                                          dteNewEffectiveDate As Date?,
                                          dteNewEndDate As Date?,
                                          dteNewReviewDate As Date?,
                                          sNotes As String,
                                          bCopyMostRecentEffDateOnly As Boolean) As Boolean

        Dim bRetVal As Boolean = False
        Try
            bRetVal = _typCopyClass.CopyPricing(lPricingCode, lFromCustomerID, lToCustomerID, dtUsingEffectiveDate, bCopyActiveOnly, dteNewEffectiveDate, dteNewEndDate, dteNewReviewDate, sNotes, bCopyMostRecentEffDateOnly)

        Catch exError As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' The customer ID comes first here, but DeletePricing takes the pricing code first. This
    ''' overload passes Nothing as the effective date and False for both trailing flags.
    ''' </summary>
    Public Function DeletePricingForCustomer(lCustomerID As Long, lPricingCode As Long) As Boolean
        Dim bRetVal As Boolean = False
        Try
            bRetVal = _typCopyClass.DeletePricing(lPricingCode, lCustomerID, Nothing, False, False)

        Catch exError As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Same as the overload above, except that the supplied effective date, which may itself be
    ''' Nothing, is forwarded.
    ''' </summary>
    Public Function DeletePricingForCustomer(lCustomerID As Long, lPricingCode As Long, dtEffectiveDate As Date?) As Boolean
        Dim bRetVal As Boolean = False
        Try
            bRetVal = _typCopyClass.DeletePricing(lPricingCode, lCustomerID, dtEffectiveDate, False, False)

        Catch exError As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try

        Return bRetVal
    End Function

#Region " IDisposable Support "

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ''' <summary>
    ''' The inner copier is disposed only on an explicit Dispose call, and disposedValue stops a
    ''' second call from disposing it again.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _typCopyClass IsNot Nothing Then _typCopyClass.Dispose()
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
