' Maps rows of the TMS_QAAnswer table to and from cls_TMS_QAAnswer objects, and decides which
' identifying fields an answer may or must carry for its reference type. Reads go from
' GetTMS_QAAnswer to GetSQL_TMS_QAAnswer, which builds the SELECT; the connector runs it, and
' Populate_TMS_QAAnswer copies one row into a new object. Writes go through InsertTMS_QAAnswer or
' UpdateTMS_QAAnswer, which take SQL text from the matching GetSQL_ builder and run it on
' typConnection's connector. Each method catches its own exceptions, passes them to
' typConnection's error handler and returns a fallback value (an object, Nothing, False or a
' LogCriticalError statement) rather than rethrowing.
Imports LANTAVIA.Entities
Imports System.Reflection
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums


Public Class clsTMSQAAnswer


    ''' <summary>
    ''' Delegates to the Long overload using the answer's ReferenceType. If that read fails, for
    ''' instance because typTMSAnswer is Nothing, the error is reported and the function returns
    ''' Nothing, since the Catch path has no Return.
    ''' </summary>
    Public Shared Function GetRequiredCriteria(typTMSAnswer As cls_TMS_QAAnswer, typConnection As IConnectionVars) As CriteriaRequired
        Try
            Return GetRequiredCriteria(typTMSAnswer.ReferenceType, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Maps a reference type to the ID fields that are allowed and required. Any flag not set here
    ''' keeps the Boolean default False, so DateRequiresTimeAlso and every Required flag come back
    ''' False for each handled type.
    ''' </summary>
    Public Shared Function GetRequiredCriteria(lReferenceType As Long, typConnection As IConnectionVars) As CriteriaRequired
        Dim typRet As New CriteriaRequired
        Try

            typRet.CanSpawnQuestions = True         'Let's default this to being true...
            typRet.AnswerIndexUsed = False    'Initialize to off; in case we need to turn it on later...

            ' The Long is cast to the enum, and a number that matches no listed member falls
            ' through to Case Else.
            Select Case CType(lReferenceType, eQA_ReferenceType)
                Case eQA_ReferenceType.Manifest
                    typRet.ManifestIDAllowed = True
                    typRet.DriverIDAllowed = True
                    typRet.VehicleTypeIDAllowed = True
                    typRet.FleetIDAllowed = True

                ' These four types end with the same flags as Manifest. The explicit Required =
                ' False lines only restate the defaults.
                Case eQA_ReferenceType.Completion, eQA_ReferenceType.Departure, eQA_ReferenceType.Arrival, eQA_ReferenceType.VehicleDelivery
                    typRet.CanSpawnQuestions = True

                    typRet.ManifestIDAllowed = True
                    typRet.DriverIDAllowed = True
                    typRet.VehicleTypeIDAllowed = True
                    typRet.FleetIDAllowed = True
                    typRet.ManifestIDRequired = False
                    typRet.DriverIDRequired = False
                    typRet.VehicleTypeIDRequired = False
                    typRet.FleetIDRequired = False

                Case Else   'Shouldn't be ANYTHING else
                    ' The throw is caught just below and reported, and the partly initialised
                    ' typRet is still returned. Callers then get CanSpawnQuestions = True with
                    ' every Allowed flag False rather than an exception.
                    Throw New Exception("eQA_ReferenceType not handled!")
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRet
    End Function

    ''' <summary>
    ''' Plain flag holder filled by GetRequiredCriteria; a new instance has every field False.
    ''' </summary>
    Public Class CriteriaRequired
        Public ManifestIDRequired As Boolean
        Public ManifestIDAllowed As Boolean
        Public DriverIDRequired As Boolean
        Public DriverIDAllowed As Boolean
        Public FleetIDRequired As Boolean
        Public FleetIDAllowed As Boolean
        Public VehicleTypeIDRequired As Boolean
        Public VehicleTypeIDAllowed As Boolean
        Public DateRequiresTimeAlso As Boolean
        Public CanSpawnQuestions As Boolean
        Public AnswerIndexUsed As Boolean
    End Class

    ''' <summary>
    ''' Copies row lRow of the first table into a new cls_TMS_QAAnswer. lRow defaults to 0, and an
    ''' out-of-range lRow throws before any field is set, so the new object comes back unfilled.
    ''' </summary>
    Public Shared Function Populate_TMS_QAAnswer(ByVal dtsDataset As DataSet, typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_QAAnswer
        Dim rowTMS_QAAnswer As DataRow
        Dim typTMS_QAAnswer As New cls_TMS_QAAnswer
        Try

            ' DatasetIsEmpty gives a three-way result: False means rows exist, Err means the
            ' connector failed, and IsEmpty returns the new object untouched.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    rowTMS_QAAnswer = dtsDataset.Tables(0).Rows(lRow)
                    ' Val on ToString turns DBNull into 0, because DBNull's text is empty and
                    ' Val("") is 0. Val also stops at the first non-numeric character, so "12abc"
                    ' would become 12. The column names read here must match the SELECT list in
                    ' GetSQL_TMS_QAAnswer.
                    typTMS_QAAnswer.ID = Val(rowTMS_QAAnswer.Item("ID").ToString)
                    typTMS_QAAnswer.ManifestID = Val(rowTMS_QAAnswer.Item("ManifestID").ToString)
                    typTMS_QAAnswer.DriverID = Val(rowTMS_QAAnswer.Item("DriverID").ToString)
                    typTMS_QAAnswer.VehicleTypeID = Val(rowTMS_QAAnswer.Item("VehicleTypeID").ToString)
                    typTMS_QAAnswer.FleetID = Val(rowTMS_QAAnswer.Item("FleetID").ToString)
                    typTMS_QAAnswer.TripPlanID = Val(rowTMS_QAAnswer.Item("TripPlanID").ToString)
                    typTMS_QAAnswer.ReferenceType = Val(rowTMS_QAAnswer.Item("ReferenceType").ToString)
                    typTMS_QAAnswer.QuestionSetID = Val(rowTMS_QAAnswer.Item("QuestionSetID").ToString)
                    ' Val always treats '.' as the decimal separator whatever the culture, which
                    ' matches the invariant formatting used when Latitude and Longitude are
                    ' written.
                    typTMS_QAAnswer.Latitude = Val(rowTMS_QAAnswer.Item("Latitude").ToString)
                    typTMS_QAAnswer.Longitude = Val(rowTMS_QAAnswer.Item("Longitude").ToString)
                    typTMS_QAAnswer.UserID = Val(rowTMS_QAAnswer.Item("UserID").ToString)
                    ' A null AnswerTime leaves the property at whatever a new cls_TMS_QAAnswer
                    ' holds. The test is needed because CDate on DBNull would throw.
                    If Not IsDBNull(rowTMS_QAAnswer.Item("AnswerTime")) Then typTMS_QAAnswer.AnswerTime = CDate(rowTMS_QAAnswer.Item("AnswerTime"))
                    typTMS_QAAnswer.SignatureImage = Nothing
                    If Not IsDBNull(rowTMS_QAAnswer.Item("SignatureImage")) Then
                    End If
                    rowTMS_QAAnswer = Nothing

                ' On Err the connector's stored exception is reported and the unfilled object is
                ' returned.
                Case TrueFalseErrorType.Err : typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.IsEmpty

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_QAAnswer
    End Function

    ''' <summary>
    ''' Runs the UPDATE built by GetSQL_Update_TMS_QAAnswer and returns the connector's success
    ''' flag. No image string is passed, so SignatureImage is left out of the SET list and keeps its
    ''' stored value.
    ''' </summary>
    Public Shared Function UpdateTMS_QAAnswer(ByVal typTMS_QAAnswer As cls_TMS_QAAnswer, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnAns As Boolean = False
        Dim sSQL As String = ""
        Try

            sSQL = GetSQL_Update_TMS_QAAnswer(typTMS_QAAnswer, typConnection)
            blnAns = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not blnAns Then typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnAns
    End Function

    ''' <summary>
    ''' Inserts a new row and, on success, writes the database-assigned ID back into
    ''' typTMS_QAAnswer, so the same object can later be passed to the update or delete builders.
    ''' </summary>
    Public Shared Function InsertTMS_QAAnswer(ByVal typTMS_QAAnswer As cls_TMS_QAAnswer, ByVal typConnection As IConnectionVars, Optional ByVal byteImage() As Byte = Nothing) As Boolean
        Dim blnAns As Boolean = False
        Dim sSQL As String = ""
        Dim hshParameters As New Hashtable
        Try
            Dim sImageParam As String = ""
            ' The image bytes travel as a parameter named @AnswerImage, and the same name is
            ' passed to the SQL builder so the placeholder in the text matches the hashtable key.
            ' When byteImage is Nothing the hashtable stays empty and the SignatureImage column is
            ' left out.
            If byteImage IsNot Nothing Then    'we have a byte to insert
                sImageParam = "@AnswerImage"
                hshParameters(sImageParam) = byteImage
            End If

            sSQL = GetSQL_Insert_TMS_QAAnswer(typTMS_QAAnswer, typConnection, sImageParam)
            blnAns = typConnection.dbcConnector.ExecSQL(sSQL, hshParameters)
            If blnAns Then
                ' The ID comes from the connector's Identity() straight after the insert succeeds.
                ' On failure the object's ID is left as it was.
                typTMS_QAAnswer.ID = typConnection.dbcConnector.Identity()
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnAns
    End Function

    ''' <summary>
    ''' Builds the INSERT text with values inlined as literals; ID is not listed, so the table
    ''' supplies it. The column list and the VALUES list must stay in the same order, and the
    ''' optional SignatureImage entry sits at the same position in both, guarded by the same
    ''' sImageParam test.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_QAAnswer(ByVal typTMS_QAAnswer As cls_TMS_QAAnswer, ByVal typConnection As IConnectionVars, Optional ByVal sImageParam As String = "") As String
        Dim sSQL As String = ""
        Try
            With typTMS_QAAnswer
                sSQL = " INSERT INTO [TMS_QAAnswer] "
                sSQL &= " ( "
                sSQL &= "  [ManifestID] "
                sSQL &= ", [Latitude] "
                sSQL &= ", [Longitude] "
                sSQL &= ", [DriverID] "
                sSQL &= ", [UserID] "
                sSQL &= ", [FleetID] "
                sSQL &= ", [TripPlanID] "
                sSQL &= ", [AnswerTime] "
                If sImageParam <> "" Then
                    sSQL &= ", [SignatureImage] "
                End If
                sSQL &= ", [ReferenceType] "
                sSQL &= ", [QuestionSetID] "
                sSQL &= ", [VehicleTypeID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .ManifestID
                ' Invariant culture keeps '.' as the decimal separator, so 51.5 is written 51.5
                ' rather than 51,5, which SQL would read as two separate values.
                sSQL &= ", " & Convert.ToString(.Latitude, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & Convert.ToString(.Longitude, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .DriverID
                sSQL &= ", " & .UserID
                sSQL &= ", " & .FleetID
                sSQL &= ", " & .TripPlanID
                ' Date2SQL supplies the connector's own date literal format.
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.AnswerTime)
                If sImageParam <> "" Then
                    sSQL &= ", " & sImageParam
                End If
                sSQL &= ", " & .ReferenceType
                sSQL &= ", " & .QuestionSetID
                sSQL &= ", " & .VehicleTypeID
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' On failure the returned text calls LogCriticalError with this method's name, so a
            ' caller that executes it still runs a statement rather than a broken one.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column except ID for the row whose ID equals .ID; for
    ''' ID 42 the text ends " WHERE [ID] = 42". sImageAsString is placed into the SQL text as is, so
    ''' it must already be a valid SQL expression, and when it is empty SignatureImage is not
    ''' touched.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_QAAnswer(ByVal typTMS_QAAnswer As cls_TMS_QAAnswer, ByVal typConnection As IConnectionVars, Optional ByVal sImageAsString As String = "") As String
        Dim sSQL As String = ""
        Try
            With typTMS_QAAnswer
                sSQL = " UPDATE [TMS_QAAnswer] "
                sSQL &= " SET "
                sSQL &= "  [ManifestID] = " & .ManifestID
                sSQL &= ", [Latitude] = " & Convert.ToString(.Latitude, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [Longitude] = " & Convert.ToString(.Longitude, System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [DriverID] = " & .DriverID
                sSQL &= ", [UserID] = " & .UserID
                sSQL &= ", [FleetID] = " & .FleetID
                sSQL &= ", [TripPlanID] = " & .TripPlanID
                sSQL &= ", [AnswerTime] = " & typConnection.dbcConnector.Date2SQL(.AnswerTime)
                If sImageAsString <> "" Then
                    sSQL &= ", [SignatureImage] = " & sImageAsString
                End If
                sSQL &= ", [ReferenceType] = " & .ReferenceType
                sSQL &= ", [QuestionSetID] = " & .QuestionSetID
                sSQL &= ", [VehicleTypeID] = " & .VehicleTypeID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            ' Same LogCriticalError fallback as in the insert builder.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE of the single row matching the answer's ID; SQL Server accepts DELETE
    ''' without FROM.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_QAAnswer(ByVal typTMS_QAAnswer As cls_TMS_QAAnswer, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TMS_QAAnswer] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typTMS_QAAnswer.ID

        Catch ex As Exception
            ' Same LogCriticalError fallback as in the insert builder.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The column list is the one Populate_TMS_QAAnswer reads. sCondition is appended verbatim
    ''' after the FROM clause, so it must be a complete fragment such as " WHERE [ID] = 5", and an
    ''' empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_QAAnswer(typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ManifestID] "
            sSQL &= ", [Latitude] "
            sSQL &= ", [Longitude] "
            sSQL &= ", [DriverID] "
            sSQL &= ", [UserID] "
            sSQL &= ", [FleetID] "
            sSQL &= ", [TripPlanID] "
            sSQL &= ", [AnswerTime] "
            sSQL &= ", [SignatureImage] "
            sSQL &= ", [ReferenceType] "
            sSQL &= ", [QuestionSetID] "
            sSQL &= ", [VehicleTypeID] "
            sSQL &= " FROM [TMS_QAAnswer] "
            sSQL &= sCondition

        Catch ex As Exception
            ' Same LogCriticalError fallback as in the insert builder.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID into a WHERE clause, so 42 becomes " WHERE [ID] = 42", and reuses the
    ''' search-clause overload. If no row matches, the caller gets a new, unfilled cls_TMS_QAAnswer.
    ''' </summary>
    Public Shared Function GetTMS_QAAnswer(ByVal lTMS_QAAnswerID As Long, typConnection As IConnectionVars) As cls_TMS_QAAnswer
        Dim typTMS_QAAnswer As New cls_TMS_QAAnswer
        Try
            typTMS_QAAnswer = GetTMS_QAAnswer(" WHERE [ID] = " & lTMS_QAAnswerID.ToString, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_QAAnswer
    End Function

    ''' <summary>
    ''' Runs the SELECT and hands the whole DataSet to Populate_TMS_QAAnswer without a row index, so
    ''' only row 0 is used even when the clause matches several answers.
    ''' </summary>
    Public Shared Function GetTMS_QAAnswer(ByVal sSearchClause As String, typConnection As IConnectionVars) As cls_TMS_QAAnswer
        Dim typTMS_QAAnswer As New cls_TMS_QAAnswer
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_QAAnswer(typConnection, sSearchClause)
            typTMS_QAAnswer = Populate_TMS_QAAnswer(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_QAAnswer
    End Function

End Class
