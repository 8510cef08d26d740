Imports DBConnector
Imports CentralHandlerLibrary
Imports System.Windows.Forms

Public Module Mod_Global
  ' ' Attempting to add a global instance to prevent parellel execution of SQLs
  Friend gchlHandler As New Handler(Application.ProductName, False, 15000, False, "Log.dat", "")

  ''' <summary>
  ''' Stored in the LogType column as its integer value: 0, 1 or 2.
  ''' </summary>
  Public Enum eLogType
    ErrorLog
    WarningLog
    InformationLog
    ' The names the server logs with, stored under the same three values.
    SystemError = ErrorLog
    SystemWarning = WarningLog
    SystemInformation = InformationLog
    Critical = ErrorLog
  End Enum

  Public Structure LogInformationType
    Dim DateAndTime As DateTime
    Dim Source As String
    Dim Description As String
    Dim LogType As eLogType
    Dim LastLog As Boolean
    Dim FirstLog As Boolean
    Dim ID As Long
  End Structure

  ''' <summary>
  ''' Anything other than WarningLog or InformationLog, including ErrorLog and undefined enum
  ''' values, maps to "Error".
  ''' </summary>
  Public Function GetLogTypeDescription(ByVal eType As eLogType) As String
    Dim sReturn As String = ""

    Try
      Select Case eType
        Case eLogType.WarningLog
          sReturn = "Warning"
        Case eLogType.InformationLog
          sReturn = "Information"
        Case Else
          sReturn = "Error"
      End Select
    Catch ex As Exception
      Throw ex
    End Try

    Return sReturn
  End Function
End Module
