' Creates or removes the folder named by TargetDirectory of a cls_DT_Action and returns True on
' success. Both methods trim the path and return False for a blank one, and unexpected errors go
' to Err_Handler.
Imports System.IO
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Public Class clsDTFolder
    Public Shared Function CreateFolder(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
        Dim bRetValue As Boolean = False

        Try
            With typAction
                .TargetDirectory = .TargetDirectory.Trim
                If .TargetDirectory = "" Then Exit Try

                ' CreateDirectory also builds missing parent folders, and an existing folder
                ' counts as success.
                If Not Directory.Exists(.TargetDirectory) Then Directory.CreateDirectory(.TargetDirectory)

            End With

            bRetValue = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRetValue
    End Function

    Public Shared Function DeleteFolder(ByVal typConnection As IConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
        Dim bRetValue As Boolean = False

        Try
            With typAction
                .TargetDirectory = .TargetDirectory.Trim
                If .TargetDirectory = "" Then Exit Try

                If Directory.Exists(.TargetDirectory) Then
                    Dim oFolder As System.Management.ManagementObject
                    ' Now if the folder exists, delete it
                    oFolder = New System.Management.ManagementObject("Win32_Directory.Name='" & .TargetDirectory.Replace("\", "\\").Replace("'", "\'") & "'")
                    oFolder.Get()
                    ' Get loads the instance, and a ReturnValue of 0 from the Delete method means
                    ' the folder was removed.
                    bRetValue = (Val(oFolder.InvokeMethod("Delete", Nothing, Nothing).Properties("ReturnValue").Value) = 0)

                Else
                    ' A folder that is already absent counts as deleted.
                    bRetValue = True
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRetValue
    End Function
End Class
