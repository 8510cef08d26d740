' Applies the actual dimensions staged in ServerConsignmentDimensions for one server queue entry
' to a consignment's lines and to its per-package item lines, all inside one database transaction.
' Staged rows that carry an item line ID update or delete that item line, and then the parent
' consignment line's totals are rebuilt from its item lines. Other rows update the consignment
' line directly, creating it first when its ID is negative. On a split consignment, those rows
' also add or remove item lines to match the package count and spread weight and cubic across
' them. After a successful commit it may queue a label print request, adds the entry to the
' reprice list and clears the staging rows; on failure it rolls back and reports through the
' connection's error handler.
Imports LANTAVIA.Entities
Imports CommonLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports DBConnector

Partial Public Class clsServerQueue
	
#Region "ProcessUpdateConsignmentActuals"

	''' <summary>
	''' Returns True only when every staged row was applied and the commit succeeded. lstRePriceList
	''' is filled only on success, so the caller can reprice just the consignments that really
	''' changed.
	''' </summary>
	Private Shared Function ProcessUpdateConsignmentActuals(typServerQueue As cls_ServerQueue, _
										ByVal typConnection As IConnectionVars, ByVal lstRePriceList As List(Of cls_ServerQueue)) As Boolean

		' Tracks whether a transaction is open, so the Catch block rolls back only when
		' BeginTransaction has already run.
		Dim booInTransaction As Boolean = False

		Try

			Dim dstDimensions As DataSet
			Dim strSQL As String
			Dim dblTotalPackages As Decimal
			Dim dblJobTotalPackages As Decimal
			Dim booRtn As Boolean
			Dim booIsConsignmentSplit As Boolean
			Dim arrConsignmentLines() As cls_TMS_ConsignmentLine = Nothing
			Dim typNewLine As cls_TMS_ConsignmentLine = Nothing
			' Holds the last item line touched, either from a staged row or from a fresh insert;
			' LastPackageOnly label printing uses it to pick the item number.
			Dim lngLastItemLineID As Long
			' Stays zero unless the consignment is split; it then starts at the highest existing
			' item number and is incremented per inserted item line, so new ItemNo values continue
			' the sequence.
			Dim intMaxItemNo As Integer = 0
			Dim typConsignment As cls_TMS_Consignment = Nothing
			Dim typFreightType As cls_Param = Nothing
			Dim typPlanning As cls_TMS_ConsignmentPlanning
			Dim dvwItemLines As DataView = Nothing
			Dim typLabels As EPrintConsignLabels

			strSQL = "SELECT * FROM ServerConsignmentDimensions" _
				& " WHERE ServerQueueID = " & typServerQueue.ID

			dstDimensions = typConnection.dbcConnector.GetDataSet(strSQL)

			' Both an empty result and a read error end the call with False before any transaction
			' is opened, so nothing needs rolling back there.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDimensions)
				Case TrueFalseErrorType.[False]
					'Do Nothing
				Case TrueFalseErrorType.[Error]
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
														typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False
				Case TrueFalseErrorType.[True]
					typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, _
													"No Records found to process consignment dimensions")
					Return False
			End Select

			Call gcmlFunction.SetDefault(dstDimensions, "")
			Call gcmlFunction.MakeDefault(dstDimensions, "")

			' Every ExecTransaction call below joins this transaction, so a failure on any row
			' lets the whole batch be rolled back.
			typConnection.dbcConnector.BeginTransaction()
			booInTransaction = True

			' The split status and the label print mode are read from the first staged row only
			' and then apply to every row in the batch.
			booIsConsignmentSplit = clsConsignment.IsConsignmentSplit(CLng(dstDimensions.Tables(0).Rows(0)("ConsignmentID")), typConnection)
			typLabels = dstDimensions.Tables(0).Rows(0)("PrintLabelsFlag")

			If booIsConsignmentSplit Then
				intMaxItemNo = clsCNItemLine.GetMaxItemNo(typServerQueue.ReferenceID, typConnection)
			End If

			' Existing in-actual lines are loaded once before the loop; a matching line supplies
			' the package count currently stored for it.
			arrConsignmentLines = clsConsignmentLine.GetConsignmentLines(typServerQueue.ReferenceID, typConnection, EnumConsignmentLineTable.InActual, True)

			For intLoop As Integer = 0 To dstDimensions.Tables(0).Rows.Count - 1 Step 1

				' A positive CNItemLineID means the staged row targets an existing per-package
				' item line rather than a consignment line.
				If dstDimensions.Tables(0).Rows(intLoop)("CNItemLineID") > 0 Then
					'Detail lines were created
					lngLastItemLineID = dstDimensions.Tables(0).Rows(intLoop)("CNItemLineID")

					If dstDimensions.Tables(0).Rows(intLoop)("IsDeletionFlag") = YesNoType.Yes Then

						strSQL = String.Format("DELETE FROM TMS_CNItemLine WHERE ID ={0} ", dstDimensions.Tables(0).Rows(intLoop)("CNItemLineID"))

					Else

						' Rows with neither items nor pallets are skipped; booRtn is set True so
						' that a skipped last row does not make the batch look failed.
						If Val(dstDimensions.Tables(0).Rows(intLoop)("Items").ToString) <= 0 And _
							Val(dstDimensions.Tables(0).Rows(intLoop)("Pallets").ToString) <= 0 Then

							booRtn = True
							Continue For

						End If

						strSQL = "UPDATE TMS_CNitemLine SET Items = " & dstDimensions.Tables(0).Rows(intLoop)("Items")
						strSQL &= ", Pallets = " & dstDimensions.Tables(0).Rows(intLoop)("Pallets")
						strSQL &= ", Weight = " & dstDimensions.Tables(0).Rows(intLoop)("Weight")
						strSQL &= ", Height = " & dstDimensions.Tables(0).Rows(intLoop)("Height")
						strSQL &= ", Width = " & dstDimensions.Tables(0).Rows(intLoop)("Width")
						strSQL &= ", Length = " & dstDimensions.Tables(0).Rows(intLoop)("Length")
						strSQL &= ", Cubic = " & dstDimensions.Tables(0).Rows(intLoop)("Cubic")
						strSQL &= " WHERE ID = " & dstDimensions.Tables(0).Rows(intLoop)("CNItemLineID") & vbNewLine

					End If

					booRtn = typConnection.dbcConnector.ExecTransaction(strSQL)

					If booRtn Then

						' Rebuilds the parent consignment line from all of its item lines. The
						' LEFT JOIN with ISNULL means that when the deletion above removed the
						' last item line, the totals become 0 instead of the row being left
						' unchanged. Example: item heights 100, 100 and 120 give Height 120 and
						' two distinct heights, so HeightVariesFlag becomes 1.
						strSQL = "UPDATE TMS_ConsignmentLine SET Items = ISNULL(Lines.TotalItems, 0)" & vbNewLine
						strSQL &= ", Pallets = ISNULL(Lines.TotalPallets, 0)" & vbNewLine
						strSQL &= ", PalletSpaces = ISNULL(Lines.TotalPalletSpaces, 0)" & vbNewLine
						strSQL &= ", Weight = ISNULL(Lines.TotalWeight, 0)" & vbNewLine
						strSQL &= ", Cubic = ISNULL(Lines.TotalCubic, 0)" & vbNewLine
						strSQL &= ", DGWeightValue = ISNULL(Lines.DGWeightValue, 0)" & vbNewLine
						strSQL &= ", Height = ISNULL(Lines.MAxHeight, 0)" & vbNewLine
						strSQL &= ", Width = ISNULL(Lines.MaxWidth, 0)" & vbNewLine
						strSQL &= ", Length = ISNULL(Lines.MAxLength, 0)" & vbNewLine
						strSQL &= ", HeightVariesFlag = CASE WHEN ISNULL(Lines.NumHeights, 0) > 1 THEN 1 ELSE 0 END" & vbNewLine
						strSQL &= ", WidthVariesFlag = CASE WHEN ISNULL(Lines.NumWidths, 0) > 1 THEN 1 ELSE 0 END" & vbNewLine
						strSQL &= ", LengthVariesFlag = CASE WHEN ISNULL(Lines.NumLengths, 0) > 1 THEN 1 ELSE 0 END" & vbNewLine
						strSQL &= "FROM" & vbNewLine
						strSQL &= vbTab & "TMS_ConsignmentLine" & vbNewLine
						strSQL &= "LEFT JOIN " & vbNewLine
						strSQL &= vbTab & "(" & vbNewLine
						strSQL &= vbTab & vbTab & "SELECT SUM(Items) AS TotalItems" & vbNewLine
						strSQL &= vbTab & vbTab & ", SUM(Pallets) AS TotalPallets" & vbNewLine
						strSQL &= vbTab & vbTab & ", SUM(PalletSpaces) AS TotalPalletSpaces" & vbNewLine
						strSQL &= vbTab & vbTab & ", SUM(Weight) AS TotalWeight" & vbNewLine
						strSQL &= vbTab & vbTab & ", SUM(Cubic) AS TotalCubic" & vbNewLine
						strSQL &= vbTab & vbTab & ", SUM(DGWeightValue) AS DGWeightValue" & vbNewLine
						strSQL &= vbTab & vbTab & ", MAX(Height) AS MAxHeight" & vbNewLine
						strSQL &= vbTab & vbTab & ", MAX(Width) AS MaxWidth" & vbNewLine
						strSQL &= vbTab & vbTab & ", MAX(Length) AS MaxLength" & vbNewLine
						strSQL &= vbTab & vbTab & ", COUNT(DISTINCT Height) As NumHeights" & vbNewLine
						strSQL &= vbTab & vbTab & ", COUNT(DISTINCT Width) As NumWidths" & vbNewLine
						strSQL &= vbTab & vbTab & ", COUNT(DISTINCT Length) As NumLengths" & vbNewLine
						strSQL &= vbTab & vbTab & ", TMS_CNItemLine.ConsignmentLineID" & vbNewLine
						strSQL &= vbTab & vbTab & "FROM TMS_CNItemLine " & vbNewLine
						strSQL &= vbTab & vbTab & String.Format("WHERE TMS_CNItemLine.ConsignmentLineID = {0}", dstDimensions.Tables(0).Rows(intLoop)("ConsignmentLineID")) & vbNewLine
						strSQL &= vbTab & vbTab & "GROUP BY TMS_CNItemLine.ConsignmentLineID" & vbNewLine

						strSQL &= vbTab & ") AS Lines ON Lines.ConsignmentLineID = TMS_ConsignmentLine.ID" & vbNewLine
						strSQL &= String.Format("WHERE TMS_ConsignmentLine.ID = {0}", dstDimensions.Tables(0).Rows(intLoop)("ConsignmentLineID")) & vbNewLine

						booRtn = typConnection.dbcConnector.ExecTransaction(strSQL)

					End If

				Else
					If (Val(dstDimensions.Tables(0).Rows(intLoop)("Items").ToString) <= 0 And
						Val(dstDimensions.Tables(0).Rows(intLoop)("Pallets").ToString) <= 0) Then

						booRtn = True
						Continue For

					End If

					'Line manually inserted
					dblTotalPackages = dstDimensions.Tables(0).Rows(intLoop)("Items") + dstDimensions.Tables(0).Rows(intLoop)("Pallets")

					' A new line starts at zero stored packages, so every package on it counts as
					' added. Example: Items 2 + Pallets 1 = 3 against an existing 1 + 1 = 2 leaves
					' one item line to insert.
					dblJobTotalPackages = 0

					' A negative ConsignmentLineID marks a line not yet in the database. The new
					' ID is written back into the row so that the update and reference SQL further
					' down target the real line.
					If dstDimensions.Tables(0).Rows(intLoop)("ConsignmentLineID") < 0 Then

						'Add New Line
						booRtn = CreateNewConsignmentLine(typServerQueue, dstDimensions.Tables(0).Rows(intLoop)("ConsignmentLineID"), _
														typConnection, typNewLine)

						If booRtn = False Then

							Exit For

						End If

						dstDimensions.Tables(0).Rows(intLoop)("ConsignmentLineID") = typNewLine.ID

					Else

						' The matching line is kept in typNewLine, because its stored weight,
						' cubic and sizes are compared against the staged values further down.
						For Each typLine As cls_TMS_ConsignmentLine In arrConsignmentLines

							If typLine.ID = dstDimensions.Tables(0).Rows(intLoop)("ConsignmentLineID") Then
								dblJobTotalPackages = typLine.Items + typLine.Pallets
								typNewLine = typLine
								Exit For
							End If

						Next

					End If

					strSQL = "UPDATE TMS_ConsignmentLine SET Items = " & dstDimensions.Tables(0).Rows(intLoop)("Items")
					strSQL &= ", Pallets = " & dstDimensions.Tables(0).Rows(intLoop)("Pallets")
					strSQL &= ", Weight = " & dstDimensions.Tables(0).Rows(intLoop)("Weight")
					strSQL &= ", Height = " & dstDimensions.Tables(0).Rows(intLoop)("Height")
					strSQL &= ", Width = " & dstDimensions.Tables(0).Rows(intLoop)("Width")
					strSQL &= ", Length = " & dstDimensions.Tables(0).Rows(intLoop)("Length")
					strSQL &= ", Cubic = " & dstDimensions.Tables(0).Rows(intLoop)("Cubic")
					strSQL &= " WHERE ID = " & dstDimensions.Tables(0).Rows(intLoop)("ConsignmentLineID")

					booRtn = typConnection.dbcConnector.ExecTransaction(strSQL)

					' Item lines are added or removed only on a split consignment whose package
					' count actually changed.
					If booRtn AndAlso dblTotalPackages <> dblJobTotalPackages AndAlso booIsConsignmentSplit Then

						' The consignment and its freight type parameter are loaded once, on first
						' need, and reused for every later row.
						If typConsignment Is Nothing Then

							typConsignment = clsConsignment.GetConsignment(typServerQueue.ReferenceID, typConnection,
																			True, False)
							typFreightType = clsParamVar.GetClass(typConnection, "FREIGHT_TYPE", _
																typConsignment.FreightTypeID, False)
						End If

						If dblTotalPackages > dblJobTotalPackages Then

							' Inserts one item line per extra package. Each new line holds a
							' single item or a single pallet, depending on whether the row has
							' items, with weight and cubic divided evenly and rounded to six
							' places; the rounding remainder is settled by the update further
							' down.
							For intNewPkgNo As Integer = 1 To CInt(dblTotalPackages - dblJobTotalPackages) Step 1

								intMaxItemNo = intMaxItemNo + 1

								strSQL = "INSERT INTO TMS_CNItemLine(ItemNo, ConsignmentLineID, Barcode, Items, Pallets, Weight, Cubic, Length, Width, Height, ConsignmentID)"
								strSQL &= "VALUES(" & intMaxItemNo & ", " & typNewLine.ID
								strSQL &= ", " & typConnection.dbcConnector.Str2SQL(clsConsignmentLabel.GetItemBarcodeUsingMergeFormat(typServerQueue.ReferenceID,
																						intMaxItemNo, typNewLine.ID, typConnection))

								If dstDimensions.Tables(0).Rows(intLoop)("Items") > 0 Then
									strSQL &= ", 1, 0"
								Else
									strSQL &= ", 0, 1"
								End If

								strSQL &= ", " & gcmlFunction.RoundNumber(dstDimensions.Tables(0).Rows(intLoop)("Weight") / dblTotalPackages, 6)
								strSQL &= ", " & gcmlFunction.RoundNumber(dstDimensions.Tables(0).Rows(intLoop)("Cubic") / dblTotalPackages, 6)
								strSQL &= ", " & dstDimensions.Tables(0).Rows(intLoop)("Length")
								strSQL &= ", " & dstDimensions.Tables(0).Rows(intLoop)("Width")
								strSQL &= ", " & dstDimensions.Tables(0).Rows(intLoop)("Height")
								strSQL &= ", " & dstDimensions.Tables(0).Rows(intLoop)("ConsignmentID")
								strSQL &= ")"

								booRtn = typConnection.dbcConnector.ExecTransaction(strSQL)

								If booRtn Then

									' The identity of the insert becomes the new item line's ID.
									' It is also kept as the last item line for label printing.
									lngLastItemLineID = typConnection.dbcConnector.Identity()

									' Each new item line gets a planning row at the pickup depot.
									' Its location type and status come from parameter lookups,
									' chosen first by the freight type's flag fields 4 and 5, then
									' by AutoPickup.
									typPlanning = New cls_TMS_ConsignmentPlanning

									typPlanning.ConsignmentID = typServerQueue.ReferenceID
									typPlanning.CNItemLineID = lngLastItemLineID
									typPlanning.InActualFlag = 1

									typPlanning.LocationReferenceID = typConsignment.PickupDepotID

									If (typFreightType.GetFlagField(4) And _
										typFreightType.GetFlagField(5)) <> 0 Then

										typPlanning.LocationReferenceTypeID = clsParamVar.GetID(typConnection, _
																							"TRACKING_LOCATION", 7, _
																							ReturnTypes.NumField1, _
																							False)
										typPlanning.StatusID = clsParamVar.GetID(typConnection, _
																				"TRACKING_STATUS", 19, _
																				ReturnTypes.NumField1, _
																				False)

									ElseIf typConsignment.AutoPickup = 1 Then

										typPlanning.LocationReferenceTypeID = clsParamVar.GetID(typConnection, _
																								"TRACKING_LOCATION", 3, _
																								ReturnTypes.NumField1, _
																								False)
										typPlanning.StatusID = clsParamVar.GetID(typConnection, _
																				"TRACKING_STATUS", 3, _
																				ReturnTypes.NumField1, _
																				False)

									Else

										typPlanning.LocationReferenceTypeID = clsParamVar.GetID(typConnection, _
																				"TRACKING_LOCATION", 1, _
																				ReturnTypes.NumField1, _
																				False)
										typPlanning.StatusID = clsParamVar.GetID(typConnection, _
																				"TRACKING_STATUS", 1, _
																				ReturnTypes.NumField1, _
																				False)

									End If

									strSQL = clsConsignmentPlanning.GetSQL_Insert_TMS_ConsignmentPlanning(typPlanning, typConnection)

									booRtn = typConnection.dbcConnector.ExecTransaction(strSQL)

								End If

								' Exit For here leaves only the package loop; the False result
								' then skips the remaining steps and stops the row loop at its end
								' check.
								If booRtn = False Then

									Exit For

								End If

							Next

						Else

							' All item lines of the consignment are loaded once; the RowFilter
							' then narrows the view to the current consignment line.
							If dvwItemLines Is Nothing Then
								dvwItemLines = clsCNItemLine.GetConsignmentItems(typServerQueue.ReferenceID, typConnection)
							End If

							dvwItemLines.RowFilter = "ConsignmentLineID = " & dstDimensions.Tables(0).Rows(intLoop)("ConsignmentLineID")

							' Removes item lines from the end of the filtered view until its count
							' equals the new package total. Dependent manifest, planning and
							' transport package rows are deleted in the same batch, before the
							' item line itself.
							Do While dvwItemLines.Count > dblTotalPackages

								strSQL = "DELETE FROM TMS_ManifestLine WHERE ConsignmentID = " & typServerQueue.ReferenceID
								strSQL &= " AND CNItemLineID = " & dvwItemLines.Item(dvwItemLines.Count - 1)("ID") & vbNewLine

								strSQL &= " DELETE FROM TMS_ConsignmentPlanning WHERE ConsignmentID = " & typServerQueue.ReferenceID
								strSQL &= " AND CNItemLineID = " & dvwItemLines.Item(dvwItemLines.Count - 1)("ID") & vbNewLine
								strSQL &= " DELETE FROM TMS_TransportPackageLine WHERE ConsignmentID = " & typServerQueue.ReferenceID
								strSQL &= " AND CNItemLineID = " & dvwItemLines.Item(dvwItemLines.Count - 1)("ID") & vbNewLine
								strSQL &= " DELETE FROM TMS_TransportPackageManifestLine WHERE ConsignmentID = " & typServerQueue.ReferenceID
								strSQL &= " AND CNItemLineID = " & dvwItemLines.Item(dvwItemLines.Count - 1)("ID") & vbNewLine
								strSQL &= " DELETE FROM TMS_CNItemLine WHERE ID = " & dvwItemLines.Item(dvwItemLines.Count - 1)("ID") & vbNewLine

								booRtn = typConnection.dbcConnector.ExecTransaction(strSQL)

								' Deleting the row from the view lowers Count; without it the loop
								' would never end.
								dvwItemLines.Item(dvwItemLines.Count - 1).Delete()

								If booRtn = False Then

									' Inside this Do loop, Exit For leaves the outer row loop
									' directly, so the failure goes straight to the rollback.
									Exit For

								End If

							Loop

						End If

					End If

					' Weight is compared only on a split consignment, while a changed cubic or
					' package count always triggers the redistribution.
					If booRtn AndAlso ((booIsConsignmentSplit AndAlso typNewLine.Weight <> dstDimensions.Tables(0).Rows(intLoop)("Weight")) Or _
						typNewLine.Cubic <> dstDimensions.Tables(0).Rows(intLoop)("Cubic") Or _
						(dblTotalPackages <> dblJobTotalPackages)) Then

						strSQL = "UPDATE TMS_CNItemLine SET Weight = " & gcmlFunction.RoundNumber(dstDimensions.Tables(0).Rows(intLoop)("Weight") / dblTotalPackages, 6)
						strSQL &= ", Cubic = " & gcmlFunction.RoundNumber(dstDimensions.Tables(0).Rows(intLoop)("Cubic") / dblTotalPackages, 6)
						strSQL &= " FROM TMS_CNItemLine "
						strSQL &= " WHERE TMS_CNItemLine.ConsignmentLineID = " & dstDimensions.Tables(0).Rows(intLoop)("ConsignmentLineID") & vbNewLine

						' The item line with the highest ID absorbs the rounding remainder.
						' Example: weight 100 over 3 packages gives 33.333333 each, and the last
						' line gets 100 - 2 × 33.333333 = 33.333334, so the parts add up exactly.
						If dblTotalPackages > 1 Then
							strSQL &= "UPDATE TMS_CNItemLine SET Weight = " & dstDimensions.Tables(0).Rows(intLoop)("Weight") - _
									((dblTotalPackages - 1) * gcmlFunction.RoundNumber(dstDimensions.Tables(0).Rows(intLoop)("Weight") / dblTotalPackages, 6))
							strSQL &= ", Cubic = " & dstDimensions.Tables(0).Rows(intLoop)("Cubic") - _
									((dblTotalPackages - 1) * gcmlFunction.RoundNumber(dstDimensions.Tables(0).Rows(intLoop)("Cubic") / dblTotalPackages, 6))
							strSQL &= " WHERE ID = (SELECT TOP 1 ID FROM TMS_CNItemLine"
							strSQL &= " WHERE ConsignmentLineID = " & dstDimensions.Tables(0).Rows(intLoop)("ConsignmentLineID")
							strSQL &= " ORDER BY ID DESC) "
						End If

						booRtn = typConnection.dbcConnector.ExecTransaction(strSQL)

					End If


					' Copies the staged sizes onto every item line of the consignment line.
					' Because all of them then share one value, the three varies flags are reset
					' to 0.
					If booRtn AndAlso ((booIsConsignmentSplit AndAlso typNewLine.Height <> dstDimensions.Tables(0).Rows(intLoop)("Height")) Or _
						(typNewLine.Length <> dstDimensions.Tables(0).Rows(intLoop)("Length")) Or _
						(typNewLine.Width <> dstDimensions.Tables(0).Rows(intLoop)("Width"))) Then

						' we wil set it temprorarily to the first one and will need to be changed if it varies
						strSQL = String.Format("UPDATE TMS_ConsignmentLine SET HeightVariesFlag = 0, WidthVariesFlag = 0, LengthVariesFlag = 0 WHERE ID = {0}", typNewLine.ID) & vbNewLine
						strSQL &= String.Format("UPDATE TMS_CNItemLine SET Height = {0}", dstDimensions.Tables(0).Rows(intLoop)("Height"))
						strSQL &= String.Format(", Length = {0} ", dstDimensions.Tables(0).Rows(intLoop)("Length"))
						strSQL &= String.Format(", Width = {0} ", dstDimensions.Tables(0).Rows(intLoop)("Width"))
						strSQL &= String.Format(" WHERE ConsignmentLineID = {0}", typNewLine.ID)

						booRtn = typConnection.dbcConnector.ExecTransaction(strSQL)

					End If

				End If

				' This runs for both kinds of row: a non-empty LineReference is stored on the
				' consignment line named by the row's ConsignmentLineID.
				If booRtn AndAlso dstDimensions.Tables(0).Rows(intLoop)("LineReference").ToString <> "" Then

					strSQL = String.Format("UPDATE TMS_ConsignmentLine SET Reference = {0} WHERE ID = {1}", typConnection.dbcConnector.Str2SQL(dstDimensions.Tables(0).Rows(intLoop)("LineReference").ToString), dstDimensions.Tables(0).Rows(intLoop)("ConsignmentLineID"))

					booRtn = typConnection.dbcConnector.ExecTransaction(strSQL)

				End If

				' Any failed step ends the loop, leaving booRtn False for the rollback below.
				If booRtn = False Then

					Exit For

				End If

			Next

			' The commit happens only when every row succeeded; a failed commit also leaves booRtn
			' False and leads into the rollback path.
			If booRtn Then

				booRtn = typConnection.dbcConnector.CommitTransaction()
				booInTransaction = False

			End If

			' The print request is inserted after the commit, outside the transaction, and its
			' result does not change the value returned.
			If booRtn AndAlso typLabels <> EPrintConsignLabels.None Then

				Dim typPrintRequest As New cls_PrintRequest

				typPrintRequest.DocumentType = EnumPrintRequestDocumentType.Consignment
				typPrintRequest.DocumentID = typServerQueue.ReferenceID
				typPrintRequest.PrinterAreaID = typServerQueue.PrinterAreaID
				typPrintRequest.UserID = typServerQueue.UserID

				' With LastPackageOnly, both ends of the item range are set to the last touched
				' item line's number; other modes leave the range unset.
				If typLabels = EPrintConsignLabels.LastPackageOnly Then
					Dim typLastLine As cls_TMS_CNItemLine = clsCNItemLine.GetTMS_CNItemLine(lngLastItemLineID, typConnection)
					typPrintRequest.FromItemNo = typLastLine.ItemNo
					typPrintRequest.ToItemNo = typLastLine.ItemNo
				End If

				clsPrintRequest.InsertPrintRequest(typPrintRequest, typConnection)

			End If

			' A failed step may leave no stored exception, so an empty Exception is created to
			' give the error handler an object to report.
			If Not booRtn Then

				typConnection.dbcConnector.RollbackTransaction()
				booInTransaction = False

				Dim objException As Exception = typConnection.dbcConnector.GetErrorException

				If objException Is Nothing Then
					objException = New Exception
				End If

				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
														objException, MsgBoxStyle.Critical)

			End If

			' The staging rows are deleted only after success and outside the transaction, so a
			' failed entry keeps its rows for another attempt.
			If booRtn Then

				lstRePriceList.Add(typServerQueue)

				Call typConnection.dbcConnector.ExecSQL("DELETE FROM ServerConsignmentDimensions" _
			  & " WHERE ServerQueueID = " & typServerQueue.ID)


				Call typConnection.dbcConnector.ExecSQL("DELETE FROM ServerConsignmentNewLine" _
			  & " WHERE ServerQueueID = " & typServerQueue.ID)

			End If

			Return booRtn

		Catch ex As Exception

			' Rolls back only when the exception came after BeginTransaction and before a commit
			' or rollback had closed the transaction.
			If booInTransaction Then
				typConnection.dbcConnector.RollbackTransaction()
			End If

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
												ex, MsgBoxStyle.Critical)

			Return False

		End Try

	End Function

#End Region

End Class
