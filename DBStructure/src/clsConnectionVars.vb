''' <summary>
''' Bundles the connector, handler, multilingual processor and parameters that the data classes take
''' as one argument.
''' </summary>
<Serializable()>
Public Class clsConnectionVars
    Implements LANTAVIA.Interfaces.IConnectionVars
    Implements IDisposable

    Public Property dbcConnector As LANTAVIA.Interfaces.IDatabaseInterface Implements LANTAVIA.Interfaces.IConnectionVars.dbcConnector
    Public Property chlHandler As CentralHandlerLibrary.IHandler Implements LANTAVIA.Interfaces.IConnectionVars.chlHandler
    Public Property mlpProcessor As Multilingual.IProcessor Implements LANTAVIA.Interfaces.IConnectionVars.mlpProcessor
    Public Property prmParameters As ManageParameters.IManageParameters Implements LANTAVIA.Interfaces.IConnectionVars.prmParameters


    'This is the constructor.
    Public Sub New()

    End Sub

    ''' <summary>
    ''' False unless the Boolean constructor is used, so by default Dispose leaves the database
    ''' connection as it is.
    ''' </summary>
    Private _bCloseConnectonOnDispose As Boolean

    Public Sub New(ByVal bCloseConnectionOnDispose As Boolean)
        _bCloseConnectonOnDispose = bCloseConnectionOnDispose
    End Sub

#Region "IDisposable Support- Code added by Visual Studio to correctly implement idisposable interface"

    ' To detect redundant calls to Dispose
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)

        If Not Me.disposedValue Then
            If disposing Then

                ' dispose managed state (managed objects)

                'If this is set CloseConnection on Dispose then close the db connection here
                'Typically will not be set in the object at all, this is an exceptional case
                If (_bCloseConnectonOnDispose = True AndAlso Not dbcConnector Is Nothing) Then
                    ' Only a connection in CONNECTED status is closed; any other status is left
                    ' untouched.
                    If dbcConnector.ConnectionStatus = LANTAVIA.Enums.EConnectStatusType.CONNECTED Then
                        dbcConnector.CloseDatabase()
                    End If
                End If

                ' After Dispose all four properties are Nothing, so any later call through this
                ' instance that reaches them fails.
                Me.dbcConnector = Nothing
                Me.chlHandler = Nothing
                Me.mlpProcessor = Nothing
                Me.prmParameters = Nothing
            End If

        End If
        ' Set whether or not disposing is True, so a second Dispose call does nothing.
        Me.disposedValue = True

    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
