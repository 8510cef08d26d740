' Maps rows of the WMS_BinLocationAllergen table, which links a bin location to an allergen, to
' and from cls_WMS_BinLocationAllergen objects through SQL text built by string concatenation.
' Reads run GetSQL_WMS_BinLocationAllergen, then dbcConnector.GetDataSet, then
' Populate_WMS_BinLocationAllergenList, and the single-record getters keep the first item of that
' list. SaveBinLocationAllergens replaces a bin's whole set of links by deleting them and
' inserting one row per entry of its Allergens list, using the insert builder. Every method
' reports exceptions through typConnection.chlHandler.Err_Handler instead of letting them
' propagate.
Imports System.Runtime.CompilerServices
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Public Class clsBinLocationAllergen
	''' --------------------------------------------------------------
	''' <summary>
    ''' Populate a List(Of Of cls_WMS_BinLocationAllergen) from a DataSet which normally uses GetDataset 
	''' </summary>
    ''' <param name="dtsDataset">DataSet containing the WMS_BinLocationAllergen record(s)</param>
	''' <returns>List(Of Of WMS_BinLocationAllergen)</returns>
	''' --------------------------------------------------------------
    Public Shared Function Populate_WMS_BinLocationAllergenList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_WMS_BinLocationAllergen)
        ' Created before the Try so the caller always gets a list, empty when the dataset has no
        ' rows or an exception happens before the first row is added.
        Dim lstWMS_BinLocationAllergenList As New List(Of cls_WMS_BinLocationAllergen)
        Dim typReturn As TrueFalseErrorType
        Try
            ' DatasetIsEmpty gives a three-way result: Error is reported with the connector's
            ' stored exception, False (not empty) lets the rows be read, and True falls through
            ' and leaves the list empty.
            typReturn = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If typReturn = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf typReturn = TrueFalseErrorType.False Then
                ' Only the first table of the dataset is read.
                For Each dtrWMS_BinLocationAllergen As DataRow In dtsDataset.Tables(0).Rows
                    Dim typWMS_BinLocationAllergen As New LANTAVIA.Entities.cls_WMS_BinLocationAllergen
                    With typWMS_BinLocationAllergen
                        ' Columns are read by name, so the query must return ID, BinLocationID and
                        ' AllergenID; a value that cannot be converted to the property's type
                        ' throws, and the catch then returns only the rows added before it.
                        .ID = dtrWMS_BinLocationAllergen("ID")
                        .BinLocationID = dtrWMS_BinLocationAllergen("BinLocationID")
                        .AllergenID = dtrWMS_BinLocationAllergen("AllergenID")
                        lstWMS_BinLocationAllergenList.Add(typWMS_BinLocationAllergen)

                    End With
                    ' Clears only the loop variable; the For Each keeps enumerating the row
                    ' collection.
                    dtrWMS_BinLocationAllergen = Nothing
                Next
            End If
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
        Return lstWMS_BinLocationAllergenList
    End Function ' Populate_WMS_BinLocationAllergenList 

    ''' <summary>
    ''' Deletes every link row for typBinLocation.ID, then inserts one row per item in
    ''' typBinLocation.Allergens. It returns False at the first failed statement, and with an empty
    ''' Allergens list the result is that of the delete. Each statement goes through its own
    ''' ExecTransaction call, and nothing here undoes earlier statements when a later one fails.
    ''' </summary>
    Public Shared Function SaveBinLocationAllergens(ByVal typBinLocation As cls_WMS_BinLocation, ByVal typConnection As IConnectionVars) As Boolean
        Dim sSQL As String
        Dim boolReturn As Boolean = False
        Try
            ' Delete existing Bin Location Allergens
            sSQL = "DELETE FROM WMS_BinLocationAllergen " &
                   "WHERE BinLocationID = " & typBinLocation.ID
            ' The delete has to succeed before any insert; otherwise the inserts would add to the
            ' old links and the bin would hold both sets.
            boolReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If boolReturn = False Then
                Return False
            End If
            For Each typBinLocationAllergen As cls_WMS_BinLocationAllergen In typBinLocation.Allergens
                ' The insert takes BinLocationID from the entry itself, so each entry is stamped
                ' with the parent's ID first; this changes the caller's objects.
                typBinLocationAllergen.BinLocationID = typBinLocation.ID
                sSQL = GetSQL_Insert_WMS_BinLocationAllergen(typBinLocationAllergen, typConnection)
                ' If the insert builder caught an exception, it returned a LogCriticalError call,
                ' and that is the text executed here.
                boolReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                If boolReturn = False Then
                    Return False
                End If
            Next
        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
        Return boolReturn
    End Function
    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Generates the insert sql for the WMS_BinLocationAllergen 
    ''' </summary>
    ''' <param name="typWMS_BinLocationAllergen">Required object to use</param>
    ''' <returns>Returns the insert sql for the record</returns>
    ''' --------------------------------------------------------------
    Public Shared Function GetSQL_Insert_WMS_BinLocationAllergen(ByVal typWMS_BinLocationAllergen As cls_WMS_BinLocationAllergen, ByVal typConnection As IConnectionVars) As String
        ' BinLocationID and AllergenID go in as unquoted numbers; for example, 12 and 4 give
        ' VALUES ( 12, 4 ) after the column list.
        Dim sReturn As String = ""
        Try
            With typWMS_BinLocationAllergen
                ' Dont add the ID, it is an identity field

                sReturn = " INSERT INTO [WMS_BinLocationAllergen] "
                sReturn &= " ( "
                sReturn &= "  [BinLocationID] "
                sReturn &= ", [AllergenID] "
                sReturn &= " ) "
                sReturn &= " VALUES "
                sReturn &= " ( "
                sReturn &= "  " & .BinLocationID
                sReturn &= ", " & .AllergenID
                sReturn &= " ) "

            End With ' typWMS_BinLocationAllergen

        Catch Exc As Exception
            ' The returned text is still runnable SQL, so a caller that executes it runs
            ' LogCriticalError instead of failing on an empty string.
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" ' SQL to log errors if it happens
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function ' GetSQL_Insert_WMS_BinLocationAllergen 
    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Generates the update sql for the WMS_BinLocationAllergen 
    ''' </summary>
    ''' <param name="typWMS_BinLocationAllergen">Required object to use</param>
    ''' <returns>Returns the update sql for the record</returns>
    ''' --------------------------------------------------------------
    Public Shared Function GetSQL_Update_WMS_BinLocationAllergen(ByVal typWMS_BinLocationAllergen As cls_WMS_BinLocationAllergen, ByVal typConnection As IConnectionVars) As String
        ' Sets both foreign keys on the row matched by ID; for example, ID 7, BinLocationID 12 and
        ' AllergenID 4 give SET [BinLocationID] = 12, [AllergenID] = 4 WHERE [ID] = 7.
        Dim sReturn As String = ""
        Try
            With typWMS_BinLocationAllergen
                sReturn = " UPDATE [WMS_BinLocationAllergen] "
                sReturn &= " SET "
                sReturn &= " [BinLocationID] = " & .BinLocationID
                sReturn &= ", [AllergenID] = " & .AllergenID
                sReturn &= " WHERE "
                sReturn &= " [ID] "
                sReturn &= " = " & .ID

            End With ' typWMS_BinLocationAllergen

        Catch Exc As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" ' SQL to log errors if it happens
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function ' GetSQL_Update_WMS_BinLocationAllergen 
    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Generates the delete sql for the WMS_BinLocationAllergen 
    ''' </summary>
    ''' <param name="typWMS_BinLocationAllergen">Required object to use</param>
    ''' <returns>Returns the delete sql for the record</returns>
    ''' --------------------------------------------------------------
    Public Shared Function GetSQL_Delete_WMS_BinLocationAllergen(ByVal typWMS_BinLocationAllergen As cls_WMS_BinLocationAllergen, ByVal typConnection As IConnectionVars) As String

        ' The function name serves as the return variable. This DELETE removes the one row matched
        ' by ID, while SaveBinLocationAllergens removes all rows of a bin.
        Try
            GetSQL_Delete_WMS_BinLocationAllergen = " DELETE [WMS_BinLocationAllergen] "
            GetSQL_Delete_WMS_BinLocationAllergen &= " WHERE "
            GetSQL_Delete_WMS_BinLocationAllergen &= " [ID] = " & typWMS_BinLocationAllergen.ID

        Catch Exc As Exception
            GetSQL_Delete_WMS_BinLocationAllergen = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" ' SQL to log errors if it happens
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

    End Function ' GetSQL_Delete_WMS_BinLocationAllergen
    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Generates the select sql for the WMS_BinLocationAllergen table
    ''' </summary>
    ''' <returns>Returns the select sql </returns>
    ''' --------------------------------------------------------------
    Public Shared Function GetSQL_WMS_BinLocationAllergen(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Try
            ' The FROM clause ends in a space and sCondition is appended verbatim, so it may be
            ' empty to get all rows or may carry a WHERE or ORDER BY, such as " WHERE [ID] = 5".
            GetSQL_WMS_BinLocationAllergen = " SELECT "
            GetSQL_WMS_BinLocationAllergen &= "  [ID] "
            GetSQL_WMS_BinLocationAllergen &= ", [BinLocationID] "
            GetSQL_WMS_BinLocationAllergen &= ", [AllergenID] "
            GetSQL_WMS_BinLocationAllergen &= " FROM [WMS_BinLocationAllergen] "
            GetSQL_WMS_BinLocationAllergen &= sCondition

        Catch Exc As Exception
            GetSQL_WMS_BinLocationAllergen = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'" ' SQL to log errors if it happens
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try

    End Function ' GetSQL_WMS_BinLocationAllergen

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Get a WMS_BinLocationAllergen object 
    ''' </summary>
    ''' --------------------------------------------------------------
    Public Shared Function GetWMS_BinLocationAllergen(ByVal lWMS_BinLocationAllergenID As Int64, ByVal typConnection As IConnectionVars) As cls_WMS_BinLocationAllergen
        ' Stays the result only if building the clause below throws.
        GetWMS_BinLocationAllergen = New cls_WMS_BinLocationAllergen
        Try
            ' Passing a String selects the search-clause overload, so an ID with no row yields a
            ' new, unpopulated object.
            GetWMS_BinLocationAllergen = GetWMS_BinLocationAllergen(" WHERE [ID] = " & lWMS_BinLocationAllergenID, typConnection)

        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Function  ' GetWMS_BinLocationAllergen 

    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Gets the WMS_BinLocationAllergen object based on a search criteria 
    ''' </summary>
    ''' <param name="sSearchClause">Search Criteria to filter on</param>
    ''' <returns>Returns a WMS_BinLocationAllergen object</returns>
    ''' --------------------------------------------------------------
    Public Shared Function GetWMS_BinLocationAllergen(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_WMS_BinLocationAllergen
        Try

            ' Runs the select and keeps only the first row: when several rows match the clause the
            ' rest are dropped, and no match gives a new, unpopulated object.
            Dim sSQL As String = GetSQL_WMS_BinLocationAllergen(typConnection, sSearchClause)
            Dim typWMS_BinLocationAllergen As List(Of cls_WMS_BinLocationAllergen) = Populate_WMS_BinLocationAllergenList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If typWMS_BinLocationAllergen.Count > 0 Then
                GetWMS_BinLocationAllergen = typWMS_BinLocationAllergen(0)
            Else
                GetWMS_BinLocationAllergen = New cls_WMS_BinLocationAllergen
            End If

        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Function  ' GetWMS_BinLocationAllergen 


    ''' --------------------------------------------------------------
    ''' <summary>
    ''' Gets a collection of WMS_BinLocationAllergen objects based on a search criteria
    ''' </summary>
    ''' <param name="sSearchClause">Search Criteria to filter on</param>
    ''' <returns>Returns a collection of WMS_BinLocationAllergen objects</returns>
    ''' --------------------------------------------------------------
    Public Shared Function GetWMS_BinLocationAllergenList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_WMS_BinLocationAllergen)
        ' Starts as an empty list, which is returned if the query throws before the assignment
        ' below.
        GetWMS_BinLocationAllergenList = New List(Of cls_WMS_BinLocationAllergen)
        Try

            Dim sSQL As String = GetSQL_WMS_BinLocationAllergen(typConnection, sSearchClause)
            ' The list from Populate is returned as is, in the dataset's row order.
            GetWMS_BinLocationAllergenList = clsBinLocationAllergen.Populate_WMS_BinLocationAllergenList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)


        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Function  ' GetWMS_BinLocationAllergenList 

End Class
