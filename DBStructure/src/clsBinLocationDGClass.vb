' Maps rows of the WMS_BinLocationDGClass table, which links a bin location to a DG class, to and
' from cls_WMS_BinLocationDGClass objects using concatenated SQL text. Queries built by
' GetSQL_WMS_BinLocationDGClass are run through dbcConnector.GetDataSet and turned into objects by
' Populate_WMS_BinLocationDGClassList, and the single-record getters take the first result.
' SaveDGClasses rewrites all DG class links of one bin location by a delete followed by one insert
' per entry of its DGClasses list. Exceptions are passed to typConnection.chlHandler.Err_Handler
' and not rethrown.
Imports System.Runtime.CompilerServices
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Public Class clsBinLocationDGClass
	''' --------------------------------------------------------------
	''' <summary>
    ''' Populate a List(Of Of cls_WMS_BinLocationDGClass) from a DataSet which normally uses GetDataset 
	''' </summary>
    ''' <param name="dtsDataset">DataSet containing the WMS_BinLocationDGClass record(s)</param>
	''' <returns>List(Of Of WMS_BinLocationDGClass)</returns>
	''' --------------------------------------------------------------
    Public Shared Function Populate_WMS_BinLocationDGClassList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_WMS_BinLocationDGClass)
        ' Created outside the Try so an empty list, not Nothing, comes back when there are no rows
        ' or an exception occurs before the first row is added.
        Dim lstWMS_BinLocationDGClassList As New List(Of cls_WMS_BinLocationDGClass)
        Dim typReturn As TrueFalseErrorType
        Try
            ' Only a False result (dataset not empty) reads rows; Error is reported with the
            ' connector's last exception, and True returns the empty list.
            typReturn = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If typReturn = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf typReturn = TrueFalseErrorType.False Then
                ' Rows are taken from the first table of the dataset only.
                For Each dtrWMS_BinLocationDGClass As DataRow In dtsDataset.Tables(0).Rows
                    Dim typWMS_BinLocationDGClass As New LANTAVIA.Entities.cls_WMS_BinLocationDGClass
                    With typWMS_BinLocationDGClass
                        ' Columns are read by name and converted to the entity's property types; a
                        ' value that cannot be converted throws, and the partly filled list is
                        ' what the catch leaves to return.
                        .ID = dtrWMS_BinLocationDGClass("ID")
                        .BinLocationID = dtrWMS_BinLocationDGClass("BinLocationID")
                        .DGClassID = dtrWMS_BinLocationDGClass("DGClassID")
                        lstWMS_BinLocationDGClassList.Add(typWMS_BinLocationDGClass)

                    End With
                    ' Clears only the loop variable; enumeration of the row collection goes on
                    ' unaffected.
                    dtrWMS_BinLocationDGClass = Nothing
                Next
            End If
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
        Return lstWMS_BinLocationDGClassList
    End Function ' Populate_WMS_BinLocationDGClassList 

    ''' <summary>
    ''' Deletes every DG class row for typBinLocation.ID, then inserts one per entry of
    ''' typBinLocation.DGClasses. A failed delete returns False at once, but a failed insert does
    ''' not stop the loop: the remaining inserts still run and the False is carried into the result.
    ''' An exception also gives False. Earlier statements are not undone here when a later one
    ''' fails.
    ''' </summary>
    Public Shared Function SaveDGClasses(ByVal typBinLocation As cls_WMS_BinLocation, ByVal typConnection As IConnectionVars) As Boolean
        Dim sSQL As String
        Dim boolReturn As Boolean
        Try
            ' Delete existing Bin Location DG Classes
            sSQL = " DELETE FROM WMS_BinLocationDGClass " &
                   "WHERE BinLocationID = " & typBinLocation.ID
            ' With an empty DGClasses list, the result of this delete is the method's result.
            boolReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If boolReturn = False Then
                Return False
            End If
            For Each typBinLocationDGClass As cls_WMS_BinLocationDGClass In typBinLocation.DGClasses
                ' The insert reads BinLocationID from the entry, so each entry is stamped with the
                ' parent's ID before its SQL is built, changing the caller's objects.
                typBinLocationDGClass.BinLocationID = typBinLocation.ID
                sSQL = GetSQL_Insert_WMS_BinLocationDGClass(typBinLocationDGClass, typConnection)
                ' VB And on Booleans evaluates both sides, so ExecTransaction runs for every
                ' entry; inserts returning True, False, True leave boolReturn False.
                boolReturn = typConnection.dbcConnector.ExecTransaction(sSQL) And boolReturn
            Next
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
            boolReturn = False
        End Try
        Return boolReturn
    End Function

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Generates the insert sql for the WMS_BinLocationDGClass 
    ''' </summary>
    ''' <param name="typWMS_BinLocationDGClass">Required object to use</param>
    ''' <returns>Returns the insert sql for the record</returns>
    ''' --------------------------------------------------------------
    Public Shared Function GetSQL_Insert_WMS_BinLocationDGClass(ByVal typWMS_BinLocationDGClass As cls_WMS_BinLocationDGClass, ByVal typConnection As IConnectionVars) As String
        ' Both keys go into the VALUES list unquoted; for example, BinLocationID 12 and DGClassID
        ' 3 give VALUES ( 12, 3 ).
        Dim sReturn As String = ""
        Try
            With typWMS_BinLocationDGClass
                ' Dont add the ID, it is an identity field

                sReturn = " INSERT INTO [WMS_BinLocationDGClass] "
                sReturn &= " ( "
                sReturn &= "  [BinLocationID] "
                sReturn &= ", [DGClassID] "
                sReturn &= " ) "
                sReturn &= " VALUES "
                sReturn &= " ( "
                sReturn &= "  " & .BinLocationID
                sReturn &= ", " & .DGClassID
                sReturn &= " ) "

            End With ' typWMS_BinLocationDGClass

        Catch Exc As Exception
            ' On error the caller still receives executable SQL, so SaveDGClasses would run the
            ' LogCriticalError call in place of the insert.
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" ' SQL to log errors if it happens
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function ' GetSQL_Insert_WMS_BinLocationDGClass 
    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Generates the update sql for the WMS_BinLocationDGClass 
    ''' </summary>
    ''' <param name="typWMS_BinLocationDGClass">Required object to use</param>
    ''' <returns>Returns the update sql for the record</returns>
    ''' --------------------------------------------------------------
    Public Shared Function GetSQL_Update_WMS_BinLocationDGClass(ByVal typWMS_BinLocationDGClass As cls_WMS_BinLocationDGClass, ByVal typConnection As IConnectionVars) As String
        ' Rewrites both keys of the row with the given ID; for example, ID 9, BinLocationID 12 and
        ' DGClassID 3 give SET [BinLocationID] = 12, [DGClassID] = 3 WHERE [ID] = 9.
        Dim sReturn As String = ""
        Try
            With typWMS_BinLocationDGClass
                sReturn = " UPDATE [WMS_BinLocationDGClass] "
                sReturn &= " SET "
                sReturn &= " [BinLocationID] = " & .BinLocationID
                sReturn &= ", [DGClassID] = " & .DGClassID
                sReturn &= " WHERE "
                sReturn &= " [ID] "
                sReturn &= " = " & .ID

            End With ' typWMS_BinLocationDGClass

        Catch Exc As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" ' SQL to log errors if it happens
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function ' GetSQL_Update_WMS_BinLocationDGClass 
    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Generates the delete sql for the WMS_BinLocationDGClass 
    ''' </summary>
    ''' <param name="typWMS_BinLocationDGClass">Required object to use</param>
    ''' <returns>Returns the delete sql for the record</returns>
    ''' --------------------------------------------------------------
    Public Shared Function GetSQL_Delete_WMS_BinLocationDGClass(ByVal typWMS_BinLocationDGClass As cls_WMS_BinLocationDGClass, ByVal typConnection As IConnectionVars) As String

        ' The result is built in the function-name variable and deletes the single row with this
        ' ID, not every row of the bin location.
        Try
            GetSQL_Delete_WMS_BinLocationDGClass = " DELETE [WMS_BinLocationDGClass] "
            GetSQL_Delete_WMS_BinLocationDGClass &= " WHERE "
            GetSQL_Delete_WMS_BinLocationDGClass &= " [ID] = " & typWMS_BinLocationDGClass.ID

        Catch Exc As Exception
            GetSQL_Delete_WMS_BinLocationDGClass = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" ' SQL to log errors if it happens
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

    End Function ' GetSQL_Delete_WMS_BinLocationDGClass
    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Generates the select sql for the WMS_BinLocationDGClass table
    ''' </summary>
    ''' <returns>Returns the select sql </returns>
    ''' --------------------------------------------------------------
    Public Shared Function GetSQL_WMS_BinLocationDGClass(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Try
            ' sCondition follows the FROM clause's trailing space unchanged, so an empty value
            ' selects every row and a caller may pass a WHERE or ORDER BY clause.
            GetSQL_WMS_BinLocationDGClass = " SELECT "
            GetSQL_WMS_BinLocationDGClass &= "  [ID] "
            GetSQL_WMS_BinLocationDGClass &= ", [BinLocationID] "
            GetSQL_WMS_BinLocationDGClass &= ", [DGClassID] "
            GetSQL_WMS_BinLocationDGClass &= " FROM [WMS_BinLocationDGClass] "
            GetSQL_WMS_BinLocationDGClass &= sCondition

        Catch Exc As Exception
            GetSQL_WMS_BinLocationDGClass = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" ' SQL to log errors if it happens
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

    End Function ' GetSQL_WMS_BinLocationDGClass

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Get a WMS_BinLocationDGClass object 
    ''' </summary>
    ''' --------------------------------------------------------------
    Public Shared Function GetWMS_BinLocationDGClass(ByVal lWMS_BinLocationDGClassID As Int64, ByVal typConnection As IConnectionVars) As cls_WMS_BinLocationDGClass
        ' Remains the result only if building the clause below throws.
        GetWMS_BinLocationDGClass = New cls_WMS_BinLocationDGClass
        Try
            ' The String argument makes this call the search-clause overload, which gives a new,
            ' unpopulated object when no row has this ID.
            GetWMS_BinLocationDGClass = GetWMS_BinLocationDGClass(" WHERE [ID] = " & lWMS_BinLocationDGClassID, typConnection)

        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Function  ' GetWMS_BinLocationDGClass 

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Gets the WMS_BinLocationDGClass object based on a search criteria 
    ''' </summary>
    ''' <param name="sSearchClause">Search Criteria to filter on</param>
    ''' <returns>Returns a WMS_BinLocationDGClass object</returns>
    ''' --------------------------------------------------------------
    Public Shared Function GetWMS_BinLocationDGClass(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_WMS_BinLocationDGClass
        Try

            ' Only the first row of the result is kept; further matches are ignored, and no match
            ' returns a new, unpopulated object.
            Dim sSQL As String = GetSQL_WMS_BinLocationDGClass(typConnection, sSearchClause)
            Dim typWMS_BinLocationDGClass As List(Of cls_WMS_BinLocationDGClass) = Populate_WMS_BinLocationDGClassList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If typWMS_BinLocationDGClass.Count > 0 Then
                GetWMS_BinLocationDGClass = typWMS_BinLocationDGClass(0)
            Else
                GetWMS_BinLocationDGClass = New cls_WMS_BinLocationDGClass
            End If

        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Function  ' GetWMS_BinLocationDGClass 


    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Gets a collection of WMS_BinLocationDGClass objects based on a search criteria
    ''' </summary>
    ''' <param name="sSearchClause">Search Criteria to filter on</param>
    ''' <returns>Returns a collection of WMS_BinLocationDGClass objects</returns>
    ''' --------------------------------------------------------------
    Public Shared Function GetWMS_BinLocationDGClassList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_WMS_BinLocationDGClass)
        ' The empty list is what comes back if the query throws before the assignment below.
        GetWMS_BinLocationDGClassList = New List(Of cls_WMS_BinLocationDGClass)
        Try

            Dim sSQL As String = GetSQL_WMS_BinLocationDGClass(typConnection, sSearchClause)
            ' Returns the populated list unchanged, in the dataset's row order.
            GetWMS_BinLocationDGClassList = clsBinLocationDGClass.Populate_WMS_BinLocationDGClassList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)


        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Function  ' GetWMS_BinLocationDGClassList 

End Class
