' Holds shared helpers for validating tax identifiers, building "last updated" tooltips, checking
' whether a parameter row has changed since a given date, and a few string and folder utilities.
' Every method catches its own exceptions and passes them to typConnection.chlHandler.Err_Handler
' instead of throwing, so callers get a default or partial result rather than an error. The
' tooltip overloads load multilingual template strings once into shared fields and reuse them on
' later calls. They look up user names through typConnection.dbcConnector, format dates with
' typConnection.mlpProcessor, and fill the template's numbered markers with DoReplacements.
Imports System.Drawing.Printing
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports CentralHandlerLibrary

Imports DBConnector

Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces


Imports Multilingual
Imports DevExpress.Pdf.Native

Partial Public Class clsCommonFunctions



#Region "Validation Functions"

    ''' <summary>
    ''' Decides whether a Thai tax number is acceptable by checking only its shape: after separators
    ''' are removed it must be numeric and exactly 10 or 13 characters long.
    ''' </summary>
    Public Shared Function ValidateThaiTaxID(ByVal sTaxID As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        'Validates a Thai Tax ID Number

        Try
            Dim dTaxIDfactor(10) As Double

            ' Assigning the function name sets the return value, so each Exit Function below
            ' returns False.
            ValidateThaiTaxID = False
            If Trim(sTaxID) = "" Then
                Exit Function
            End If

            ' Spaces and hyphens are removed so grouped input such as "1-2345-67890-12-3" becomes
            ' the 13-character "1234567890123".
            sTaxID = Replace(sTaxID, " ", "")
            sTaxID = Replace(sTaxID, "-", "")

            'Check it is the number of digits only
            If Not IsNumeric(sTaxID) Then
                Exit Function
            End If

            'Run the check on length only
            If sTaxID.Length = 10 Or sTaxID.Length = 13 Then
                ' No check digit is computed; any numeric 10- or 13-character value passes here.
                Return True
            End If

            Return False

        Catch ex As Exception
            ' After an exception is logged, the function ends with the False assigned earlier.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Function
    ''' <summary>
    ''' Checks an 11-digit Australian Business Number with a weighted-sum test that must divide
    ''' evenly by 89; blank, wrong-length or non-numeric input returns False.
    ''' </summary>
    Public Shared Function ValidateABN(ByVal sABN As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        'Validates an Australian Business Number (ABN)

        Try
            Dim dNextABN As Double
            Dim dABNfactor(10) As Double
            Dim dSum As Double


            ' Sets the default return value so every early exit reports the number as invalid.
            ValidateABN = False
            If Trim(sABN) = "" Then
                Exit Function
            End If

            'First check for spaces, strip them out
            sABN = Replace(sABN, " ", "")

            'Check it is the correct length
            If sABN.Length <> 11 Then
                ' Only spaces were stripped above, so a value written with hyphens has the wrong
                ' length and is rejected here.
                Exit Function
            End If

            'Check it is the number of digits only
            If Not (IsNumeric(sABN)) Then
                Exit Function
            End If

            'Run the check
            dABNfactor(0) = 10
            ' Together with the weight of 10 set just above for the first digit, positions 1
            ' through 10 get the odd weights 1 to 19.
            dABNfactor(1) = 1
            dABNfactor(2) = 3
            dABNfactor(3) = 5
            dABNfactor(4) = 7
            dABNfactor(5) = 9
            dABNfactor(6) = 11
            dABNfactor(7) = 13
            dABNfactor(8) = 15
            dABNfactor(9) = 17
            dABNfactor(10) = 19

            ' Multiplies each digit by the weight for its position and adds it to dSum, which
            ' starts at zero. For "10000001004" the first digit becomes 0, the 1 at position 7
            ' adds 13 and the 4 at position 10 adds 4 × 19 = 76, giving 89.
            For i As Integer = 0 To sABN.Length - 1
                dNextABN = Val(sABN.Substring(i, 1))
                ' The first digit is reduced by one before it is weighted. A leading 0 is left as
                ' 0.
                If i = 0 And dNextABN <> 0 Then
                    dNextABN -= 1.0
                End If
                dSum = dSum + (dABNfactor(i) * dNextABN)
            Next

            ' A total of 89 leaves no remainder, so the example is accepted. A total of 10, as
            ' from "20000000000", leaves 10 and is rejected.
            If (dSum Mod 89) <> 0 Then
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Function

#End Region

#Region "Display Messages"

    ''' <summary>
    ''' Sets a tooltip on a "last updated" label showing who last changed a record and when. If
    ''' lblDXLastUpdated is supplied, the tooltip goes on that label and lblLastUpdated is ignored.
    ''' </summary>
    Public Shared Sub ShowLastUpdatedMessage(ByVal ttpLastUpdated As Windows.Forms.ToolTip, ByVal lUpdatedByID As Long,
            ByVal dteLastUpdated As Date, ByVal lblLastUpdated As Label, bDisplayAsEntered As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional lblDXLastUpdated As LANTAVIA_DX_Controls.LANTAVIA_DX_Label = Nothing)
        Try
            Dim sSQL As String = ""
            Dim sUpdatedBy As String = ""
            Dim sLastDate As String = ""
            Dim dvData As DataView = Nothing
            Dim toolTipString As String = String.Empty


            ' The template strings are shared fields that are fetched from the multilingual
            ' handler only while they are still empty. Later calls reuse the cached text.
            If _sLastUpdatedOnlyTooltip = "" Then
                _sLastUpdatedOnlyTooltip = typConnection.chlHandler.GetMLMessage("LastUpdatedOnly_Tooltip")
            End If


            If _sLastUpdatedEnteredOnlyTooltip = "" Then
                _sLastUpdatedEnteredOnlyTooltip = typConnection.chlHandler.GetMLMessage("LastUpdatedEnteredOnly_Tooltip")
            End If

            ' bDisplayAsEntered selects the "entered" wording of the template. Both templates
            ' receive the same two values.
            If bDisplayAsEntered Then
                toolTipString = _sLastUpdatedEnteredOnlyTooltip
            Else
                toolTipString = _sLastUpdatedOnlyTooltip
            End If

            'Get User Names for last updated if not done already
            sSQL = "SELECT ID, Username, Name from [USER] Where ID IN (" & lUpdatedByID
            sSQL += " ) "

            ' The IN list holds a single ID. The row filter below picks the matching row out of
            ' the result.
            dvData = typConnection.dbcConnector.GetDataView(sSQL)
            ' A view without a table means the query failed. The error is logged, sUpdatedBy stays
            ' empty, and the tooltip is still set from the date alone.
            If dvData.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
            Else
                dvData.RowFilter = "ID = " & lUpdatedByID

                If dvData.Count > 0 Then
                    ' The display name is preferred, and the login name is used when the Name
                    ' column is blank.
                    sUpdatedBy = dvData(0).Item("Name").ToString
                    If sUpdatedBy.Trim = "" Then sUpdatedBy = dvData(0).Item("Username").ToString
                End If
            End If

            ' The date is formatted even when it holds the default value. The year check below
            ' decides whether the text is shown at all.
            sLastDate = typConnection.mlpProcessor.FormatDate(dteLastUpdated, "DATE_AndTime")


            ' InitialDelay and AutoPopDelay are in milliseconds, so the tip appears almost
            ' immediately and stays for ten seconds.
            ttpLastUpdated.InitialDelay = 5
            ttpLastUpdated.AutoPopDelay = 10000
            If Not lblDXLastUpdated Is Nothing Then

                ' A Date that was never set has year 1. With no user ID and no real date, the
                ' tooltip is cleared rather than showing empty placeholders.
                If lUpdatedByID > 0 Or dteLastUpdated.Year > 1 Then
                    ttpLastUpdated.SetToolTip(lblDXLastUpdated, DoReplacements(toolTipString, typConnection, sUpdatedBy, sLastDate))
                Else
                    ttpLastUpdated.SetToolTip(lblDXLastUpdated, "")
                End If

            Else

                If lUpdatedByID > 0 Or dteLastUpdated.Year > 1 Then
                    ttpLastUpdated.SetToolTip(lblLastUpdated, DoReplacements(toolTipString, typConnection, sUpdatedBy, sLastDate))
                Else
                    ttpLastUpdated.SetToolTip(lblLastUpdated, "")
                End If

            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Does the same single-user lookup as the first overload but always targets a DX label, with
    ''' no fallback label.
    ''' </summary>
    Public Shared Sub ShowLastUpdatedMessage(ByVal ttpLastUpdated As Windows.Forms.ToolTip, ByVal lUpdatedByID As Long,
            ByVal dteLastUpdated As Date, ByVal lblLastUpdated As LANTAVIA_DX_Controls.LANTAVIA_DX_Label, bDisplayAsEntered As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim sSQL As String = ""
            Dim sUpdatedBy As String = ""
            Dim sLastDate As String = ""
            Dim dvData As DataView = Nothing
            Dim toolTipString As String = String.Empty


            If _sLastUpdatedOnlyTooltip = "" Then
                _sLastUpdatedOnlyTooltip = typConnection.chlHandler.GetMLMessage("LastUpdatedOnly_Tooltip")
            End If

            If _sLastUpdatedEnteredOnlyTooltip = "" Then
                _sLastUpdatedEnteredOnlyTooltip = typConnection.chlHandler.GetMLMessage("LastUpdatedEnteredOnly_Tooltip")
            End If

            If bDisplayAsEntered Then
                toolTipString = _sLastUpdatedEnteredOnlyTooltip
            Else
                toolTipString = _sLastUpdatedOnlyTooltip
            End If

            'Get User Names for last updated if not done already
            sSQL = "SELECT ID, Username, Name from [USER] Where ID IN (" & lUpdatedByID
            sSQL += " ) "

            dvData = typConnection.dbcConnector.GetDataView(sSQL)
            If dvData.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
            Else
                dvData.RowFilter = "ID = " & lUpdatedByID

                If dvData.Count > 0 Then
                    sUpdatedBy = dvData(0).Item("Name").ToString
                    If sUpdatedBy.Trim = "" Then sUpdatedBy = dvData(0).Item("Username").ToString
                End If
            End If

            sLastDate = typConnection.mlpProcessor.FormatDate(dteLastUpdated, "DATE_AndTime")

            ttpLastUpdated.InitialDelay = 5
            ttpLastUpdated.AutoPopDelay = 10000
            If lUpdatedByID > 0 Or dteLastUpdated.Year > 1 Then
                ttpLastUpdated.SetToolTip(lblLastUpdated, DoReplacements(toolTipString, typConnection, sUpdatedBy, sLastDate))
            Else
                ttpLastUpdated.SetToolTip(lblLastUpdated, "")
            End If



        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Variant for records last changed by a web user. The name is read from [WebUser], with
    ''' DisplayName taking the place of Name.
    ''' </summary>
    Public Shared Sub ShowLastUpdatedMessage(ByVal ttpLastUpdated As Windows.Forms.ToolTip, ByVal lUpdatedByID As Long,
            ByVal dteLastUpdated As Date, ByVal lblLastUpdated As LANTAVIA_DX_Controls.LANTAVIA_DX_Label, bDisplayAsEntered As Boolean, typConnection As LANTAVIA.Interfaces.IConnectionVars, bWebUser As Boolean)
        Try
            Dim sSQL As String = ""
            Dim sUpdatedBy As String = ""
            Dim sLastDate As String = ""
            Dim dvData As DataView = Nothing
            Dim toolTipString As String = String.Empty


            If _sLastUpdatedOnlyTooltip = "" Then
                _sLastUpdatedOnlyTooltip = typConnection.chlHandler.GetMLMessage("LastUpdatedOnly_Tooltip")
            End If

            If _sLastUpdatedEnteredOnlyTooltip = "" Then
                _sLastUpdatedEnteredOnlyTooltip = typConnection.chlHandler.GetMLMessage("LastUpdatedEnteredOnly_Tooltip")
            End If

            If bDisplayAsEntered Then
                toolTipString = _sLastUpdatedEnteredOnlyTooltip
            Else
                toolTipString = _sLastUpdatedOnlyTooltip
            End If

            'Get User Names for last updated if not done already
            sSQL = $"SELECT ID, UserName, DisplayName from [WebUser] Where ID = {lUpdatedByID}"

            ' Unlike the [USER] overloads, the ID is compared directly with "=" instead of an IN
            ' list.
            dvData = typConnection.dbcConnector.GetDataView(sSQL)
            If dvData.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
            Else
                dvData.RowFilter = "ID = " & lUpdatedByID

                If dvData.Count > 0 Then
                    sUpdatedBy = dvData(0).Item("DisplayName").ToString
                    If sUpdatedBy.Trim = "" Then sUpdatedBy = dvData(0).Item("Username").ToString
                End If
            End If

            ' The "Web - " prefix is added even when no row was found, so a missing user still
            ' shows as "Web - ".
            sUpdatedBy = $"Web - {sUpdatedBy}"
            sLastDate = typConnection.mlpProcessor.FormatDate(dteLastUpdated, "DATE_AndTime")

            ttpLastUpdated.InitialDelay = 5
            ttpLastUpdated.AutoPopDelay = 10000
            If lUpdatedByID > 0 Or dteLastUpdated.Year > 1 Then
                ttpLastUpdated.SetToolTip(lblLastUpdated, DoReplacements(toolTipString, typConnection, sUpdatedBy, sLastDate))
            Else
                ttpLastUpdated.SetToolTip(lblLastUpdated, "")
            End If



        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Convenience overload for a standard label. It calls the first overload with the non-entered
    ''' template and no DX label.
    ''' </summary>
    Public Shared Sub ShowLastUpdatedMessage(ByVal ttpLastUpdated As Windows.Forms.ToolTip, ByVal lUpdatedByID As Long,
            ByVal dteLastUpdated As Date, ByVal lblLastUpdated As Label, typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try
            ShowLastUpdatedMessage(ttpLastUpdated, lUpdatedByID, dteLastUpdated, lblLastUpdated, False, typConnection, Nothing)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Convenience overload for a DX label. It passes Nothing as the standard label, so the first
    ''' overload's DX branch receives the tooltip.
    ''' </summary>
    Public Shared Sub ShowLastUpdatedMessage(ByVal ttpLastUpdated As Windows.Forms.ToolTip, ByVal lUpdatedByID As Long,
        ByVal dteLastUpdated As Date, ByVal lblLastUpdated As LANTAVIA_DX_Controls.LANTAVIA_DX_Label, typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try
            ShowLastUpdatedMessage(ttpLastUpdated, lUpdatedByID, dteLastUpdated, Nothing, False, typConnection, lblLastUpdated)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a four-value tooltip covering who entered the record and when, and who last updated
    ''' it and when. If both labels are given, the DX label takes priority.
    ''' </summary>
    Public Shared Sub ShowLastUpdatedMessage(ByVal ttpLastUpdated As Windows.Forms.ToolTip, ByVal lEnteredByID As Long, ByVal lUpdatedByID As Long,
           ByVal dteEnteredDate As Date, dteLastUpdated As Date, ByVal lblLastUpdated As Label, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional lblDXLastUpdated As LANTAVIA_DX_Controls.LANTAVIA_DX_Label = Nothing)
        ' This method populates the 'Last Updated' label on the forms
        ' according to the LANTAVIA standard design guidelines.
        ' It does so by using the appropriate data from the corresponding parameters


        Try
            Dim sSQL As String = String.Empty
            Dim sEnteredBy As String = String.Empty
            Dim sUpdatedBy As String = String.Empty
            Dim sEnteredDate As String = String.Empty
            Dim sUploadDate As String = String.Empty
            Dim dvData As DataView = Nothing

            ' Uses a separate cached template from the single-user overloads because this one
            ' carries four markers instead of two.
            If _sLastUpdatedTooltip = "" Then
                _sLastUpdatedTooltip = typConnection.chlHandler.GetMLMessage("LastUpdated_Tooltip")
            End If


            'Get User Names for entered, last updated, authorised, uploaded if not done already
            sSQL = "SELECT ID, Username, Name from [USER] Where ID IN (" & lEnteredByID
            ' Both IDs are fetched in one query. If the same user entered and updated the record,
            ' only one row comes back, and both filters below still find it.
            sSQL = sSQL & "  , " & lUpdatedByID
            sSQL += " ) "

            dvData = typConnection.dbcConnector.GetDataView(sSQL)
            If dvData.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
            Else

                ' The shared view is filtered once per role. Reassigning RowFilter replaces the
                ' previous filter rather than narrowing it.
                dvData.RowFilter = "ID = " & lEnteredByID
                If dvData.Count > 0 Then
                    sEnteredBy = dvData(0).Item("Name").ToString
                    If sEnteredBy.Trim = "" Then sEnteredBy = dvData(0).Item("Username").ToString
                End If

                dvData.RowFilter = "ID = " & lUpdatedByID
                If dvData.Count > 0 Then
                    sUpdatedBy = dvData(0).Item("Name").ToString
                    If sUpdatedBy.Trim = "" Then sUpdatedBy = dvData(0).Item("Username").ToString
                End If

            End If

            ' Unset dates stay as empty strings, so their markers are replaced with nothing.
            If dteEnteredDate.Year > 1 Then
                sEnteredDate = typConnection.mlpProcessor.FormatDate(dteEnteredDate, "DATE_AndTime")
            End If

            If dteLastUpdated.Year > 1 Then
                sUploadDate = typConnection.mlpProcessor.FormatDate(dteLastUpdated, "DATE_AndTime")
            End If

            ttpLastUpdated.InitialDelay = 5
            ttpLastUpdated.AutoPopDelay = 10000
            If Not lblDXLastUpdated Is Nothing Then
                If lEnteredByID > 0 Or lUpdatedByID > 0 Or dteEnteredDate.Year > 1 Or dteLastUpdated.Year > 1 Then
                    ' Marker order is fixed: %V1% entered by, %V2% entered date, %V3% updated by,
                    ' %V4% updated date.
                    ttpLastUpdated.SetToolTip(lblDXLastUpdated, DoReplacements(_sLastUpdatedTooltip, typConnection, sEnteredBy, sEnteredDate, sUpdatedBy, sUploadDate))
                Else
                    ttpLastUpdated.SetToolTip(lblDXLastUpdated, "")
                End If
            Else
                If lEnteredByID > 0 Or lUpdatedByID > 0 Or dteEnteredDate.Year > 1 Or dteLastUpdated.Year > 1 Then
                    ttpLastUpdated.SetToolTip(lblLastUpdated, DoReplacements(_sLastUpdatedTooltip, typConnection, sEnteredBy, sEnteredDate, sUpdatedBy, sUploadDate))
                Else
                    ttpLastUpdated.SetToolTip(lblLastUpdated, "")
                End If
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            'Do not throw the error, just log it.
        End Try

    End Sub

    ''' <summary>
    ''' Same four-value tooltip as the previous overload, but each role can come from [USER] or
    ''' [WebUser] depending on its flag.
    ''' </summary>
    Public Shared Sub ShowLastUpdatedMessage(ByVal ttpLastUpdated As Windows.Forms.ToolTip, ByVal lEnteredByID As Long, ByVal lUpdatedByID As Long,
        ByVal dteEnteredDate As Date, dteLastUpdated As Date, ByVal lblLastUpdated As LANTAVIA_DX_Controls.LANTAVIA_DX_Label, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal bEnteredIsWebUser As Boolean = False, Optional ByVal bLastUserIsWebUser As Boolean = False)
        ' This method populates the 'Last Updated' label on the forms
        ' according to the LANTAVIA standard design guidelines.
        ' It does so by using the appropriate data from the corresponding parameters

        Try
            Dim sSQL As String = String.Empty
            Dim sEnteredBy As String = String.Empty
            Dim sUpdatedBy As String = String.Empty
            Dim sEnteredDate As String = String.Empty
            Dim sUploadDate As String = String.Empty
            Dim dvData As DataView = Nothing

            If _sLastUpdatedTooltip = "" Then
                _sLastUpdatedTooltip = typConnection.chlHandler.GetMLMessage("LastUpdated_Tooltip")
            End If

            ' The query depends on the web flags. Internal users are read from [USER] and web
            ' users from [WebUser]. When both tables are needed the two results are unioned.
            If Not bLastUserIsWebUser OrElse Not bEnteredIsWebUser Then
                'Get User Names for entered, last updated, authorised, uploaded if not done already
                sSQL = "SELECT ID, Username, Name, 0 AS IsWeb from [USER] Where ID IN ("
                ' The [USER] part is built unless both flags are set. Its IN list holds only the
                ' IDs whose flag is off, and the comma is added only when both IDs go into this
                ' list.
                If Not bEnteredIsWebUser Then
                    sSQL = sSQL & lEnteredByID
                    If Not bLastUserIsWebUser Then sSQL += ", "
                End If
                If Not bLastUserIsWebUser Then
                    sSQL = sSQL & lUpdatedByID
                End If
                sSQL += " ) "

            End If

            ' For a record entered by internal user 5 and updated by web user 9, this produces
            ' "... [USER] Where ID IN (5 ) UNION ALL SELECT ... [WebUser] Where ID IN(9)". When
            ' both flags are set, only the [WebUser] part is built.
            If bEnteredIsWebUser OrElse bLastUserIsWebUser Then
                If sSQL <> String.Empty Then
                    sSQL += "UNION ALL "
                End If
                sSQL = sSQL & "SELECT ID, Username, DisplayName AS Name, 1 AS IsWeb from [WebUser] Where ID IN("
                If bEnteredIsWebUser Then
                    sSQL = sSQL & lEnteredByID
                    If bLastUserIsWebUser Then sSQL += ", "
                End If
                If bLastUserIsWebUser Then
                    sSQL = sSQL & lUpdatedByID
                End If
                sSQL += ")"
            End If

            dvData = typConnection.dbcConnector.GetDataView(sSQL)
            If dvData.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
            Else

                ' The IsWeb constant added in each SELECT separates the two tables. If internal
                ' user 5 and web user 5 both appear, filtering on IsWeb as well as ID picks the
                ' row from the right table.
                dvData.RowFilter = "ID = " & lEnteredByID & " AND IsWeb = " & If(bEnteredIsWebUser, 1, 0)
                If dvData.Count > 0 Then
                    sEnteredBy = dvData(0).Item("Name").ToString
                    If sEnteredBy.Trim = "" Then sEnteredBy = dvData(0).Item("Username").ToString
                    ' Web users are marked with a "Web - " prefix, and only when a matching row
                    ' was found.
                    If bEnteredIsWebUser Then
                        sEnteredBy = $"Web - {sEnteredBy}"
                    End If
                End If

                dvData.RowFilter = "ID = " & lUpdatedByID & " AND IsWeb = " & If(bLastUserIsWebUser, 1, 0)
                If dvData.Count > 0 Then
                    sUpdatedBy = dvData(0).Item("Name").ToString
                    If sUpdatedBy.Trim = "" Then sUpdatedBy = dvData(0).Item("Username").ToString
                    If bLastUserIsWebUser Then
                        sUpdatedBy = $"Web - {sUpdatedBy}"
                    End If
                End If

            End If

            If dteEnteredDate.Year > 1 Then
                sEnteredDate = typConnection.mlpProcessor.FormatDate(dteEnteredDate, "DATE_AndTime")
            End If

            If dteLastUpdated.Year > 1 Then
                sUploadDate = typConnection.mlpProcessor.FormatDate(dteLastUpdated, "DATE_AndTime")
            End If

            ttpLastUpdated.InitialDelay = 5
            ttpLastUpdated.AutoPopDelay = 10000
            ' The tooltip is shown if any ID is positive or any date has been set. Otherwise it is
            ' cleared.
            If lEnteredByID > 0 Or lUpdatedByID > 0 Or dteEnteredDate.Year > 1 Or dteLastUpdated.Year > 1 Then
                ttpLastUpdated.SetToolTip(lblLastUpdated, DoReplacements(_sLastUpdatedTooltip, typConnection, sEnteredBy, sEnteredDate, sUpdatedBy, sUploadDate))
            Else
                ttpLastUpdated.SetToolTip(lblLastUpdated, "")
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            'Do not throw the error, just log it.
        End Try

    End Sub

    ''' <summary>
    ''' Replaces numbered markers %V1%, %V2% and so on in sMessage with the values passed, in the
    ''' order they are given.
    ''' </summary>
    Public Shared Function DoReplacements(ByVal sMessage As String, typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal ParamArray sVariableData() As String) As String

        ' %V1% indicates a variable is stored as actual data

        Dim sMessageFinal As String = ""

        Try
            sMessageFinal = sMessage

            ' Value i goes into marker %V(i+1)%. For "By %V1% on %V2%" with values "Sam" and
            ' "today", the result is "By Sam on today". Markers without a matching value are left
            ' in the text.
            For i As Integer = 0 To sVariableData.Length - 1
                ' Enter data in place of the on screen marker
                sMessageFinal = sMessageFinal.Replace("%V" & i + 1 & "%", sVariableData(i))
            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try

        ' If an exception occurs part-way through, the message is returned with only the
        ' replacements made so far.
        Return sMessageFinal

    End Function


#End Region


#Region "Report Functions"


    ''' <summary>
    ''' Reports whether the Param row with the given name has a LastUpdated later than dteDate.
    ''' Whenever the answer is uncertain, it returns True.
    ''' </summary>
    Public Shared Function IsUpdatedSince(ByVal dteDate As Date, ByVal sParamName As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim dsData As DataSet

            ' True is the default, so a dteDate that was never set (year 1) counts as "updated".
            IsUpdatedSince = True
            If dteDate.Year = 1 Then
                Exit Function
            End If


            ' TOP 1 is enough because only the existence of a newer row matters. The name and date
            ' are passed through the connector's Str2SQL and Date2SQL before being added to the
            ' text.
            sSQL = "SELECT TOP 1 ID FROM Param WHERE Param = "
            sSQL += typConnection.dbcConnector.Str2SQL(sParamName)
            sSQL = sSQL & " AND Lastupdated > " & typConnection.dbcConnector.Date2SQL(dteDate)
            sSQL += " ORDER BY LastUpdated DESC"


            dsData = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty returns a three-way result. A lookup error and a non-empty result
            ' (False) both give True, and only a confirmed empty result gives False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)

                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
                    Return True

                Case LANTAVIA.Enums.TrueFalseErrorType.False
                    Return True

                Case Else
                    Return False
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
            Return True
        End Try

    End Function


    ''' <summary>
    ''' Wraps a value in double quotes for delimited output and doubles any quotes inside it.
    ''' </summary>
    Public Shared Function CommaDelimited(sString As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        'this will convert a string into quoted string, replacing any interim quotes with two quotes.

        Try
            If IsNothing(sString) Then sString = ""
            ' He said "hi" becomes "He said ""hi""". A Nothing value was turned into an empty
            ' string above, so it comes out as two quote characters.
            Return """" & sString.Replace("""", """""") & """"

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Function


#End Region


#Region "Split String"
    ''' <summary>
    ''' Removes leading and trailing whitespace and any trailing CR/LF pairs from a string.
    ''' </summary>
    Public Shared Function StripTrailingEnter(ByVal sValue As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String


        Try
            ' In Visual Basic, Nothing compares equal to "", so a Nothing argument is returned as
            ' Nothing here.
            If sValue = "" Then Return sValue

            'lets remove all trailing enter commands.
            sValue = sValue.Trim
            ' Trim runs again after each pair is removed, so whitespace between stacked line
            ' breaks is removed as well.
            Do While sValue.EndsWith(vbCrLf)
                sValue = sValue.Substring(0, sValue.Length - 2)
                sValue = sValue.Trim
            Loop

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sValue


    End Function


    ''' <summary>
    ''' Deletes bracketed text from a string and trims the result. An empty or Nothing input returns
    ''' String.Empty.
    ''' </summary>
    Public Shared Function StripTextInBrackets(sValue As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sReturn As String = String.Empty
        ' The pattern is greedy and does not span line breaks. It removes everything from the
        ' first "(" to the last ")" on a line, so "Box (red) and (blue) lid" becomes "Box  lid"
        ' with the inner double space kept. A "(" with no closing ")" is left untouched.
        Dim sPattern As String = "\(.*\)"


        Try
            'lets remove everything between brackets.
            If sValue = String.Empty Then Return sReturn

            Dim regex As New Text.RegularExpressions.Regex(sPattern)

            sReturn = regex.Replace(sValue, "").Trim

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sReturn


    End Function
#End Region


    ''' <summary>
    ''' Shows a folder picker that starts at sDefaultPath and returns the chosen path.
    ''' </summary>
    Public Shared Function GetBrowseFolderPath(typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional sDefaultPath As String = "",
                                               Optional frmDialogParent As Form = Nothing,
                                               Optional sDescription As String = "") As String

        Dim sFolder As String = ""

        Try
            Dim folderBro = New FolderBrowserDialog
            folderBro.SelectedPath = sDefaultPath
            folderBro.Description = sDescription
            ' If the user cancels or the dialog fails, the empty string set above is returned.
            If folderBro.ShowDialog(frmDialogParent) = DialogResult.OK Then
                sFolder = folderBro.SelectedPath
            End If
            folderBro = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sFolder

    End Function


End Class
