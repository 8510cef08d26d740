' Supplies revenue classifications to a DevExpress combo box editor.
' LoadRevenueClassificationDetails reads the REVENUE_CLASSIFICATION parameter list and wraps each
' entry in a RevenueClassificationItem, and PopulateRevenueClassificationCombo puts those items
' into a new RepositoryItemComboBox. The items display their code, sort by code, and keep the
' connection only so CompareTo can report errors.
Imports DevExpress.XtraEditors.Repository
Imports System.ComponentModel
Imports DevExpress.XtraEditors.Controls

Public Class clsConsignmentRevenueClassificationCombo
    Public Class RevenueClassificationItem
        Implements IComparable
        Implements IEquatable(Of RevenueClassificationItem)

        Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
        Public Property RevenueClassificationID As Long
        Public Property RevenueClassificationCode As String
        Public Property RevenueClassificationDesc As String

        Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                RevenueClassificationID = 0
                RevenueClassificationCode = ""
                RevenueClassificationDesc = ""
                _typConnection = typConnection
            Catch e As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
            End Try
        End Sub

        Public Sub New(ByVal lRevenueClassificationID As Long, sRevenueClassificationCode As String, sRevenueClassificationDesc As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
            Try
                Me.RevenueClassificationID = lRevenueClassificationID
                Me.RevenueClassificationCode = sRevenueClassificationCode
                Me.RevenueClassificationDesc = sRevenueClassificationDesc
                Me._typConnection = typConnection
            Catch e As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
            End Try
        End Sub

        Public Overrides Function ToString() As String
            Return RevenueClassificationCode.ToString()
        End Function

        ''' <summary>
        ''' Orders items by code using String.Compare's culture-sensitive comparison, and Nothing
        ''' sorts before any item. An object that is not a RevenueClassificationItem fails the cast,
        ''' is reported, and compares as 1.
        ''' </summary>
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            Try
                If obj Is Nothing Then Return 1
                Return String.Compare(Me.RevenueClassificationCode, DirectCast(obj, RevenueClassificationItem).RevenueClassificationCode)
            Catch e As Exception
                Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
            End Try
            Return 1
        End Function
        ''' <summary>
        ''' Equality is decided by Object.Equals, and with no Equals(Object) override in this class
        ''' that is reference identity, so two separate items with the same ID and code are not
        ''' equal.
        ''' </summary>
        Public Overloads Function Equals(other As RevenueClassificationItem) As Boolean Implements IEquatable(Of RevenueClassificationItem).Equals
            Return If(other Is Nothing, False, Object.Equals(Me, other))
        End Function
    End Class
    Public Shared Function LoadRevenueClassificationDetails(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of RevenueClassificationItem)
        Dim RevenueClassifications As New List(Of RevenueClassificationItem)

        Try
            ' Items keep the order GetParamList returns them in, filtered by the fixed parameter
            ' name REVENUE_CLASSIFICATION.
            For Each typRevenueClassification In ManageParameters.clsParam.GetParamList(String.Format("WHERE Param = '{0}'", "REVENUE_CLASSIFICATION"), typConnection.chlHandler)
                RevenueClassifications.Add(New RevenueClassificationItem(typRevenueClassification.ID, typRevenueClassification.Code, typRevenueClassification.Description, typConnection))
            Next
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
            ' Any failure drops the items added so far, so the caller gets either the full list or
            ' an empty one.
            RevenueClassifications = New List(Of RevenueClassificationItem)
        End Try

        Return RevenueClassifications
    End Function
    ''' <summary>
    ''' Returns a new editor on each call; BeginUpdate and EndUpdate wrap the clear and the add so
    ''' the item collection reports the change once. On error a fresh empty editor replaces the
    ''' partly filled one.
    ''' </summary>
    Public Shared Function PopulateRevenueClassificationCombo(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As RepositoryItemComboBox
        Dim RevenueClassificationComboF As New RepositoryItemComboBox
        Try
            Dim RevenueClassifications = LoadRevenueClassificationDetails(typConnection)
            With RevenueClassificationComboF.Items
                .BeginUpdate()
                .Clear()
                .AddRange(RevenueClassifications)
                .EndUpdate()
            End With
        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, e, MsgBoxStyle.Critical)
            RevenueClassificationComboF = New RepositoryItemComboBox
        End Try
        Return RevenueClassificationComboF
    End Function
End Class
