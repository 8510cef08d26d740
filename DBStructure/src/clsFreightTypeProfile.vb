' Maps rows of the TMS_FreightTypeProfile table to cls_TMS_FreightTypeProfile objects and builds
' the SQL text used to read, insert, update and delete them. Reads take one path:
' GetSQL_FreightTypeProfile builds the SELECT with an optional condition, the connector's
' GetDataView runs it, and Populate_FreightTypeProfileList turns each row into an entity. Writes
' build their statement with the GetSQL_ builders and execute it through
' dbcConnector.ExecTransaction. InsertFreightTypeProfile and UpdateFreightTypeProfile begin,
' commit or roll back a transaction of their own, while SaveFreightTypeProfile begins and commits
' nothing itself. Errors are reported through chlHandler.Err_Handler and not rethrown, so callers
' see them only as False, an empty list, a new entity or a logging statement in place of SQL.
Imports System.Windows.Forms
Imports LANTAVIA.Interfaces
Imports LANTAVIA.DBConnector
Imports LANTAVIA.DBFactory
Imports CommonLibrary
Imports LANTAVIA.Entities
Imports DevExpress.Utils
Imports System.ComponentModel
Imports System.Collections.Generic
Imports DevExpress.XtraPrinting.Native.WebClientUIControl
Imports LANTAVIA.Interfaces.CandyEnums

Public Class clsFreightTypeProfile

    ''' <summary>
    ''' Builds one entity per row, in the order of the view, reading each column by name, so the
    ''' column order of the SELECT does not matter here. Name and Description pass through ToString,
    ''' which turns a database NULL into an empty string; every other column is assigned as it comes
    ''' from the row. If a row fails to convert, the handler reports it and the list returned holds
    ''' only the rows converted before that one.
    ''' </summary>
    Public Shared Function Populate_FreightTypeProfileList(ByVal dtvFreightTypeProfiles As DataView, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_FreightTypeProfile)

        Dim lstFreightTypeProfile As New List(Of cls_TMS_FreightTypeProfile)
        Dim typEntity As cls_TMS_FreightTypeProfile
        Dim drvEntity As DataRowView

        Try

            ' A missing view or table is taken as a failed query: the connector's stored error is
            ' reported in place of an exception, and an empty list is returned.
            If dtvFreightTypeProfiles Is Nothing OrElse dtvFreightTypeProfiles.Table Is Nothing Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            Else

                For Each drvEntity In dtvFreightTypeProfiles

                    typEntity = New cls_TMS_FreightTypeProfile
                    typEntity.ID = drvEntity("ID")
                    typEntity.Name = drvEntity("Name").ToString
                    typEntity.Description = drvEntity("Description").ToString
                    typEntity.DebtorID = drvEntity("DebtorID")
                    typEntity.CommodityID = drvEntity("CommodityID")
                    typEntity.FreightTypeID = drvEntity("FreightTypeID")
                    typEntity.DGClassID = drvEntity("DGClassID")
                    typEntity.DGPackGroupID = drvEntity("DGPackGroupID")
                    typEntity.DGUNIDNumber = drvEntity("DGUNIDNumber")
                    typEntity.DGShippingDesc = drvEntity("DGShippingDesc")
                    typEntity.Weight = drvEntity("Weight")
                    typEntity.Length = drvEntity("Length")
                    typEntity.Width = drvEntity("Width")
                    typEntity.Height = drvEntity("Height")
                    typEntity.Active = drvEntity("Active")
                    typEntity.CreatedDate = drvEntity("CreatedDate")
                    typEntity.LastUpdated = drvEntity("LastUpdated")
                    typEntity.LastUpdatedBy = drvEntity("LastUpdatedBy")
                    lstFreightTypeProfile.Add(typEntity)

                Next

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return lstFreightTypeProfile

    End Function

    ''' <summary>
    ''' Runs the update in a transaction of its own: begin, execute, then commit only if execution
    ''' returned True. The result is True only when both the execution and the commit succeeded.
    ''' </summary>
    Public Shared Function UpdateFreightTypeProfile(ByVal typFreightTypeProfile As cls_TMS_FreightTypeProfile, ByVal typConnection As IConnectionVars) As Boolean

        Dim sSQL As String

        Dim blnReturn As Boolean = False

        Try

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_FreightTypeProfile(typFreightTypeProfile, typConnection)

            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnReturn = True Then

                blnReturn = typConnection.dbcConnector.CommitTransaction()

            End If

            ' Reached with False both when the statement failed and when the commit failed, so
            ' both cases are rolled back and report the connector's stored error.
            If blnReturn = False Then

                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End If

        Catch ex As Exception

            ' The rollback runs before the report so the open transaction is closed even when the
            ' handler shows a message.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)


        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Follows the same begin, execute, commit or roll back sequence as UpdateFreightTypeProfile,
    ''' with the INSERT text in place of the UPDATE.
    ''' </summary>
    Public Shared Function InsertFreightTypeProfile(ByVal typFreightTypeProfile As cls_TMS_FreightTypeProfile, ByVal typConnection As IConnectionVars) As Boolean

        Dim blnReturn As Boolean = False
        Dim sSQL As String

        Try

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_FreightTypeProfile(typFreightTypeProfile, typConnection)

            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnReturn = True Then

                blnReturn = typConnection.dbcConnector.CommitTransaction()

            End If

            If blnReturn = False Then


                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Unlike the update path, the connector's stored error is cleared after it is
                ' reported, so a later GetErrorException call does not return this failure again.
                typConnection.dbcConnector.ClearErrorException()

            End If

        Catch ex As Exception

            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Picks the statement by ID: a positive ID is taken as an existing row and updated, zero or
    ''' below as a new row and inserted. For example ID 12 runs the UPDATE ending in WHERE [ID] =
    ''' 12, while ID 0 runs the INSERT. No transaction is begun, committed or rolled back here, so
    ''' that is left to the caller.
    ''' </summary>
    Public Shared Function SaveFreightTypeProfile(ByVal typFreightTypeProfile As cls_TMS_FreightTypeProfile, ByVal typConnection As IConnectionVars) As Boolean

        Dim blnReturn As Boolean = True

        Try

            If typFreightTypeProfile.ID > 0 Then

                blnReturn = typConnection.dbcConnector.ExecTransaction(GetSQL_Update_FreightTypeProfile(typFreightTypeProfile, typConnection))

            Else

                blnReturn = typConnection.dbcConnector.ExecTransaction(GetSQL_Insert_FreightTypeProfile(typFreightTypeProfile, typConnection))

            End If


        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' String fields pass through Str2SQL; numeric and flag fields are joined in as their string
    ''' form. ID is not written, and CreatedDate and LastUpdated both take the server's GetDate(),
    ''' so the entity's own date values are not used. The value list must stay in the same order as
    ''' the column list, where DGUNIDNumber and DGShippingDesc come before DGPackGroupID.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FreightTypeProfile(ByVal typFreightTypeProfile As cls_TMS_FreightTypeProfile, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typFreightTypeProfile

                sSQL = " INSERT INTO [TMS_FreightTypeProfile] "
                sSQL = sSQL & " ( "

                sSQL = sSQL & "  [Name] "
                sSQL = sSQL & ", [Description] "
                sSQL = sSQL & ", [DebtorID] "
                sSQL = sSQL & ", [CommodityID] "
                sSQL = sSQL & ", [FreightTypeID] "
                sSQL = sSQL & ", [DGClassID] "
                sSQL = sSQL & ", [DGUNIDNumber] "
                sSQL = sSQL & ", [DGShippingDesc] "
                sSQL = sSQL & ", [DGPackGroupID] "
                sSQL = sSQL & ", [Weight] "
                sSQL = sSQL & ", [Length] "
                sSQL = sSQL & ", [Width] "
                sSQL = sSQL & ", [Height] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & ", [CreatedDate] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [LastUpdatedBy] "

                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", " & .DebtorID
                sSQL = sSQL & ", " & .CommodityID
                sSQL = sSQL & ", " & .FreightTypeID
                sSQL = sSQL & ", " & .DGClassID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                sSQL = sSQL & ", " & .DGPackGroupID
                sSQL = sSQL & ", " & .Weight
                sSQL = sSQL & ", " & .Length
                sSQL = sSQL & ", " & .Width
                sSQL = sSQL & ", " & .Height
                sSQL = sSQL & ", " & .Active
                sSQL = sSQL & ", GetDate() "
                sSQL = sSQL & ", GetDate() "
                sSQL = sSQL & ", " & .LastUpdatedBy
                sSQL = sSQL & " ) "

            End With

        Catch ex As Exception

            ' On an exception the returned text becomes a call to LogCriticalError naming this
            ' method, so a caller that executes the result runs that call in place of a partial
            ' statement; the other builders below do the same.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Sets every column except ID and CreatedDate, with LastUpdated taken from GetDate(). The row
    ''' is chosen by ID alone; for example ID 7 ends the text with WHERE [ID] = 7.
    ''' </summary>
    Public Shared Function GetSQL_Update_FreightTypeProfile(ByVal typFreightTypeProfile As cls_TMS_FreightTypeProfile, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""


        Try

            With typFreightTypeProfile

                sSQL = " UPDATE [TMS_FreightTypeProfile] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL = sSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", [DebtorID] = " & .DebtorID
                sSQL = sSQL & ", [CommodityID] = " & .CommodityID
                sSQL = sSQL & ", [FreightTypeID] = " & .FreightTypeID
                sSQL = sSQL & ", [DGClassID] = " & .DGClassID
                sSQL = sSQL & ", [DGUNIDNumber] = " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                sSQL = sSQL & ", [DGShippingDesc] = " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                sSQL = sSQL & ", [DGPackGroupID] = " & .DGPackGroupID
                sSQL = sSQL & ", [Weight] = " & .Weight
                sSQL = sSQL & ", [Length] = " & .Length
                sSQL = sSQL & ", [Width] = " & .Width
                sSQL = sSQL & ", [Height] = " & .Height
                sSQL = sSQL & ", [Active] = " & .Active
                sSQL = sSQL & ", [LastUpdated] = GetDate()"
                sSQL = sSQL & ", [LastUpdatedBy] = " & .LastUpdatedBy
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] = " & .ID

            End With

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Only builds the text; nothing in this class executes it. The row is chosen by the entity's
    ''' ID alone.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FreightTypeProfile(ByVal typFreightTypeProfile As cls_TMS_FreightTypeProfile, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String

        Try

            sSQL = " DELETE [TMS_FreightTypeProfile] "

            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typFreightTypeProfile.ID

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended straight after the FROM clause with no separator, so it must bring
    ''' its own leading space and keyword, for example " WHERE [ID] = 5". With the default empty
    ''' condition every row is selected.
    ''' </summary>
    Public Shared Function GetSQL_FreightTypeProfile(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String


        Try

            sSQL = " SELECT "

            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [Name] "
            sSQL = sSQL & ", [Description] "
            sSQL = sSQL & ", [DebtorID] "
            sSQL = sSQL & ", [CommodityID] "
            sSQL = sSQL & ", [FreightTypeID] "
            sSQL = sSQL & ", [DGClassID] "
            sSQL = sSQL & ", [DGUNIDNumber] "
            sSQL = sSQL & ", [DGShippingDesc] "
            sSQL = sSQL & ", [DGPackGroupID] "
            sSQL = sSQL & ", [Width] "
            sSQL = sSQL & ", [Length] "
            sSQL = sSQL & ", [Weight] "
            sSQL = sSQL & ", [Height] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & ", [CreatedDate] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [LastUpdatedBy] "

            sSQL = sSQL & " FROM [TMS_FreightTypeProfile] "
            sSQL = sSQL & sCondition

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Looks for another profile with the same name under the same debtor, leaving out the row
    ''' whose ID is lExclusionID so a profile being edited is not counted as its own duplicate. For
    ''' example name "Pallet", debtor 4 and exclusion 9 give WHERE [Name] = the quoted name AND
    ''' [DebtorID] = 4 AND [ID] &lt;&gt; 9. A match counts only when the entity returned has a
    ''' positive ID, which is the same test SaveFreightTypeProfile uses for an existing row.
    ''' </summary>
    Public Shared Function ProfileExists(ByVal sName As String, ByVal lDebtorID As Long, ByVal lExclusionID As Long, ByVal typConnection As IConnectionVars) As Boolean

        Dim FreightTypeProfile As New cls_TMS_FreightTypeProfile

        Try
            FreightTypeProfile = GetFreightTypeProfile(String.Format(" WHERE [Name] = {0} AND [DebtorID] = {1} AND [ID] <> {2}", typConnection.dbcConnector.Str2SQL(sName), lDebtorID, lExclusionID), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (FreightTypeProfile.ID > 0)

    End Function

    ''' <summary>
    ''' Delegates to the string overload with an ID condition; for example 15 gives " WHERE [ID] =
    ''' 15".
    ''' </summary>
    Public Shared Function GetFreightTypeProfile(ByVal lFreightTypeProfileID As Long, ByVal typConnection As IConnectionVars) As cls_TMS_FreightTypeProfile

        Dim returnFreightTypeProfile As New cls_TMS_FreightTypeProfile

        Try
            returnFreightTypeProfile = GetFreightTypeProfile(String.Concat(" WHERE [ID] = ", lFreightTypeProfileID), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return returnFreightTypeProfile

    End Function

    ''' <summary>
    ''' When several rows match, the first in the view is returned; without an ORDER BY in the
    ''' clause the database decides which row that is. When nothing matches or an error is reported,
    ''' a new entity is returned in place of Nothing.
    ''' </summary>
    Public Shared Function GetFreightTypeProfile(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_TMS_FreightTypeProfile

        Dim sSQL As String
        Dim lstFreightTypeProfile As List(Of cls_TMS_FreightTypeProfile)

        Try

            sSQL = GetSQL_FreightTypeProfile(typConnection, sSearchClause)
            lstFreightTypeProfile = Populate_FreightTypeProfileList(typConnection.dbcConnector.GetDataView(sSQL), typConnection)
            If lstFreightTypeProfile.Count > 0 Then
                Return lstFreightTypeProfile(0)
            Else
                Return New cls_TMS_FreightTypeProfile
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return New cls_TMS_FreightTypeProfile

    End Function

    ''' <summary>
    ''' Takes the same query path as GetFreightTypeProfile but keeps every match. If building or
    ''' running the query throws, the empty list created above is returned; errors inside the
    ''' conversion return whatever Populate_FreightTypeProfileList had built.
    ''' </summary>
    Public Shared Function GetFreightTypeProfileList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_TMS_FreightTypeProfile)

        Dim sSQL As String
        Dim lstFreightTypeProfile As New List(Of cls_TMS_FreightTypeProfile)

        Try

            sSQL = GetSQL_FreightTypeProfile(typConnection, sSearchClause)
            lstFreightTypeProfile = Populate_FreightTypeProfileList(typConnection.dbcConnector.GetDataView(sSQL), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return lstFreightTypeProfile

    End Function

End Class
