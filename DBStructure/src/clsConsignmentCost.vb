' Maps rows of the TMS_ConsignmentCost table to and from cls_TMS_ConsignmentCost objects by
' building SQL text and running it through the connection's connector. The GetSQL_ functions only
' assemble statements, while the Update, Insert, Save and Get functions execute that text and
' return a success flag or a populated object. The bIsQuote flag is threaded through most calls
' and picks whether rows are matched on QuoteID or on ConsignmentID. Failures are reported through
' the connection's chlHandler.Err_Handler rather than thrown, so callers see False, an empty
' object, or a logging statement in place of the expected SQL.
Imports DBConnector.DBConnector
Imports CentralHandlerLibrary.CentralHandler
Imports System.Reflection
Imports LANTAVIA.Entities


Public Class clsConsignmentCost


    ''' <summary>
    ''' Copies one row of the first table in dtsDataset into a new cost object. The connector's
    ''' tri-state emptiness check decides the path: Error reports the connector's last exception,
    ''' True returns the object untouched with default values, and False reads row lRow, which
    ''' defaults to 0. An lRow past the last row, or a column value the matching property cannot
    ''' take, raises an exception. The Catch reports it and the method still returns the object,
    ''' with the fields already copied set and the rest left at their defaults.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentCost(ByVal dtsDataset As System.Data.DataSet,
                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                 Optional ByVal lRow As Long = 0) As cls_TMS_ConsignmentCost
        Dim typTMS_ConsignmentCost As New cls_TMS_ConsignmentCost
        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ''''''''''''''''''
                Case LANTAVIA.Enums.TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                            typConnection.dbcConnector.GetErrorException,
                                            MsgBoxStyle.Critical)

                ''''''''''''''''''
                Case LANTAVIA.Enums.TrueFalseErrorType.True

                    ' Do Nothing
                ''''''''''''''''''
                Case LANTAVIA.Enums.TrueFalseErrorType.False

                    With dtsDataset.Tables(0).Rows(lRow)
                        typTMS_ConsignmentCost.ID = .Item("ID")
                        typTMS_ConsignmentCost.ConsignmentID = .Item("ConsignmentID")
                        typTMS_ConsignmentCost.QuoteID = .Item("QuoteID")
                        typTMS_ConsignmentCost.OnforwardCost = .Item("OnforwardCost")
                        typTMS_ConsignmentCost.OverrideOnforwardCost = .Item("OverrideOnforwardCost")
                        typTMS_ConsignmentCost.PreForwardCost = .Item("PreForwardCost")
                        typTMS_ConsignmentCost.OverridePreforwardCost = .Item("OverridePreforwardCost")
                        typTMS_ConsignmentCost.ShippingCost = .Item("ShippingCost")
                        typTMS_ConsignmentCost.SubContractorCost = .Item("SubContractorCost")
                        typTMS_ConsignmentCost.LinehaulCost = .Item("LinehaulCost")
                        typTMS_ConsignmentCost.LocalCost = .Item("LocalCost")
                        typTMS_ConsignmentCost.ExtraCost = .Item("ExtraCost")
                        typTMS_ConsignmentCost.TotalCost = .Item("TotalCost")
                        typTMS_ConsignmentCost.Forwarding_OnforwarderID = .Item("Forwarding_OnforwarderID")
                        ' Only the reference column goes through ToString, so a DBNull there
                        ' becomes an empty string instead of failing the assignment.
                        typTMS_ConsignmentCost.Forwarding_OnforwardingReference = .Item("Forwarding_OnforwardingReference").ToString

                    End With

                ''''''''''''''''''
            End Select

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ConsignmentCost
    End Function

    ''' <summary>
    ''' Runs the two-statement batch from GetSQL_Update_TMS_ConsignmentCost_WithTotal, so the stored
    ''' TotalCost ends up recomputed by the database rather than taken from the object. It returns
    ''' False both when ExecSQL reports failure and when an exception is caught.
    ''' </summary>
    Public Shared Function UpdateTMS_ConsignmentCost_WithTotal(ByVal typTMS_ConsignmentCost As cls_TMS_ConsignmentCost,
                                              ByVal bIsQuote As Boolean,
                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bCompletedOk As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Update_TMS_ConsignmentCost_WithTotal(typTMS_ConsignmentCost, bIsQuote, typConnection)
            'Execute The SQL Statement
            bCompletedOk = typConnection.dbcConnector.ExecSQL(sSQL)

            ' Error Executing SQL
            If Not bCompletedOk Then
                ' ExecSQL only returns a flag, so the detail is fetched from the connector's
                ' stored exception.
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                                      typConnection.dbcConnector.GetErrorException,
                                                      MsgBoxStyle.Critical)

            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bCompletedOk
    End Function

    ''' <summary>
    ''' Same flow as the WithTotal variant, but TotalCost is written exactly as the object holds it,
    ''' with no recalculation on either side.
    ''' </summary>
    Public Shared Function UpdateTMS_ConsignmentCost(ByVal typTMS_ConsignmentCost As cls_TMS_ConsignmentCost,
                                              ByVal bIsQuote As Boolean,
                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bCompletedOk As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Update_TMS_ConsignmentCost(typTMS_ConsignmentCost, bIsQuote, typConnection)
            'Execute The SQL Statement
            bCompletedOk = typConnection.dbcConnector.ExecSQL(sSQL)

            ' Error Executing SQL
            If Not bCompletedOk Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                                      typConnection.dbcConnector.GetErrorException,
                                                      MsgBoxStyle.Critical)

            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bCompletedOk
    End Function

    ''' <summary>
    ''' Recomputes the total on the object and then runs an insert-or-update batch keyed by QuoteID
    ''' or ConsignmentID. GetSQL_Save_TMS_ConsignmentCost calls CalculateTotalCost again before
    ''' building the text.
    ''' </summary>
    Public Shared Function SaveConsignmentCost(ByVal typTMS_ConsignmentCost As cls_TMS_ConsignmentCost,
                                              ByVal bIsQuote As Boolean,
                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bCompletedOk As Boolean = False

        Try

            Dim sSQL As String = ""
            ' CalculateTotalCost changes the object the caller passed in, so its TotalCost is
            ' updated even if the save later fails.
            typTMS_ConsignmentCost.CalculateTotalCost()

            sSQL = GetSQL_Save_TMS_ConsignmentCost(typTMS_ConsignmentCost, bIsQuote, typConnection)
            'Execute The SQL Statement
            bCompletedOk = typConnection.dbcConnector.ExecSQL(sSQL)

            ' Error Executing SQL
            If Not bCompletedOk Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                                      typConnection.dbcConnector.GetErrorException,
                                                      MsgBoxStyle.Critical)

            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bCompletedOk
    End Function


    ''' <summary>
    ''' Saves the cost object hanging off a consignment. It passes ConsignmentCosts straight to the
    ''' cost overload of GetSQL_Save_TMS_ConsignmentCost, so QuoteID and ConsignmentID are used as
    ''' they already stand on that object. Unlike the consignment overload of that builder, nothing
    ''' copies typ_Consignment.ID onto them here.
    ''' </summary>
    Public Shared Function SaveConsignmentCost(ByVal typ_Consignment As cls_TMS_Consignment,
                                              ByVal bIsQuote As Boolean,
                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bCompletedOk As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Save_TMS_ConsignmentCost(typ_Consignment.ConsignmentCosts, bIsQuote, typConnection)
            'Execute The SQL Statement
            bCompletedOk = typConnection.dbcConnector.ExecSQL(sSQL)

            ' Error Executing SQL
            If Not bCompletedOk Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                                      typConnection.dbcConnector.GetErrorException,
                                                      MsgBoxStyle.Critical)

            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bCompletedOk
    End Function


    ''' <summary>
    ''' Executes a plain INSERT built from the object, with no existence check. Calling it twice for
    ''' the same key therefore adds a second row.
    ''' </summary>
    Public Shared Function InsertTMS_ConsignmentCost(ByVal typTMS_ConsignmentCost As cls_TMS_ConsignmentCost,
                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bCompletedOk As Boolean = False
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TMS_ConsignmentCost(typTMS_ConsignmentCost, typConnection)

            'Execute The SQL Statement
            bCompletedOk = typConnection.dbcConnector.ExecSQL(sSQL)

            ' Error Executing SQL
            If Not bCompletedOk Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name,
                                                      typConnection.dbcConnector.GetErrorException,
                                                      MsgBoxStyle.Critical)

            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bCompletedOk
    End Function

    ''' <summary>
    ''' Builds an INSERT of every column except ID, so whatever ID the object holds is not written.
    ''' Numeric fields are concatenated as literals through their default string conversion. Only
    ''' the forwarding reference goes through Str2SQL, which produces the quoted text form the
    ''' connector uses for strings.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentCost(ByVal typTMS_ConsignmentCost As cls_TMS_ConsignmentCost,
                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typTMS_ConsignmentCost

                sSQL = " INSERT INTO [TMS_ConsignmentCost] "

                sSQL += " ( "

                sSQL += "  [ConsignmentID] "

                sSQL += ", [QuoteID] "

                sSQL += ", [OnforwardCost] "

                sSQL += ", [OverrideOnforwardCost] "

                sSQL += ", [PreForwardCost] "

                sSQL += ", [OverridePreforwardCost] "

                sSQL += ", [ShippingCost] "

                sSQL += ", [SubContractorCost] "

                sSQL += ", [LinehaulCost] "

                sSQL += ", [LocalCost] "

                sSQL += ", [ExtraCost] "

                sSQL += ", [TotalCost] "

                sSQL += ", [Forwarding_OnforwarderID] "

                sSQL += ", [Forwarding_OnforwardingReference] "

                sSQL += " ) "


                sSQL += " VALUES "

                sSQL += " ( "

                ' The VALUES list must stay in the same order as the column list above; adding a
                ' column means adding it in both places.
                sSQL += "  " & .ConsignmentID

                sSQL += ", " & .QuoteID

                sSQL += ", " & .OnforwardCost

                sSQL += ", " & .OverrideOnforwardCost

                sSQL += ", " & .PreForwardCost

                sSQL += ", " & .OverridePreforwardCost

                sSQL += ", " & .ShippingCost

                sSQL += ", " & .SubContractorCost

                sSQL += ", " & .LinehaulCost

                sSQL += ", " & .LocalCost

                sSQL += ", " & .ExtraCost

                sSQL += ", " & .TotalCost

                sSQL += ", " & .Forwarding_OnforwarderID

                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Forwarding_OnforwardingReference)

                sSQL += " ) "


            End With

        Catch excError As Exception
            ' On failure the returned text becomes a call to the LogCriticalError procedure naming
            ' this method. A caller that executes the result therefore runs that call instead of a
            ' half-built statement.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns two UPDATE statements in one batch. The first writes every field from the object,
    ''' including its TotalCost. The second overwrites TotalCost in the database with the sum of the
    ''' seven cost columns, and the two override columns are not part of that sum. Example: with
    ''' costs 10, 5, 20, 0, 30, 15 and 2, the stored total becomes 82 whatever the object held.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentCost_WithTotal(ByVal typTMS_ConsignmentCost As cls_TMS_ConsignmentCost,
                                              ByVal bIsQuote As Boolean,
                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typTMS_ConsignmentCost

                sSQL = " UPDATE [TMS_ConsignmentCost] "

                sSQL += " SET "

                sSQL += "  [OnforwardCost] = " & .OnforwardCost

                sSQL += ", [OverrideOnforwardCost] = " & .OverrideOnforwardCost

                sSQL += ", [PreForwardCost] = " & .PreForwardCost

                sSQL += ", [OverridePreforwardCost] = " & .OverridePreforwardCost

                sSQL += ", [ShippingCost] = " & .ShippingCost

                sSQL += ", [SubContractorCost] = " & .SubContractorCost

                sSQL += ", [LinehaulCost] = " & .LinehaulCost

                sSQL += ", [LocalCost] = " & .LocalCost

                sSQL += ", [ExtraCost] = " & .ExtraCost

                sSQL += ", [TotalCost] = " & .TotalCost

                sSQL += ", [Forwarding_OnforwarderID] = " & .Forwarding_OnforwarderID

                sSQL += ", [Forwarding_OnforwardingReference] = " & typConnection.dbcConnector.Str2SQL(.Forwarding_OnforwardingReference)

                sSQL += " WHERE "

                ' With bIsQuote the row is matched on QuoteID, otherwise on ConsignmentID. Every
                ' row carrying that key is updated, not just one.
                If bIsQuote Then
                    sSQL += " [QuoteID] = " & .QuoteID
                Else
                    sSQL += " [ConsignmentID] = " & .ConsignmentID
                End If

                ' This second statement follows the first WHERE clause directly in the same batch,
                ' and the leading space keeps the two apart.
                sSQL += " UPDATE [TMS_ConsignmentCost] "


                sSQL += " SET "

                sSQL += " [TotalCost] = [OnforwardCost] + [PreforwardCost] + [ShippingCost] "
                sSQL += " + [SubContractorCost] + [LinehaulCost] + [LocalCost] + [ExtraCost] "

                sSQL += " WHERE "

                ' This key choice must match the one above, or the total would be recalculated on
                ' different rows from the ones just written.
                If bIsQuote Then
                    sSQL += " [QuoteID] = " & .QuoteID
                Else
                    sSQL += " [ConsignmentID] = " & .ConsignmentID
                End If

            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Same SET list and key choice as the WithTotal builder, but with a single statement. The
    ''' stored TotalCost is therefore whatever the object carries, and the caller must have computed
    ''' it beforehand if it matters.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentCost(ByVal typTMS_ConsignmentCost As cls_TMS_ConsignmentCost,
                                              ByVal bIsQuote As Boolean,
                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typTMS_ConsignmentCost

                sSQL = " UPDATE [TMS_ConsignmentCost] "

                sSQL += " SET "

                sSQL += "  [OnforwardCost] = " & .OnforwardCost

                sSQL += ", [OverrideOnforwardCost] = " & .OverrideOnforwardCost

                sSQL += ", [PreForwardCost] = " & .PreForwardCost

                sSQL += ", [OverridePreforwardCost] = " & .OverridePreforwardCost

                sSQL += ", [ShippingCost] = " & .ShippingCost

                sSQL += ", [SubContractorCost] = " & .SubContractorCost

                sSQL += ", [LinehaulCost] = " & .LinehaulCost

                sSQL += ", [LocalCost] = " & .LocalCost

                sSQL += ", [ExtraCost] = " & .ExtraCost

                sSQL += ", [TotalCost] = " & .TotalCost

                sSQL += ", [Forwarding_OnforwarderID] = " & .Forwarding_OnforwarderID

                sSQL += ", [Forwarding_OnforwardingReference] = " & typConnection.dbcConnector.Str2SQL(.Forwarding_OnforwardingReference)

                sSQL += " WHERE "

                If bIsQuote Then
                    sSQL += " [QuoteID] = " & .QuoteID
                Else
                    sSQL += " [ConsignmentID] = " & .ConsignmentID
                End If

            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Deletes by the row's own ID rather than by quote or consignment key. An object never loaded
    ''' from the table keeps its default ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentCost(ByVal typTMS_ConsignmentCost As cls_TMS_ConsignmentCost,
                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""



        Try
            sSQL = " DELETE [TMS_ConsignmentCost] "

            sSQL += " WHERE "

            sSQL += " [ID] = " & typTMS_ConsignmentCost.ID

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Builds a SELECT of all columns, in the names Populate_TMS_ConsignmentCost reads. sCondition
    ''' is appended verbatim, so it must bring its own leading space and keyword, such as " WHERE
    ''' [QuoteID] = 5". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ConsignmentCost(ByVal sCondition As String,
                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "

            sSQL += "  [ID] "

            sSQL += ", [ConsignmentID] "

            sSQL += ", [QuoteID] "

            sSQL += ", [OnforwardCost] "

            sSQL += ", [OverrideOnforwardCost] "

            sSQL += ", [PreForwardCost] "

            sSQL += ", [OverridePreforwardCost] "

            sSQL += ", [ShippingCost] "

            sSQL += ", [SubContractorCost] "

            sSQL += ", [LinehaulCost] "

            sSQL += ", [LocalCost] "

            sSQL += ", [ExtraCost] "

            sSQL += ", [TotalCost] "

            sSQL += ", [Forwarding_OnforwarderID] "

            sSQL += ", [Forwarding_OnforwardingReference] "

            sSQL += " FROM [TMS_ConsignmentCost] "

            sSQL += sCondition

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Ties the cost object to its parent before building the save batch. The parent's ID goes into
    ''' QuoteID or into ConsignmentID depending on bIsQuote, and the other key is set to 0. Example:
    ''' a quote with ID 42 yields QuoteID 42, ConsignmentID 0 and an existence test on QuoteID = 42.
    ''' </summary>
    Public Shared Function GetSQL_Save_TMS_ConsignmentCost(ByVal typConsignment As cls_TMS_Consignment, ByVal bIsQuote As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            If bIsQuote Then
                ' These assignments change the caller's ConsignmentCosts object in place, and the
                ' new keys remain on it after the call returns.
                typConsignment.ConsignmentCosts.QuoteID = typConsignment.ID
                typConsignment.ConsignmentCosts.ConsignmentID = 0
            Else
                typConsignment.ConsignmentCosts.QuoteID = 0
                typConsignment.ConsignmentCosts.ConsignmentID = typConsignment.ID
            End If
            sSQL = GetSQL_Save_TMS_ConsignmentCost(typConsignment.ConsignmentCosts, bIsQuote, typConnection)
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Produces a single batch that updates the row when one exists for the chosen key and inserts
    ''' it otherwise. The existence test, the update's WHERE clause and the insert all use the same
    ''' QuoteID or ConsignmentID field, so that field must already be set on typConCost.
    ''' </summary>
    Public Shared Function GetSQL_Save_TMS_ConsignmentCost(ByVal typConCost As cls_TMS_ConsignmentCost,
                                 ByVal bIsQuote As Boolean,
                                 ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            ' The insert branch writes the object's TotalCost as-is, so it is recalculated here
            ' first. The update branch also recomputes the total in SQL afterwards.
            typConCost.CalculateTotalCost()

            If bIsQuote Then
                ' IF EXISTS reads only the key column, so this test is independent of every cost
                ' value.
                sSQL = " IF EXISTS(SELECT ID FROM TMS_ConsignmentCost WHERE QuoteID = " & typConCost.QuoteID & ") "
            Else
                sSQL = " IF EXISTS(SELECT ID FROM TMS_ConsignmentCost WHERE ConsignmentID = " & typConCost.ConsignmentID & ") "
            End If


            sSQL += " BEGIN " & vbCrLf

            ' The inner builders catch their own exceptions. If one fails, its LogCriticalError
            ' call is what lands inside this BEGIN and END block.
            sSQL += GetSQL_Update_TMS_ConsignmentCost_WithTotal(typConCost, bIsQuote, typConnection) & vbCrLf

            sSQL += " END " & vbCrLf

            sSQL += " ELSE " & vbCrLf

            sSQL += " BEGIN " & vbCrLf

            sSQL += GetSQL_Insert_TMS_ConsignmentCost(typConCost, typConnection) & vbCrLf

            sSQL += " END "

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Looks up the cost row for a quote or a consignment by turning the ID into a WHERE clause on
    ''' QuoteID or ConsignmentID. The lookup itself is delegated to the string overload.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentCost(ByVal lTMS_ConsignmentID As Long, ByVal bIsQuote As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TMS_ConsignmentCost
        Dim typTMS_ConsignmentCost As New cls_TMS_ConsignmentCost

        Try

            If bIsQuote Then
                typTMS_ConsignmentCost = GetTMS_ConsignmentCost(" WHERE [QuoteID] = " & lTMS_ConsignmentID, typConnection)
            Else
                typTMS_ConsignmentCost = GetTMS_ConsignmentCost(" WHERE [ConsignmentID] = " & lTMS_ConsignmentID, typConnection)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ConsignmentCost

    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and maps the first returned row into an object. When
    ''' several rows match, only row 0 is read, and with no ORDER BY the database decides which one
    ''' that is. When no rows match, a fresh object with default values comes back.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentCost(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_TMS_ConsignmentCost
        Dim typTMS_ConsignmentCost As New cls_TMS_ConsignmentCost

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_ConsignmentCost(sSearchClause, typConnection)

            ' Populate_TMS_ConsignmentCost is called without lRow, so it reads row 0 through that
            ' parameter's default.
            typTMS_ConsignmentCost = Populate_TMS_ConsignmentCost(typConnection.dbcConnector.GetDataSet(sSQL),
                                           typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ConsignmentCost

    End Function


End Class
