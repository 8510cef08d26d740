' Fills a DevExpress combo box with either commodity entries from the Param table or active
' products, each wrapped in a ProductItem. PopulateProductCombo has LoadProductDetails fill a
' list, then copies that list into the combo only when the load succeeded, so a failed query
' leaves the existing items in place. ProductItem displays and sorts by its code.
Imports DevExpress.XtraEditors.Controls
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsConsignmentProductCombo

    ''' <summary>
    ''' The connection is kept only so the item can report its own errors through Err_Handler.
    ''' </summary>
    Public Class ProductItem
        Implements IComparable
        Implements IEquatable(Of ProductItem)

        ' field
        Dim _typConnection As IConnectionVars
        Dim _lProductID As Long
        Dim _sProductCode As String
        Dim _sProductDesc As String

        ' properties
        Public Property ProductID As Long
            Get
                Return _lProductID
            End Get
            Set(value As Long)
                Try
                    _lProductID = value
                Catch ex As Exception
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                End Try
            End Set
        End Property

        Public Property ProductCode As String
            Get
                Return _sProductCode
            End Get
            Set(value As String)
                _sProductCode = value
            End Set
        End Property
        Public Property ProductDesc As String
            Get
                Return _sProductDesc
            End Get
            Set(value As String)
                _sProductDesc = value
            End Set
        End Property

        ' constructor
        Public Sub New(typConnection As IConnectionVars)
            Try
                _lProductID = 0
                _sProductCode = ""
                _sProductDesc = ""
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        Public Sub New(InProductID As Long, InProductCode As String, InProductDesc As String, typConnection As IConnectionVars)
            Try
                _lProductID = InProductID
                _sProductCode = InProductCode
                _sProductDesc = InProductDesc
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ' override
        Public Overrides Function ToString() As String
            ' The combo shows this code as the item's text.
            Return _sProductCode.ToString
        End Function

        ' iComparable
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            Try
                If obj Is Nothing Then Return 1
                Return Collections.Comparer.Default.Compare(_sProductCode, CType(obj, ProductItem).ProductCode)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return 1
        End Function

        ' iEquatable
        Public Overloads Function Equals(other As ProductItem) As Boolean Implements IEquatable(Of ProductItem).Equals
            If other Is Nothing Then
                Return False
            Else
                ' Equals(Me, other) resolves to the shared Object.Equals. ProductItem overrides no
                ' Equals(Object), so that falls back to reference equality. Two items with the
                ' same ID and code are therefore unequal unless they are the same instance.
                Return Equals(Me, other)
            End If
        End Function
    End Class

    ''' <summary>
    ''' Refills glStaff in place and returns True whenever the query ran, even with no rows. Returns
    ''' False on a query error or a caught exception; glStaff is then unchanged or only partly
    ''' filled. lDebtorID and lFreightTypeID are ignored when bUseCommodityParam is False.
    ''' </summary>
    Public Shared Function LoadProductDetails(ByRef glStaff As List(Of ProductItem), bUseCommodityParam As Boolean, typConnection As IConnectionVars, Optional lDebtorID As Long = 0, Optional lFreightTypeID As Long = -1) As Boolean
        Try
            Dim dtsDataset As DataSet
            Dim sSQL As String = ""

            'bUseCommodityParam is so we can idenity between commodity and product
            If bUseCommodityParam Then
                ' get the commodity type to see if the rules follow a type
                Dim bShowDangerousGoods As Boolean = clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ReturnTypes.ID, lFreightTypeID, ReturnTypes.FlagField4, False)
                Dim bShowControlledGoods As Boolean = clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ReturnTypes.ID, lFreightTypeID, ReturnTypes.FlagField5, False)

                sSQL = " SELECT  "
                sSQL &= " P.ID "
                sSQL &= " ,P.Code "
                sSQL &= " ,P.Description "
                sSQL &= " FROM [Param] P"
                ' A commodity is offered when this debtor has an active, allowed link to it, or
                ' when its Numfield2 names the debtor. It is also offered when it names no debtor
                ' and no debtor has an active allowed link. An active BlockUse link for this
                ' debtor removes it in every case. With debtor 42, a commodity with Numfield2 0
                ' and no allowed links anywhere is listed unless debtor 42 blocks it.
                sSQL &= " LEFT JOIN TMS_CommodityDebtor AS CD ON CD.CommodityID = P.ID AND CD.DebtorID =  " & lDebtorID & " AND CD.Active = 1 AND CD.AllowUse = 1"
                sSQL &= " WHERE P.Param = 'COMMODITY' AND P.Active = 1 "
                sSQL &= " AND ( (CD.ID > 0 OR P.Numfield2 = " & lDebtorID & ")"
                sSQL &= " OR ( P.Numfield2 = 0 AND Not EXISTS(Select ID FROM TMS_CommodityDebtor Where TMS_CommodityDebtor.CommodityID = P.ID  AND TMS_CommodityDebtor.Active = 1 AND TMS_CommodityDebtor.AllowUse = 1)))"
                sSQL &= " AND Not EXISTS(Select ID FROM TMS_CommodityDebtor Where TMS_CommodityDebtor.CommodityID = P.ID AND TMS_CommodityDebtor.DebtorID = " & lDebtorID & " AND TMS_CommodityDebtor.Active = 1 AND TMS_CommodityDebtor.BlockUse = 1)"

                'types
                sSQL &= " AND FlagField4 = " & clsCommonFunctions.BooleanToYesNo(bShowDangerousGoods, typConnection)
                ' The commodity's flags must equal the freight type's flags. A freight type with
                ' neither flag therefore lists only commodities with neither flag set.
                sSQL &= " AND FlagField5 = " & clsCommonFunctions.BooleanToYesNo(bShowControlledGoods, typConnection)

                sSQL &= " ORDER BY [Code] "
            Else
                sSQL = " SELECT  "
                sSQL &= " ID "
                sSQL &= " ,Code "
                sSQL &= " ,LongDescription AS Description "
                sSQL &= " FROM [Product] "
                sSQL &= " WHERE Active = 1 "
                sSQL &= " ORDER BY [Code] "
            End If

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.eError
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                ' An empty result still clears glStaff, so the caller's list always reflects the
                ' latest successful query.
                Case TrueFalseErrorType.False, TrueFalseErrorType.True
                    glStaff.Clear()

                    For intRow = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        ' A row with ID 0 is never added.
                        If dtsDataset.Tables(0).Rows(intRow)("ID") = 0 Then
                        Else
                            Dim Staff As New ProductItem(CLng(dtsDataset.Tables(0).Rows(intRow)("ID")), CStr(dtsDataset.Tables(0).Rows(intRow)("Code")), CStr(dtsDataset.Tables(0).Rows(intRow)("Description")), typConnection)
                            glStaff.Add(Staff)
                        End If
                    Next intRow
                    Return True

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return LoadProductDetails
    End Function

    ''' <summary>
    ''' The combo is cleared when nothing matches. Otherwise all its items are replaced between
    ''' BeginUpdate and EndUpdate, so the control redraws once.
    ''' </summary>
    Public Shared Sub PopulateProductCombo(ByRef cbComboProduct As DevExpress.XtraEditors.Repository.RepositoryItemComboBox, bUseCommodityParam As Boolean, lFreightTypeID As Long, typConnection As IConnectionVars, Optional lDebtorID As Long = 0) 'bUseCommodityParam is so we can idenity between commodity and product
        Try
            Dim glcSPBneItems As New List(Of ProductItem)
            Dim comboBoxItems As ComboBoxItemCollection = cbComboProduct.Items

            If LoadProductDetails(glcSPBneItems, bUseCommodityParam, typConnection, lDebtorID, lFreightTypeID) Then
                If glcSPBneItems.Count > 0 Then
                    'clear combo then add / remove items to / from combo   
                    comboBoxItems.BeginUpdate()
                    comboBoxItems.Clear()

                    For Each ItemInList As ProductItem In glcSPBneItems
                        comboBoxItems.Add(ItemInList)
                    Next

                    comboBoxItems.EndUpdate()
                Else
                    comboBoxItems.Clear()
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
