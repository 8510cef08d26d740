' Supplies depot choices for a DevExpress combo-box editor. Active depots are read through the
' depot entity list and wrapped as DepotItem objects holding ID, code and description. These items
' are then placed into a new repository combo item. DepotItem displays and sorts by its
' description, and each step reports errors to the connection's error handler and falls back to an
' empty result.
Imports DevExpress.XtraEditors.Controls
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports DevExpress.XtraEditors.Repository

Public Class clsConsignmentDepotCombo
    Public Class DepotItem
        Implements IComparable
        Implements IEquatable(Of DepotItem)
        ' Backing store for DepotID property.   
        Private _typConnection As IConnectionVars
        Private _DepotID As Long
        Private _DepotCode As String
        Private _DepotDesc As String

        ' Public DepotID property.   
        Public Property DepotID() As Long
            Get
                Return _DepotID
            End Get
            Set(ByVal value As Long)
                _DepotID = value
            End Set
        End Property

        Public Property DepotCode() As String
            Get
                Return _DepotCode
            End Get
            Set(ByVal value As String)
                _DepotCode = value
            End Set
        End Property

        Public Property DepotDesc() As String
            Get
                Return _DepotDesc
            End Get
            Set(ByVal value As String)
                _DepotDesc = value
            End Set
        End Property

        ''' <summary>
        ''' Creates an empty item with ID 0 and an empty code and description.
        ''' </summary>
        Public Sub New(ByVal typConnection As IConnectionVars)
            Try
                Me.DepotID = 0
                Me.DepotCode = ""
                Me.DepotDesc = ""
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
        Public Sub New(ByVal lDepotID As Long, ByVal sDepotCode As String, ByVal sDepotDesc As String, ByVal typConnection As IConnectionVars)
            Try
                Me.DepotID = lDepotID
                Me.DepotCode = sDepotCode
                Me.DepotDesc = sDepotDesc
                _typConnection = typConnection
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' The combo displays this text, so the description is what the user sees and picks.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return DepotDesc.ToString
        End Function

        ''' <summary>
        ''' Orders items by description with String.Compare; a Nothing argument sorts before this
        ''' item, and an argument that is not a DepotItem fails the cast, is reported and also
        ''' yields 1.
        ''' </summary>
        Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Try
                If obj Is Nothing Then Return 1
                Return String.Compare(Me.DepotDesc, CType(obj, DepotItem).DepotDesc)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                Return 1
            End Try
        End Function

        ''' <summary>
        ''' Object.Equals(Me, other) falls back to Equals(Object), which this class does not
        ''' override, so two items are equal only when they are the same instance, not when their
        ''' IDs match.
        ''' </summary>
        Public Overloads Function Equals(ByVal other As DepotItem) As Boolean Implements IEquatable(Of DepotItem).Equals
            If other Is Nothing Then
                Return False
            Else
                Return Object.Equals(Me, other)
            End If
        End Function
    End Class

    Public Shared Function LoadDepotDetails(typConnection As IConnectionVars) As List(Of DepotItem)
        Dim lstCNDepots As List(Of DepotItem)
        lstCNDepots = New List(Of DepotItem)
        Try

            ' Only rows with Active = 1 are loaded, in the order the depot list returns them.
            For Each cCNDepot As cls_TMS_Depot In clsTMS_Depot.GetTMS_DepotList("WHERE Active = 1", typConnection)
                lstCNDepots.Add(New DepotItem(cCNDepot.ID, cCNDepot.Code, cCNDepot.Name, typConnection))
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' On failure any partly filled list is replaced, so callers get an empty list and
            ' never Nothing.
            lstCNDepots = New List(Of DepotItem)
        End Try

        Return lstCNDepots
    End Function

    Public Shared Function PopulateDepotCombo(typConnection As IConnectionVars) As RepositoryItemComboBox
        Dim riDepot As New RepositoryItemComboBox
        Try
            Dim lstDepots As List(Of DepotItem) = LoadDepotDetails(typConnection)
            Dim collItems As ComboBoxItemCollection
            collItems = riDepot.Items

            ' BeginUpdate and EndUpdate batch the changes so the collection refreshes once after
            ' all depots are added.
            collItems.BeginUpdate()
            collItems.Clear()
            collItems.AddRange(lstDepots)

            collItems.EndUpdate()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' On failure a fresh empty editor is returned so the caller still gets a usable combo.
            riDepot = New RepositoryItemComboBox
        End Try
        Return riDepot
    End Function
End Class
