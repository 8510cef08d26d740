Imports System.Reflection
Imports LANTAVIA.Enums

''' <summary>A set of functions for sending consignment related emails.</summary>
Public Class clsConsignmentEmail

    ''' <summary>Send a consignment email</summary>
    ''' <param name="typConsignment">A populated consignment</param>
    ''' <param name="typConnection">A valid connection structure</param>
    ''' <returns>True if the email was sent successfully</returns>
    Public Shared Function ConsignmentEmail(ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bReturnValue As Boolean = False


        ' The email lookup runs before the ID check below. It passes 0 for the email type, the
        ' same as that parameter's default.
        Try

            'Check if the consignments web user account has a valid email address
            Dim lstWebUserEmails As List(Of LANTAVIA.Entities.cls_Email) = GetReceiverEmail(LANTAVIA.Enums.ReferenceType.eWebUser, typConsignment.WebUserID, typConnection, 0)

            With typConsignment
                ' A consignment with an ID below 1 returns False before anything is sent or shown.
                If .ID < 1 Then Return False
                Dim typWebUser As LANTAVIA.Entities.cls_WebUser = clsWebUser.GetWebUser(.WebUserID, typConnection)

                ' With no address the user is told which web user lacks one. Exit Function then
                ' returns False, because bReturnValue has not been set yet.
                If lstWebUserEmails.Count < 1 Then
                    typConnection.chlHandler.MLMsg_Handler("frmInvoiceListing_16", vbOKOnly + vbApplicationModal, {typWebUser.DisplayName})
                    Exit Function
                End If

                ' Users with HidePricing set are skipped but still count as success: True is
                ' returned though nothing is sent.
                If typWebUser.HidePricing <> 0 Then
                    'We don't send email for users with hidden pricing
                    Return True
                End If

                'Send the Consignment email
                Using objEmailLog As New clsEmailLog.Consignment(typConnection)
                    ' If EmailConsignment reports failure, no message is shown, and the function
                    ' returns False.
                    If (objEmailLog.EmailConsignment(.ID, LANTAVIA.Enums.EnumConsignmentEmailType.eAcknowledgement, .Consignment_Number, False)) Then
                        ' A single address is named in the message. With several addresses, a
                        ' general message is shown instead.
                        If lstWebUserEmails.Count = 1 Then
                            typConnection.chlHandler.MLMsg_Handler("frmInvoiceListing_8", vbOKOnly + vbApplicationModal, {lstWebUserEmails(0).EmailAddress})
                        Else
                            typConnection.chlHandler.MLMsg_Handler("frmInvoiceListing_6", vbOKOnly + vbApplicationModal)
                        End If
                    Else
                        Return False
                    End If

                End Using
            End With

            ' This is reached only when the send did not report failure. Only an exception, or one of the
            ' early exits above, leaves the result False.
            bReturnValue = True
        Catch ex As Exception
            'Something went wrong - write the error to the log, warn the user and return
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bReturnValue

    End Function

    ''' <summary>Returns a populated list of [Email] objects, one for each set email address for the entity represented by lReferenceID.</summary>
    ''' <param name="eReferenceType">The [ReferenceType] object type OR'ed to the extra reference type requested ([ReferenceType].OR([ReferenceType].eExtraWebUserEmail)</param>
    ''' <param name="lReferenceID">The ID of the [WebUser] whose emails we are searching for</param>
    ''' <param name="typConnection">A valid connection structure</param>
    ''' <param name="lReceiverEmailTypeID">[Optional] Specify only a certain mail senderreceiverEMailtype</param>
    ''' <returns>A populated list of [Email] objects</returns>
    Public Shared Function GetReceiverEmail(ByVal eReferenceType As LANTAVIA.Enums.ReferenceType, ByVal lReferenceID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                            Optional ByVal lReceiverEmailTypeID As Long = 0) As List(Of LANTAVIA.Entities.cls_Email)

        Dim lstReturnList As New List(Of LANTAVIA.Entities.cls_Email)
        Dim eIsEmpty As TrueFalseErrorType
        Dim dtsData As DataSet
        Dim datView As DataView

        Try
            dtsData = clsEmail.GetEmail_Dataset(eReferenceType, lReferenceID, typConnection, lReceiverEmailTypeID)
            ' Rows are read through a DataView in its default order. A dataset that cannot be read
            ' is logged and gives an empty list, the same as having no addresses.
            With typConnection.chlHandler.DatabaseObject
                eIsEmpty = .DatasetIsEmpty(dtsData)

                If eIsEmpty <> TrueFalseErrorType.Error Then
                    If eIsEmpty = TrueFalseErrorType.False Then
                        datView = New System.Data.DataView(dtsData.Tables(0))
                        'Populate the list
                        For lRow As Integer = 0 To datView.Count - 1
                            'Populate a [Email] object from the current data row and add the object to the return list
                            lstReturnList.Add(clsEmail.Populate_Email(typConnection, datView, lRow))
                        Next
                    End If
                Else
                    'An error occurred, write to the error log
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .GetErrorException, vbCritical)
                End If

            End With
        Catch ex As Exception
            'Write the error to the log and display to the user
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        'Return the populated list to the user
        Return lstReturnList

    End Function

End Class
