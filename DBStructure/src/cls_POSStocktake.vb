' Holds a stocktake's ID, snapshot number, status ID and status value, and raises PropertyChanged
' from each setter so data-bound views can refresh. The three read-only Can flags are derived
' entirely from Status, and setting Status raises change events for those flags. StocktakeStatusID
' is stored separately and has no effect on the flags.
Imports System.ComponentModel
Public Class cls_POSStocktake
    Implements INotifyPropertyChanged

#Region "Declarations & Properties"
    Private _lID As Long
    Private _lStocktakeStatusID As Long
    ''' <summary>
    ''' Only the Status setter writes this field, and all three Can flags read it.
    ''' </summary>
    Private _eStatus As eStocktakeStatus
    ''' <summary>
    ''' Starts as an empty string, so SnapshotNo returns "" rather than Nothing before it is set.
    ''' </summary>
    Private _sSnapshotNo As String = ""

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        <Bindable(True)> Public Property ID() As Long
            Get
                Return (_lID)
            End Get
            Set(ByVal Value As Long)
                _lID = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ID"))
            End Set
        End Property

    <Bindable(True)> Public Property SnapshotNo() As String
        Get
            Return (_sSnapshotNo)
        End Get
        Set(ByVal Value As String)
            _sSnapshotNo = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SnapshotNo"))
        End Set
    End Property
    <Bindable(True)> Public Property StocktakeStatusID() As Long
        Get
            Return (_lStocktakeStatusID)
        End Get
        Set(ByVal Value As Long)
            _lStocktakeStatusID = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StocktakeStatusID"))
        End Set
    End Property
    <Bindable(True)> Public ReadOnly Property CanPrintCountSheets() As Boolean
        Get
            Return (_eStatus = eStocktakeStatus.Working)
        End Get
    End Property
    <Bindable(True)> Public ReadOnly Property CanEnterCount() As Boolean
        Get
            ' True for Working or ReadyToEnterCount, so counts can be entered while count sheets
            ' are still printable.
            Return (_eStatus = eStocktakeStatus.Working Or _eStatus = eStocktakeStatus.ReadyToEnterCount)
        End Get
    End Property
    <Bindable(True)> Public ReadOnly Property CanUpdateStocktake() As Boolean
        Get
            Return (_eStatus = eStocktakeStatus.ReadyToUpdate)
        End Get
    End Property
    Public Property Status() As eStocktakeStatus
        Get
            Return _eStatus
        End Get
        Set(ByVal Value As eStocktakeStatus)
            ' The flags have no setters of their own, so their change events must be raised here
            ' after the field changes.
            _eStatus = Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanPrintCountSheets"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanEnterCount"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanUpdateStockTake"))
        End Set
    End Property
#End Region


End Class
