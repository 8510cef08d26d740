Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Public Class clsEmailAndExportTypeVar
    Implements IDisposable
    ''' <summary>
    ''' Nothing is cached in this class; every call goes through clsParamVar with the
    ''' "EXPORT_MAILING_TYPE" parameter group.
    ''' </summary>
    Public Shared Function GetValue(ByVal eType As EnumEmailAndExportType, ByVal typConnection As IConnectionVars, Optional ByVal eField As ReturnTypes = ReturnTypes.Description) As String
        ' The enum joins the filter as its number, e.g. value 2 gives "NumField1 = 2".
        Return clsParamVar.GetValue(typConnection, "EXPORT_MAILING_TYPE", "NumField1 = " & eType, eField)
    End Function

    Public Shared Function GetEnumValue(ByVal lTypeID As Long, ByVal typConnection As IConnectionVars) As EnumEmailAndExportType
        Return clsParamVar.GetEnum(typConnection, "EXPORT_MAILING_TYPE", lTypeID, ReturnTypes.NumField1, False)
    End Function

    Private disposedValue As Boolean = False        ' To detect redundant calls
    ''' <summary>
    ''' No resources are held, so this only records that disposal happened.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
