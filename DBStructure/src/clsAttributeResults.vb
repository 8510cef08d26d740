''' <summary>
''' Reports whether a reflected member or type is marked to be skipped by looking through its custom
''' attributes, including inherited ones, for a CompareAttribute whose Ignore flag is set.
''' </summary>
Public Class clsAttributeResults

    Public Shared Function IsIgnore(ByVal obj As Object, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        'Returns True when the object carries a CompareAttribute that is set to Ignore

        Try

            For Each objAttribute As Object In obj.GetCustomAttributes(True)
                If objAttribute.GetType().Name = "CompareAttribute" AndAlso CType(objAttribute, LANTAVIA.Entities.CompareAttribute).Ignore Then
                    Return True
                End If
            Next

            Return False

        Catch ex As Exception
            ' Any failure is passed to the connection's handler and counted as not ignored.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
End Class
