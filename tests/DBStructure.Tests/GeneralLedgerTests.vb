' Seeds a new database with the client's trade creditor control account and distribution lines on
' invoice 1, then runs the SQL from GetSQL_FMS_CreditorInvoiceDist to see which lines come back. A
' second round adds a creditor group with a control account of its own and checks that its line is
' left out as well.
Imports Client

''' <summary>
''' Finance through the client's general ledger, which the client's start hands to
''' DBStructure: a creditor invoice's distribution lines without its trade creditor line.
''' </summary>
Public Class GeneralLedgerTests

    <Fact>
    Public Sub CreditorInvoiceDistribution_LeavesOutTheClientsTradeCreditorLine_AndGivesNoQueryWithoutOne()
        StartWithNewDatabase("GeneralLedgerTest")

        With gtypConnection.dbcConnector
            ' No TRADE_CREDITOR control account exists yet, so the builder gives an empty string
            ' rather than a query.
            Assert.Equal("", DBStructure.clsCreditorInvoiceDistribution.GetSQL_FMS_CreditorInvoiceDist(1, gtypConnection, True))

            ' This client-wide row uses KeyID 0, while the group row further down keys on the
            ' group's ID.
            Assert.True(.ExecSQL("INSERT INTO [FMS_GL_ControlAccount] ([Code], [KeyID], [GL_AccountID], [GL_LocationID]) VALUES ('TRADE_CREDITOR', 0, @Account, @Location)",
                                 New Hashtable From {{"@Account", 7}, {"@Location", 3}}))
            ' Each array holds account, location and description. Only (7, 3) matches the control
            ' account on both parts, so (7, 4) shows that the location must match as well as the
            ' account.
            For Each oLine As Object() In {New Object() {7, 3, "Trade creditor"}, New Object() {8, 3, "Freight"}, New Object() {7, 4, "Trade creditor elsewhere"}}
                Assert.True(.ExecSQL("INSERT INTO [FMS_CreditorInvoiceDist] ([CreditorInvoiceID], [GL_AccountID], [GL_LocationID], [Description]) VALUES (1, @Account, @Location, @Description)",
                                     New Hashtable From {{"@Account", oLine(0)}, {"@Location", oLine(1)}, {"@Description", oLine(2)}}))
            Next
            Dim sSQL As String = DBStructure.clsCreditorInvoiceDistribution.GetSQL_FMS_CreditorInvoiceDist(1, gtypConnection, True)
            ' The (7, 3) line is dropped, and (8, 3) and (7, 4) come back.
            Assert.Equal({"Freight", "Trade creditor elsewhere"}, .GetDataSet(sSQL).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("Description").ToString))

            ' Trade creditors by creditor group switched on, the invoice's creditor in a group with
            ' a trade creditor account of its own: that line is left out beside the client's.
            Assert.True(.ExecSQL("INSERT INTO [ClientPreferences] ([FieldName], [DefaultID]) SELECT 'TRADECREDITOR_BY_CREDGROUP', [ID] FROM [Param] WHERE [Param] = 'YESNO' AND [Code] = 'Yes'"))
            DBStructure.clsDefaultValueVar.ResetGroup(gtypConnection, "CREDITOR")
            Assert.True(.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('CREDITOR_GROUP', 'CARRIERS', 'Carriers')"))
            ' Identity gives the new group's Param ID, which both the group control account and
            ' the creditor use.
            Dim lGroupID As Long = .Identity
            Assert.True(.ExecSQL("INSERT INTO [FMS_GL_ControlAccount] ([Code], [KeyID], [GL_AccountID], [GL_LocationID]) VALUES ('TRADE_CREDITOR_CREDGROUP', @GroupID, 9, 3)", New Hashtable From {{"@GroupID", lGroupID}}))
            Assert.True(.ExecSQL("INSERT INTO [Creditor] ([Code], [Name], [CreditorGroupID]) VALUES ('S100', 'Linehaul Partners', @GroupID)", New Hashtable From {{"@GroupID", lGroupID}}))
            ' The distribution lines name invoice 1, so they belong to this grouped creditor only
            ' if this row takes ID 1.
            Assert.True(.ExecSQL("INSERT INTO [FMS_CreditorInvoice] ([CreditorID]) VALUES (@CreditorID)", New Hashtable From {{"@CreditorID", .Identity}}))
            Assert.True(.ExecSQL("INSERT INTO [FMS_CreditorInvoiceDist] ([CreditorInvoiceID], [GL_AccountID], [GL_LocationID], [Description]) VALUES (1, 9, 3, 'Group trade creditor')"))
            sSQL = DBStructure.clsCreditorInvoiceDistribution.GetSQL_FMS_CreditorInvoiceDist(1, gtypConnection, True)
            ' The result is unchanged, because the (9, 3) group line is dropped along with the (7,
            ' 3) client line.
            Assert.Equal({"Freight", "Trade creditor elsewhere"}, .GetDataSet(sSQL).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("Description").ToString))
        End With
    End Sub

End Class
