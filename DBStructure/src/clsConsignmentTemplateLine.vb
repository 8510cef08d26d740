Public Class clsConsignmentTemplateLine
    Inherits clsConsignmentLine

#Region "SQL"

    ''' <summary>
    ''' Returns one INSERT with 43 columns, ending in a line break. The column list and the value
    ''' list match by position, so a column added to one needs its value at the same position in the
    ''' other. LineNumber and the text fields pass through Str2SQL, and every other value is
    ''' appended as it stands.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentLine(ByVal typTMS_ConsignmentLine As LANTAVIA.Entities.cls_TMS_ConsignmentLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sConsignmentIDSQL As String = "") As String
        GetSQL_Insert_TMS_ConsignmentLine = ""
        Try
            With typTMS_ConsignmentLine
                GetSQL_Insert_TMS_ConsignmentLine = " INSERT INTO [TMS_ConsignmentTemplateLine] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & " ( "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & "  [ConsignmentID] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [LineNumber] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [Reference] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [ProductID] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [Description] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [CommodityID] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [Items] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [Pallets] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [PalletTypeID] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [PalletSpaces] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [Weight] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [Width] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [Length] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [Height] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [Cubic] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [ChargeQuantity] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [ChargingMethodID] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [ChargeRate] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [ChargeFixedAmt] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [MinChargeAmt] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [TaxID] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [LineTax] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [LineTotal] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [Comment] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [DGClassID] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [DGSubClassID] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [DGUNIDNumber] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [DGShippingDesc]"
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [DGPackGroupID] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [DGPackTypeDesc] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [DGNumberOfPacks] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [DGQty] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [DG_UOMID] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [FreightTypeID] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [DGFreightFlag] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [UOMID] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [DeclaredItems] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [DeclaredPallets] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [DeclaredWeight] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [DeclaredWidth] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [DeclaredLength] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [DeclaredHeight] "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", [DeclaredCubic] "
                ' This line break only splits the text across two lines; the column list and
                ' VALUES still form a single INSERT.
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & " ) " & vbNewLine
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & " VALUES "
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & " ( "
                ' A non-empty sConsignmentIDSQL goes into VALUES word for word as the first value,
                ' so it must be a complete SQL expression, such as the literal 42 or a variable
                ' name. The default empty string falls back to @ConsignmentID.
                If sConsignmentIDSQL.Length > 0 Then
                    GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & " " & sConsignmentIDSQL & " "
                Else
                    GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & "  @ConsignmentID "
                End If
                ' LineNumber passes through Str2SQL like the descriptive text fields, not appended
                ' as a bare number like the other numeric columns.
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .ProductID
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .CommodityID
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .Items
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .Pallets
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .PalletTypeID
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .PalletSpaces
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .Weight
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .Width
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .Length
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .Height
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .Cubic
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .ChargeQuantity
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .ChargingMethodID
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .ChargeRate
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .ChargeFixedAmt
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .MinChargeAmt
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .TaxID
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .LineTax
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .LineTotal
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .DGClassID
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .DGSubClassID
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .DGPackGroupID
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & typConnection.dbcConnector.Str2SQL(.DGPackTypeDesc)
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .DGNumberOfPacks
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .DGQty
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .DG_UOMID
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .FreightTypeID
                ' CInt turns a Boolean True into -1 and False into 0, so the flag is written as -1
                ' or 0.
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & CInt(.DGFreightFlag)
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .UOMID
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .DeclaredItems
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .DeclaredPallets
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .DeclaredWeight
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .DeclaredWidth
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .DeclaredLength
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .DeclaredHeight
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & ", " & .DeclaredCubic
                GetSQL_Insert_TMS_ConsignmentLine = GetSQL_Insert_TMS_ConsignmentLine & " ) " & vbNewLine
            End With
        Catch ex As Exception
            ' On any exception the caller receives an EXEC of LogCriticalError naming this method,
            ' so the batch still holds one statement in this line's place.
            GetSQL_Insert_TMS_ConsignmentLine = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the DELETE that removes every template line stored under one consignment ID. The ID
    ''' is a Long and is written as plain digits, so 42 gives "WHERE ConsignmentID = 42". The text
    ''' has no trailing line break.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentLineByConsignmentID(ByVal lConsignmentID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Delete_TMS_ConsignmentLineByConsignmentID = ""
        Try
            GetSQL_Delete_TMS_ConsignmentLineByConsignmentID = "DELETE FROM TMS_ConsignmentTemplateline WHERE ConsignmentID = " & lConsignmentID
        Catch ex As Exception
            GetSQL_Delete_TMS_ConsignmentLineByConsignmentID = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Save and Delete"
    ''' <summary>
    ''' Takes a consignment template, where the extra-charge saver takes a consignment, and returns
    ''' the full replacement batch for its lines. It returns an empty string when ConsignmentLines
    ''' is Nothing or when an exception reaches the Catch, because sSQL is assigned to the result
    ''' only after the loop.
    ''' </summary>
    Public Shared Function SaveConsignmentLines(ByVal typConsignment As LANTAVIA.Entities.cls_TMS_ConsignmentTemplate, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        SaveConsignmentLines = ""
        Try
            If Not typConsignment.ConsignmentLines Is Nothing Then
                Dim sSQL As String = ""
                With typConsignment
                    ' With a positive ID, the stored lines are deleted before the INSERTs that
                    ' follow write them again. With an ID of zero or less, only INSERTs are
                    ' produced. A positive ID with an empty array gives the DELETE alone.
                    If .ID > 0 Then
                        ' No line break follows the DELETE, but the next INSERT text begins with a
                        ' space, which keeps the two statements apart.
                        sSQL = sSQL & GetSQL_Delete_TMS_ConsignmentLineByConsignmentID(.ID, typConnection)

                    End If
                    ' No sConsignmentIDSQL is passed here, so every INSERT built in this loop uses
                    ' @ConsignmentID. For example, ID 7 with three lines gives the DELETE for 7
                    ' and then three INSERTs. Each INSERT already ends in a line break and the
                    ' loop adds another, so a blank line separates them.
                    For iLoop As Integer = 0 To typConsignment.ConsignmentLines.Length - 1
                        sSQL = sSQL & GetSQL_Insert_TMS_ConsignmentLine(.ConsignmentLines(iLoop), typConnection) & vbNewLine
                    Next
                End With
                SaveConsignmentLines = sSQL
            End If
        Catch ex As Exception
            ' The failure is reported and the function returns the empty string set at entry, the
            ' same result as for a template whose ConsignmentLines is Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

End Class
