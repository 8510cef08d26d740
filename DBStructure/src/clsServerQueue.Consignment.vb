Imports System.Reflection
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary

Partial Public Class clsServerQueue

#Region "FUNCTIONS"
#Region "PRIVATE"
    ''' <summary>Processes the given consignment record depending on its action required</summary>
    ''' <param name="typServerQueue">The item to process</param>
    ''' <param name="typConnection">The user to check against</param>
    ''' <returns>Boolean result of function</returns>
    Private Shared Function ProcessConsignment(ByVal typServerQueue As cls_ServerQueue, ByVal typConnection As IConnectionVars, ByRef lstRePriceList As List(Of cls_ServerQueue)) As Boolean

        Try

            ' Created consignments are only queued here for later re-pricing; nothing is priced in
            ' this call.
            If typServerQueue.ActionEnum = eServerQueueAction.Create Then                'create
                'activity is already acquired
                lstRePriceList.Add(typServerQueue)

            ElseIf typServerQueue.ActionEnum = eServerQueueAction.Update Then           'update

                'activity is already acquired
                Return ProcessUpdateConsignmentActuals(typServerQueue, typConnection, lstRePriceList)

            End If

            ' Create, and any action other than Update, reports success.
            Return True

            'Errorhandling
        Catch ex As Exception
            ' The shared handler reports the error under this method's name, then False tells the
            ' caller the step failed.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region
#End Region

End Class
