' Builds and runs the SQL that stores, finds and reads rows of the Address table, and fills
' cls_Address objects from the results. Addresses are deduplicated by an MD5 hash of their fields:
' GetAddressID and SaveAddress strip a trailing line break, hash the address, reuse the object's
' own ID when its stored hash still matches, and otherwise look the hash up through
' DoesAddressExist. SaveAddress inserts a new row only when that lookup finds nothing. GetAddress
' reads one row together with joined state and country codes and descriptions, which
' GetAddressPrintFormat and GetAddressGeoCode then read from the object. Each method catches its
' own exceptions and reports them through the connection's handler instead of letting them reach
' the caller.
Imports LANTAVIA.Enums
Imports System.Text
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports System.Security.Cryptography
Imports System.Net.Http
Imports System.Text.RegularExpressions


''' <summary>
''' Has only Shared members, so callers use it without an instance; the private SQL builders feed
''' the public save, lookup and read methods.
''' </summary>
Public Class clsAddress


    ''' <summary>
    ''' Overwrites every stored column of the row whose ID equals typAddress.ID; text values go
    ''' through Str2SQL, while the IDs are appended as bare numbers.
    ''' </summary>
    Private Shared Function GetSQL_Update_Address(ByVal typAddress As cls_Address, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typAddress
                sSQL = " UPDATE [Address] "
                sSQL = sSQL & " SET "


                sSQL = sSQL & " [Address] = " & typConnection.dbcConnector.Str2SQL(.Address) & ", "
                sSQL = sSQL & " [Postcode] = " & typConnection.dbcConnector.Str2SQL(.Postcode) & ", "
                sSQL = sSQL & " [Suburb] = " & typConnection.dbcConnector.Str2SQL(.Suburb) & ", "
                sSQL = sSQL & " [StateID] = " & .StateID & ", "


                sSQL = sSQL & " [State] =" & typConnection.dbcConnector.Str2SQL(.State) & ", "
                sSQL = sSQL & " [CountryID] = " & .CountryID & ", "
                sSQL = sSQL & " [AddressHash] = " & typConnection.dbcConnector.Str2SQL(.AddressHash) & ","
                ' Invariant culture keeps the decimal point a dot, so a latitude of -33.5 is
                ' written as -33.5 and not as -33,5 on machines set to a comma culture, which
                ' would break the column list.
                sSQL = sSQL & " [Latitude] = " & .Latitude.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                sSQL = sSQL & " [Longitude] = " & .Longitude.ToString(System.Globalization.CultureInfo.InvariantCulture)

                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch ex As Exception
            ' On failure the caller still gets a runnable statement, one that calls the
            ' LogCriticalError procedure with this method's name, instead of a half-built query.
            sSQL = "EXEC LogCriticalError " & "'" & System.Reflection.MethodInfo.GetCurrentMethod().Name() & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Produces the column list and the matching VALUES list in the same order; SaveAddress wraps
    ''' this text in a batch that reads back the new identity.
    ''' </summary>
    Private Shared Function GetSQL_Insert_Address(ByVal typAddress As cls_Address, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typAddress
                sSQL = " INSERT INTO [Address] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [Address] "
                sSQL = sSQL & ", [Postcode] "
                sSQL = sSQL & ", [Suburb] "
                sSQL = sSQL & ", [StateID] "
                sSQL = sSQL & ", [State] "
                sSQL = sSQL & ", [CountryID] "
                sSQL = sSQL & ", [AddressHash] "
                sSQL = sSQL & ", [Latitude] "
                sSQL = sSQL & ", [Longitude] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & typConnection.dbcConnector.Str2SQL(.Address)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Postcode)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Suburb)
                sSQL = sSQL & ", " & .StateID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.State)
                sSQL = sSQL & ", " & .CountryID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.AddressHash)
                sSQL = sSQL & ", " & .Latitude.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .Longitude.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & " ) "
            End With

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError " & "'" & System.Reflection.MethodInfo.GetCurrentMethod().Name() & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Deletes by ID only, so an object whose ID was never set matches no row unless a row has that
    ''' same ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_Address(ByVal typAddress As cls_Address, ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [Address] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typAddress.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError " & "'" & System.Reflection.MethodInfo.GetCurrentMethod().Name() & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Selects address columns plus state and country code and description, wrapped in a derived
    ''' table named Address so that sCondition can filter on any of the output columns.
    ''' </summary>
    Private Shared Function GetSQL_Address(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = "SELECT * FROM ("
            sSQL = sSQL + " SELECT "
            sSQL = sSQL + " [Address].[ID] "
            sSQL = sSQL + ", [Address] "
            sSQL = sSQL + ", [Postcode] "
            sSQL = sSQL + ", [Suburb] "
            ' Each GenerateMLFieldStatement fragment is followed directly by the next column with
            ' no separator, so the generated text must carry its own trailing comma.
            sSQL = sSQL + ", [StateID], " & typConnection.chlHandler.GenerateMLFieldStatement("Code", "StateParam", "StateParam_ML", "StateCode")
            sSQL = sSQL + typConnection.chlHandler.GenerateMLFieldStatement("Description", "StateParam", "StateParam_ML", "StateDescription")
            sSQL = sSQL + " [CountryID], " & typConnection.chlHandler.GenerateMLFieldStatement("Code", "CountryParam", "CountryParam_ML", "CountryCode")
            sSQL = sSQL + typConnection.chlHandler.GenerateMLFieldStatement("Description", "CountryParam", "CountryParam_ML", "CountryDescription")

            sSQL = sSQL + " [AddressHash] "
            sSQL = sSQL + " , [Latitude] "
            sSQL = sSQL + " , [Longitude] "
            sSQL = sSQL + " , [State] "
            sSQL = sSQL + " FROM [Address] "

            sSQL = sSQL + " LEFT JOIN Param AS StateParam ON [Address].StateID = StateParam.ID "
            sSQL = sSQL + " LEFT JOIN Param_ML AS StateParam_ML ON StateParam_ML.ParamID = StateParam.ID "
            ' Putting the language filter in the ON clause keeps the address row when no
            ' translation exists; the description columns then come back NULL.
            sSQL = sSQL + " AND StateParam_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            sSQL = sSQL + " LEFT JOIN Param AS CountryParam ON [Address].CountryID = CountryParam.ID "
            sSQL = sSQL + " LEFT JOIN Param_ML AS CountryParam_ML ON CountryParam_ML.ParamID = CountryParam.ID "
            sSQL = sSQL + " AND CountryParam_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID

            sSQL = sSQL + " ) As Address "
            ' sCondition is appended as is, so callers must include the WHERE keyword themselves;
            ' an empty condition returns every address.
            sSQL = sSQL + sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError " & "'" & System.Reflection.MethodInfo.GetCurrentMethod().Name() & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Copies one row of the first table into typAddress; the optional lRow selects which row, so a
    ''' loop can reuse one object for many rows.
    ''' </summary>
    Friend Shared Sub Populate_Address(ByVal dstDataset As DataSet, ByVal typAddress As cls_Address, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0)

        Try

            ' DatasetIsEmpty has three outcomes: False means there are rows to read, Error is
            ' reported below, and True (no rows) leaves typAddress unchanged.
            Dim enumTrueFalseErrorType As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstDataset)

            If enumTrueFalseErrorType = LANTAVIA.Enums.TrueFalseErrorType.False Then

                With dstDataset.Tables(0).Rows(lRow)

                    typAddress.ID = .Item("ID")
                    typAddress.Address = .Item("Address").ToString
                    typAddress.Postcode = .Item("Postcode").ToString
                    typAddress.Suburb = .Item("Suburb").ToString
                    ' A NULL State becomes an empty string, which GetAddressHash then skips just
                    ' as it would a missing State.
                    If Not IsDBNull(.Item("State")) Then
                        typAddress.State = .Item("State").ToString
                    Else
                        typAddress.State = ""
                    End If
                    typAddress.StateID = .Item("StateID")
                    typAddress.CountryID = .Item("CountryID")
                    typAddress.AddressHash = .Item("AddressHash").ToString
                    typAddress.Latitude = .Item("Latitude")
                    typAddress.Longitude = .Item("Longitude")


                End With

            ElseIf enumTrueFalseErrorType = LANTAVIA.Enums.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Returns 0 when the address hashes to nothing, the object's own ID when its stored hash still
    ''' matches, otherwise the ID of a stored row with the same hash, or 0 when there is none; it
    ''' never inserts.
    ''' </summary>
    Public Shared Function GetAddressID(ByVal typAddress As LANTAVIA.Entities.cls_Address, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long
        Dim lAddressID As Long = 0
        Try
            Dim sHash As String = ""

            ' The trailing line break is stripped before hashing, so "1 Main St" followed by a
            ' line break hashes the same as "1 Main St".
            typAddress.Address = clsCommonFunctions.StripTrailingEnter(typAddress.Address, typConnection)

            sHash = clsAddress.GetAddressHash(typAddress, typConnection)
            If sHash = String.Empty Then
                Return 0
            End If

            ' A matching stored hash on an already saved object means its fields are unchanged, so
            ' the database lookup is skipped.
            If typAddress.AddressHash = sHash And typAddress.ID > 0 Then
                lAddressID = typAddress.ID
                Return lAddressID
            End If

            ' DoesAddressExist writes the found ID into lAddressID by reference and leaves it at 0
            ' when nothing matches.
            DoesAddressExist(sHash, lAddressID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return lAddressID
    End Function


    ''' <summary>
    ''' Returns an existing address ID when the same address is already stored, otherwise inserts a
    ''' row and returns its new ID; it returns 0 when there is nothing to hash and -1 when the
    ''' insert or read-back fails.
    ''' </summary>
    Public Shared Function SaveAddress(ByVal typAddress As LANTAVIA.Entities.cls_Address, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long
        Dim lAddressID As Long
        Try

            Dim sSQL As String = ""
            Dim sHash As String = ""
            Dim varDefault As New clsDefaultValueVar(typConnection, "ADDRESS")
            Dim dstAddress As DataSet
            Dim bDoNotAutomaticallyGeocode As Boolean = False

            bDoNotAutomaticallyGeocode = (Val(varDefault.GetValue("DO_NOT_AUTOMATICALLY_GEOCODE", EnumReturnValue.Value)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID))

            typAddress.Address = clsCommonFunctions.StripTrailingEnter(typAddress.Address, typConnection)

            sHash = clsAddress.GetAddressHash(typAddress, typConnection)
            If sHash = String.Empty Then
                Return 0
            End If

            If typAddress.AddressHash = sHash And typAddress.ID > 0 Then
                Return typAddress.ID
            End If

            ' Deduplication: a stored row with the same hash is reused instead of inserting a
            ' second copy.
            If DoesAddressExist(sHash, lAddressID, typConnection) Then
                Return lAddressID
            End If


            ' The hash is stored on the object before the insert so that GetSQL_Insert_Address
            ' writes it into the AddressHash column.
            typAddress.AddressHash = sHash

            ' The declare, insert and identity read-back run as one batch on one connection, so
            ' the identity returned is the one this insert produced.
            sSQL = "DECLARE @AddressID as Bigint " & vbNewLine
            sSQL = sSQL + GetSQL_Insert_Address(typAddress, typConnection) & vbNewLine
            sSQL = sSQL + " SET @AddressID = @@IDENTITY " & vbNewLine
            sSQL = sSQL + " SELECT @AddressID as [ID]"

            dstAddress = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim enumTrueFalseErrorType As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstAddress)
            If enumTrueFalseErrorType = LANTAVIA.Enums.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' -1 tells callers the save failed, unlike 0, which means there was nothing to
                ' save.
                lAddressID = -1
            Else
                ' A result with no rows also lands here; reading Rows(0) then throws, and the
                ' Catch below returns -1.
                lAddressID = dstAddress.Tables(0).Rows(0).Item("ID")
                typAddress.ID = lAddressID
            End If

            Return lAddressID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Concatenates the fields with no separators and returns the MD5 digest as 32 lowercase hex
    ''' characters, or an empty string when there is nothing to hash or an error occurs.
    ''' </summary>
    Public Shared Function GetAddressHash(ByVal typAddress As LANTAVIA.Entities.cls_Address, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sHash As String = ""
        Try
            Dim sbHash As New System.Text.StringBuilder()
            With typAddress
                ' Example: Address "1 Main St", Postcode "2000", Suburb "Town", StateID 5, empty
                ' State and CountryID 13 give the text "1 Main St2000Town513" to be hashed.
                sbHash.Append(.Address).Append(.Postcode)
                sbHash.Append(.Suburb).Append(.StateID)
                ' Skipping an empty State means a null State and an empty State give the same
                ' hash.
                If Not String.IsNullOrEmpty(.State) Then
                    sbHash.Append(.State)
                End If
                sbHash.Append(.CountryID)
            End With
            ' When every text field is empty and both IDs are 0, only the two zeros remain, giving
            ' "00"; that case is treated as no address at all.
            If sbHash.ToString = "00" Then
                Return ""
            End If

            Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()

                ' BitConverter writes the bytes as "AB-01-..."; removing the dashes and
                ' lowercasing yields the plain hex form that is stored and compared in
                ' AddressHash.
                sHash = BitConverter.ToString(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(sbHash.ToString))).Replace("-", "").ToLower()
            End Using

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try

        Return sHash
    End Function

    ''' <summary>
    ''' Collects one UPDATE per address row that has no hash yet, setting AddressHash to the value
    ''' GetAddressHash computes from that row; it returns the statements without running them.
    ''' </summary>
    Private Shared Function GetSQL_AddressHashForNonHashedAddresses(ByVal typConnection As IConnectionVars) As System.Text.StringBuilder
        Dim sbSQL As New StringBuilder()
        Try
            Dim sbSQLAddresses As New StringBuilder
            Dim sSQL As String = ""
            Dim dstDataset As DataSet

            Dim typAddress As New cls_Address
            Dim sHash As String = ""

            ' Both an empty string and NULL count as not hashed; ordering by ID keeps the
            ' generated statements in row order.
            sSQL = "SELECT * FROM Address WHERE AddressHash = '' OR AddressHash IS NULL ORDER BY [ID] "
            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim enumTrueFalseErrorType As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
            If enumTrueFalseErrorType = LANTAVIA.Enums.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf enumTrueFalseErrorType = LANTAVIA.Enums.TrueFalseErrorType.False Then

                For i As Integer = 0 To dstDataset.Tables(0).Rows.Count - 1
                    ' The same object is refilled for each row; Populate_Address assigns every
                    ' field it hashes, so no value carries over from the previous row.
                    Populate_Address(dstDataset, typAddress, typConnection, i)
                    sHash = clsAddress.GetAddressHash(typAddress, typConnection)
                    sbSQL.Append("UPDATE [Address] SET [AddressHash] = " & typConnection.dbcConnector.Str2SQL(sHash) & " WHERE [ID] = " & typAddress.ID & vbNewLine)
                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sbSQL
    End Function

    ''' <summary>
    ''' Looks up a stored address by hash and, when one exists, puts its ID into lAddressID and
    ''' returns True.
    ''' </summary>
    Private Shared Function DoesAddressExist(ByVal sHash As String, ByRef lAddressID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dstAddress As DataSet
            Dim typAddress As New cls_Address

            ' The query has no ORDER BY, so when several rows share a hash, Populate_Address reads
            ' whichever row the database returns first.
            sSQL = GetSQL_Address(typConnection, "WHERE AddressHash = " & typConnection.dbcConnector.Str2SQL(sHash))
            dstAddress = typConnection.dbcConnector.GetDataSet(sSQL)

            clsAddress.Populate_Address(dstAddress, typAddress, typConnection)
            ' When the result is empty or failed, Populate_Address leaves the fresh object as it
            ' was, so this ID test alone decides whether a match was found.
            If typAddress.ID > 0 Then
                lAddressID = typAddress.ID
                Return True
            End If
            Return False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fills typAddress from the row with ID lAddressID, including the state and country codes and
    ''' descriptions that other methods of this class read from the object.
    ''' </summary>
    Public Overloads Shared Sub GetAddress(ByVal typConnection As IConnectionVars, ByVal lAddressID As Long, ByVal typAddress As cls_Address)
        Try
            With typConnection.dbcConnector

                Dim sSQL As String = ""
                Dim dstAddress As DataSet


                ' [Address].[ID] refers to the ID column of the derived table that GetSQL_Address
                ' names Address.
                sSQL = GetSQL_Address(typConnection, " WHERE [Address].[ID] = " & lAddressID)
                dstAddress = .GetDataSet(sSQL)

                Dim enumTrueFalseErrorType As LANTAVIA.Enums.TrueFalseErrorType = .DatasetIsEmpty(dstAddress)
                If enumTrueFalseErrorType = LANTAVIA.Enums.TrueFalseErrorType.Error Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), .GetErrorException, MsgBoxStyle.Critical)
                ElseIf enumTrueFalseErrorType = LANTAVIA.Enums.TrueFalseErrorType.False Then

                    With dstAddress.Tables(0).Rows(0)

                        ' Populate_Address reads row 0 of the same dataset, so the stored fields
                        ' and the four joined values below come from one row.
                        clsAddress.Populate_Address(dstAddress, typAddress, typConnection)
                        typAddress._StateCode = .Item("StateCode").ToString
                        typAddress._StateDescription = .Item("StateDescription").ToString
                        typAddress._CountryCode = .Item("CountryCode").ToString
                        typAddress._CountryDescription = .Item("CountryDescription").ToString

                    End With
                End If

            End With
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Gives two lines, the street address and then suburb, state and postcode, e.g. "1 Main St"
    ''' then "Town ST 2000"; the state parts are filled only by GetAddress.
    ''' </summary>
    Public Shared Function GetAddressPrintFormat(ByVal typAddress As LANTAVIA.Entities.cls_Address, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sOutput As String = ""
        Try
            ' With the multi-language module installed the translated state description is
            ' printed; otherwise the state code is printed.
            If clsModulesInstalled.IsModuleInst(EnumLANTAVIAModules.Multi_Language, typConnection, False) Then
                With typAddress
                    sOutput = .Address & vbNewLine & .Suburb & " " & ._StateDescription & " " & .Postcode
                End With
            Else
                With typAddress
                    sOutput = .Address & vbNewLine & .Suburb & " " & ._StateCode & " " & .Postcode
                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return sOutput
    End Function
    ''' <summary>
    ''' Sends the address to the public geocoding web service, copies the returned coordinates onto
    ''' typAddress and, when bAndUpdate is True, writes them to the row with the object's ID; it
    ''' returns False on any failure.
    ''' </summary>
    Public Shared Async Function GetAddressGeoCode(ByVal typAddress As LANTAVIA.Entities.cls_Address, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal bAndUpdate As Boolean) As Task(Of Boolean)
        Try
            Dim lat As Decimal = 0D
            Dim lng As Decimal = 0D
            ' Parts are joined as "Address,Suburb[,StateCode][,CountryCode]"; the codes are
            ' present only after GetAddress has filled them.
            Dim sAddress As String = $"{typAddress.Address},{typAddress.Suburb}"
            Dim sUpdate As String = ""

            If Not String.IsNullOrEmpty(typAddress._StateCode) Then
                sAddress = $"{sAddress},{typAddress._StateCode}"
            End If

            If Not String.IsNullOrEmpty(typAddress._CountryCode) Then
                sAddress = $"{sAddress},{typAddress._CountryCode}"
            End If

            ' Runs of whitespace become '+' and each word is escaped, so "1  Main St,Town" is sent
            ' as "1+Main+St%2CTown".
            sAddress = Regex.Replace(sAddress, "\s+", "+")
            sAddress = String.Join("+", Array.ConvertAll(sAddress.Split("+"c), AddressOf Uri.EscapeDataString))
            Dim sRequestUri As String = $"http://maps.googleapis.com/maps/api/geocode/xml?address={sAddress}&sensor=false"

            Using client As New HttpClient()
                Dim response As HttpResponseMessage = Await client.GetAsync(sRequestUri)
                If response.IsSuccessStatusCode Then
                    Dim sContent As String = Await response.Content.ReadAsStringAsync()

                    ' Only the first lat and lng elements in the XML are read, using plain text
                    ' matches instead of an XML parser.
                    Dim latMatch As Match = Regex.Match(sContent, "<lat>([^<]*)</lat>")
                    Dim lngMatch As Match = Regex.Match(sContent, "<lng>([^<]*)</lng>")

                    If latMatch.Success AndAlso lngMatch.Success Then
                        ' Parsing with invariant culture reads "-33.86" the same way whatever the
                        ' machine's culture is.
                        lat = Decimal.Parse(latMatch.Groups(1).Value, System.Globalization.CultureInfo.InvariantCulture)
                        lng = Decimal.Parse(lngMatch.Groups(1).Value, System.Globalization.CultureInfo.InvariantCulture)
                        ' A longitude of exactly 0 is treated as no result, so the method returns
                        ' False without changing the object.
                        If lng <> 0 Then

                            ' Unchanged coordinates return True at once, skipping the database
                            ' write.
                            If lat = typAddress.Latitude AndAlso lng = typAddress.Longitude Then
                                Return True
                            Else
                                typAddress.Latitude = lat
                                typAddress.Longitude = lng
                            End If

                            ' When bAndUpdate is False only the object gets the new coordinates,
                            ' and the method falls through to return True.
                            If bAndUpdate Then

                                sUpdate = $"UPDATE Address SET Latitude = {lat.ToString(System.Globalization.CultureInfo.InvariantCulture)}, Longitude = {lng.ToString(System.Globalization.CultureInfo.InvariantCulture)} WHERE ID = {typAddress.ID}"

                                If Not typConnection.dbcConnector.ExecSQL(sUpdate) Then
                                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                    Return False
                                End If
                            End If
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If

                Else
                    Return False
                End If
            End Using

        Catch ex As Exception
            ' Errors go to LogError with the full exception text, not to Err_Handler with a
            ' message box style as the other methods do.
            typConnection.chlHandler.LogError(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex.ToString())
            Return False
        End Try

        ' Reached only after the coordinates are stored on the object and, when asked, also
        ' written to the database.
        Return True
    End Function

End Class
