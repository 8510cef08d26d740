Imports DBStructure.Lib.Tables
Imports System
Imports System.Data

Imports LANTAVIA.Enums
Imports Microsoft.VisualBasic.FileIO
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Collections.Generic
Imports AdvancedTextBox

Imports System.Net.Mail
Imports DevExpress.XtraEditors
Imports System.Text
Imports LANTAVIA_DX_Controls
Imports System.Collections.Concurrent
Imports CommonLibrary.clsLogSystem
Imports CommonLibrary.Enums
Imports DBStructure.Lib.Enums

Partial Public Class clsCommonFunctions
    ''' <summary>Verschiebt eine Datei in einen Zielordner und der Pfad wird erstellt, falls er nicht existiert</summary>
    ''' <param name="sSourcePath">Quellpfad</param>
    ''' <param name="sTargetPath">Zielpfad</param>
    ''' <param name="sOldFilename">Alter Name der Datei</param>
    ''' <param name="sNewFileName">Neuer Name der Datei (bei nur verschieben: alter Name einsetzen)</param>
    ''' <param name="bIgnoreError">Fehlermeldung unterdrücken</param>
    Public Shared Function MoveFile(sSourcePath As String, sTargetPath As String, sOldFilename As String, sNewFileName As String, typConnection As clsConnectionVars, Optional bIgnoreError As Boolean = False) As Boolean
        ' Stays False on any failure. It becomes True only after the move has completed.
        MoveFile = False

        Try
            If Not System.IO.Directory.Exists(sTargetPath) Then System.IO.Directory.CreateDirectory(sTargetPath)

            ' File.Move throws when the target file exists, so an existing file with the new name
            ' is deleted first, provided the source exists and is a different file. Passing the old
            ' name as sNewFileName just moves the file.
            If System.IO.File.Exists(System.IO.Path.Combine(sTargetPath, sNewFileName)) AndAlso System.IO.File.Exists(System.IO.Path.Combine(sSourcePath, sOldFilename)) AndAlso Not String.Equals(System.IO.Path.GetFullPath(System.IO.Path.Combine(sSourcePath, sOldFilename)), System.IO.Path.GetFullPath(System.IO.Path.Combine(sTargetPath, sNewFileName)), StringComparison.OrdinalIgnoreCase) Then System.IO.File.Delete(System.IO.Path.Combine(sTargetPath, sNewFileName))

            System.IO.File.Move(System.IO.Path.Combine(sSourcePath, sOldFilename), System.IO.Path.Combine(sTargetPath, sNewFileName))

            MoveFile = True
        Catch ex As Exception
            ' With bIgnoreError the failure is reported only through the False result.
            If bIgnoreError = False Then typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Parse ein Datum als String in ein Datum
    ''' Datumsstring muss gemäß akzeptiertem Flagfield Date Format (Einstellung des Kunden, welches Datums Format er verwendet)
    ''' Englisch: formatiert
    ''' Deutsch unterschiedliches Datums-Format
    ''' </summary>
    ''' <param name="sDateValue">Datumsstring</param>
    Public Shared Function ParseDate(sDateValue As String, typConnection As IConnectionVars, Optional sDateFormat As String = "") As Date
        Try
            ' An empty string, or any parse failure caught below, returns the default Date value.
            If sDateValue = "" Then Exit Function

            If sDateFormat = "" Then
                ParseDate = Date.Parse(sDateValue, typConnection.chlHandler.Language.CurrentCulture)
            Else
                ' With a format, the string must match it exactly, independent of the user's
                ' culture. Without a format, the connection's current culture decides.
                ParseDate = Date.ParseExact(sDateValue, sDateFormat, Globalization.CultureInfo.InvariantCulture)
            End If
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    '''     Über die Definitionen in der Paramtertabel Form_Modifier, die zum aktuellem Context passen bzw. keinen Context haben, 
    '''     wird überprüft ob es für Controls auf dem Formular spezielle Einstellungen bezügilch Enabled oder Visible gibt.
    ''' </summary>
    ''' <param name="frm">Wenn nicht angegeben, dann wird das topmost offene Form genommen</param>
    Public Shared Function ApplyFormModifiers(typConnection As IConnectionVars, frm As System.Windows.Forms.Form, Optional eContext As EFormModifierContext = Nothing) As Object
        ' Single quotes are doubled so the form name can sit inside an SQL string literal.
        Dim sWhere As String = " TextField1 = '" & frm.Name.Replace("'", "''") & "'"
        Dim lID As Long = clsParamVar.GetID(typConnection, "FORM_MODIFIER_CONTEXT", eContext, ReturnTypes.NumField1, False)

        ' Only entries stored for this context's ID apply.
        sWhere = sWhere & " AND NumField1 = " & lID.ToString
        ' The function never assigns a result, so it always returns Nothing.
        For Each par As cls_Param In clsParamVar.GetParamList_Condition(typConnection, "FORM_MODIFIER", sWhere)
            Dim ctl As System.Windows.Forms.Control = GetControlByName(frm, par.TextField2)

            If ctl Is Nothing Then
                ' A name that is not on the form is only logged. The remaining entries are still
                ' applied.
                DebugWriteline("Control " & par.TextField2 & " not found on form " & frm.Name)
            Else
                ' A zero flag keeps the control visible or enabled. Any other value hides or
                ' disables it.
                ctl.Visible = par.FlagField1 = 0
                ctl.Enabled = par.FlagField2 = 0
            End If
        Next
    End Function


    ''' <summary>
    ''' Get a Control based on name
    ''' </summary>
    ''' <param name="objObject">
    ''' Generic
    ''' For    Me, Forms,GroupBox    use controls
    ''' For Usercontrol, Tabcontrol  use Tabpages
    ''' </param>
    ''' <param name="sControlName">Name of the control to be found and returned</param>
    Public Shared Function GetControlByName(objObject As Object, sControlName As String) As System.Windows.Forms.Control
        Dim temp As System.Windows.Forms.Control = Nothing
        ' Depth-first search in Controls order: the first match found in a child's subtree wins
        ' over later siblings. objObject is accessed late-bound, so it only needs a Controls
        ' collection.
        For Each item As System.Windows.Forms.Control In objObject.Controls
            If item.Name = sControlName Then
                temp = item
            Else
                temp = GetControlByName(item, sControlName)
            End If
            If temp IsNot Nothing Then
                Return temp
            End If
        Next
        Return Nothing
    End Function

    '**************************************************************************
    'Liefert Version wie folgt zurueck: Major.Minor.Build
    '**************************************************************************
    Public Shared Function GetVersionString() As String
        GetVersionString = ""
        Try
            ' A version with fewer than two parts leaves an empty string.
            Dim arrVersion As String() = Application.ProductVersion.Split(".")
            GetVersionString = arrVersion(0)
            GetVersionString = GetVersionString & "." & Double.Parse(arrVersion(1)).ToString("00")
            ' The result is built step by step, so a failure in a later part returns the parts
            ' already built. For example, a ProductVersion of "8.2.15" gives "8.02.015". With only
            ' two parts the result is "8.02".
            GetVersionString = GetVersionString & "." & Double.Parse(arrVersion(2)).ToString("000")
        Catch ex As Exception

        End Try
    End Function

    '**************************************************************************
    'Hole Kalenderdatum mit Uhrzeit ohne Sekunden
    '**************************************************************************
    Public Shared Function GetCalendarDateAndTime(dtpCalendar As DateTimePicker, typConnection As IConnectionVars) As Date
        Try
            GetCalendarDateAndTime = dtpCalendar.Value

            ' Strips seconds and milliseconds. For example, 10:15:42.300 becomes 10:15:00.000.
            GetCalendarDateAndTime = GetCalendarDateAndTime.AddSeconds(GetCalendarDateAndTime.Second * -1)
            GetCalendarDateAndTime = GetCalendarDateAndTime.AddMilliseconds(GetCalendarDateAndTime.Millisecond * -1)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Sub SetControlPosition(ByRef ctlLastControl As Control, ctlCurrentControl As Control, typConnection As IConnectionVars, Optional ByVal lblCurrentLabel As LANTAVIA_DX_Controls.LANTAVIA_DX_Label = Nothing, Optional ByVal iSpacing As Integer = 3)
        Try
            If IsControlVisible(ctlCurrentControl, typConnection) Then
                ' ctlLastControl is ByRef and advances only when the current control is visible,
                ' so hidden controls take no space. For example, last Top 10, Height 20 and the
                ' default spacing 3 give Top 33.
                ctlCurrentControl.Top = ctlLastControl.Top + ctlLastControl.Height + iSpacing

                ' The label and the browse button of an AdvancedTextBox are kept on the same Top
                ' as their control.
                If lblCurrentLabel IsNot Nothing Then lblCurrentLabel.Top = ctlCurrentControl.Top

                If TypeOf ctlCurrentControl Is AdvancedTextBox.AdvancedTextBox Then
                    If DirectCast(ctlCurrentControl, AdvancedTextBox.AdvancedTextBox).BrowseButton IsNot Nothing Then DirectCast(ctlCurrentControl, AdvancedTextBox.AdvancedTextBox).BrowseButton.Top = ctlCurrentControl.Top
                End If

                ctlLastControl = ctlCurrentControl
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Bei einer RadioButtongruppe kommt es vor, dass zum Programmteil der Status "AutoCheck" auf False gesetzt wird. 
    ''' In diesem Fall werden alle Positionen dieser Gruppe änderbar. 
    '''Setze dann immer den Wert über die Programmoberfläche!
    ''' </summary>
    ''' <param name="rdoRadioButton">Der RadioButtonstatus, der gesetzt werden soll</param>
    ''' <param name="bValue">der Status, der gesetzt werden soll.</param>
    Public Shared Sub SetRadioButtonValue(rdoRadioButton As RadioButton, bValue As Boolean, typConnection As IConnectionVars)
        Try
            Dim dicControls As New Dictionary(Of Control, Boolean)
            ' Setting Checked on a WinForms RadioButton unchecks its siblings in the same
            ' container only while AutoCheck is True, so every sibling is switched to True first.
            ' The original values are kept here, keyed by control, and restored below. The Parent
            ' must not be Nothing.
            For Each ctl As Control In rdoRadioButton.Parent.Controls
                If TypeOf ctl Is RadioButton Then
                    dicControls.Add(ctl, DirectCast(ctl, RadioButton).AutoCheck)
                    DirectCast(ctl, RadioButton).AutoCheck = True
                End If
            Next

            rdoRadioButton.AutoCheck = True
            rdoRadioButton.Checked = bValue

            ' Restores each sibling's original AutoCheck, including the target button itself,
            ' which is also among the Parent's controls.
            For Each ctl As Control In rdoRadioButton.Parent.Controls
                If TypeOf ctl Is RadioButton Then
                    DirectCast(ctl, RadioButton).AutoCheck = dicControls(ctl)
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Bei einer RadioButtongruppe kommt es vor, dass zum Programmteil der Status "AutoCheck" auf False gesetzt wird. 
    ''' In diesem Fall werden alle Positionen dieser Gruppe änderbar. 
    '''Setze dann immer den Wert über die Programmoberfläche!
    ''' </summary>
    ''' <param name="rdoRadioButton">Der RadioButtonstatus, der gesetzt werden soll</param>
    ''' <param name="bValue">der Status, der gesetzt werden soll.</param>
    Public Shared Sub SetRadioButtonValue(rdoRadioButton As LANTAVIA_DX_RadioButton, bValue As Boolean, typConnection As IConnectionVars)
        Try
            Dim dicControls As New Dictionary(Of Control, Boolean)
            ' Same pattern as the WinForms overload: all sibling LANTAVIA_DX_RadioButtons get AutoCheck
            ' True so that checking one clears the others, then the stored values are put back.
            For Each ctl As Control In rdoRadioButton.Parent.Controls
                If TypeOf ctl Is LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton Then
                    dicControls.Add(ctl, DirectCast(ctl, LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton).AutoCheck)
                    DirectCast(ctl, LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton).AutoCheck = True
                End If
            Next

            rdoRadioButton.AutoCheck = True
            ' The cast selects the Checked member of CheckEdit rather than any same-named member
            ' the derived type may declare.
            DirectCast(rdoRadioButton, CheckEdit).Checked = bValue

            For Each ctl As Control In rdoRadioButton.Parent.Controls
                If TypeOf ctl Is LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton Then
                    DirectCast(ctl, LANTAVIA_DX_Controls.LANTAVIA_DX_RadioButton).AutoCheck = dicControls(ctl)
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Erstellt einen String der für eine CSV Datei verwendet werden kann. Dies können Fields oder Properties sein
    ''' </summary>
    ''' <param name="sSeparator">Das Separator-Zeichen für den CSV-Export</param>
    ''' <param name="bExportHeader"> Gibt an ob die Header-Zeile (Feld/Property-Name) in die CSV-Datei geschrieben werden soll</param>
    ''' <param name="bOutputDescriptions">Gibt an if die Descriptions als weitere Zeile in das CSV Format geschrieben werden sollen</param>
    ''' <typeparam name="T">Die Objekte die in den CSV String übertragen werden sollen</typeparam>
    ''' <returns>Einen CSV-Formatierten String</returns>
    Public Shared Function ConvertListToCSV(Of T)(ByVal sSeparator As String, ieObjects As IEnumerable(Of T), typConnection As IConnectionVars, ByVal bExportHeader As Boolean, Optional bOutputDescriptions As Boolean = False) As String
        ' Returns Nothing on error, after the handler has been called.
        ConvertListToCSV = Nothing

        Try
            Dim lst As New List(Of System.Reflection.MemberInfo)
            'Die Properties und Fields der Klasse herausholen
            lst.AddRange(GetType(T).GetProperties())
            lst.AddRange(GetType(T).GetFields())


            'Die Namen der Properties holen als ersten Zeilen Inhalt
            Dim sHeader As String = String.Join(sSeparator, lst.Where(Function(f) Not f.Name.StartsWith("_")).Select(Function(f) f.Name).ToList())
            Dim sbResult As New Text.StringBuilder()

            'Erste Zeile mit den Namen generieren und in string schreiben
            If bExportHeader Then sbResult.AppendLine(sHeader)

            'Descriptions
            If bOutputDescriptions Then
                Dim lstDescriptions As New List(Of String)
                Dim customAttribute As cls_LANTAVIADescriptor

                For Each memberInfo As Reflection.MemberInfo In lst
                    If Not memberInfo.Name.StartsWith("_") Then
                        customAttribute = Nothing
                        'Check for custom attribute
                        'If Property
                        If TypeOf memberInfo Is System.Reflection.PropertyInfo Then
                            customAttribute = DirectCast(Reflection.CustomAttributeExtensions.GetCustomAttribute(memberInfo, GetType(cls_LANTAVIADescriptor)), cls_LANTAVIADescriptor)
                        Else
                            customAttribute = DirectCast(Reflection.CustomAttributeExtensions.GetCustomAttribute(memberInfo, GetType(cls_LANTAVIADescriptor)), cls_LANTAVIADescriptor)
                        End If

                        ' Members without a cls_LANTAVIADescriptor get an empty cell so that the later
                        ' descriptions stay in their columns.
                        If customAttribute IsNot Nothing Then
                            lstDescriptions.Add("""" & customAttribute.Description & """")
                        Else
                            lstDescriptions.Add("")
                        End If
                    End If
                Next

                sbResult.AppendLine(String.Join(sSeparator, lstDescriptions))
            End If

            'Die einzelnen Row mit Values füllen
            For Each obj In ieObjects
                sbResult.AppendLine(ConvertListToCSV_FieldsProperties(sSeparator, lst, obj))
            Next

            Return sbResult.ToString()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Erstellt ein CSV-Attachment aus Objekten
    ''' </summary>
    Public Shared Function ConvertListToCSVAttachment(Of T)(ByVal sSeparator As String, ieObjects As IEnumerable(Of T), typConnection As IConnectionVars, ByVal bExportHeader As Boolean, sFileName As String) As Attachment
        ConvertListToCSVAttachment = Nothing

        Try
            ' Descriptions are never included in the attachment.
            Dim sContent As String = ConvertListToCSV(Of T)(sSeparator, ieObjects, typConnection, bExportHeader, False)

            ' Encoding.UTF8 keeps characters outside ASCII, such as umlauts.
            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(sContent)

            ' The stream is not disposed here because the attachment reads from it when it is
            ' sent.
            Dim stream As New System.IO.MemoryStream(data)
            ConvertListToCSVAttachment = New Attachment(stream, New System.Net.Mime.ContentType("text/csv") With {.CharSet = "utf-8"}) With {.Name = sFileName}
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Erstellt einen String der für eine CSV Datei verwendet werden kann. Dies können mehrere verschiedene Objekte sein
    ''' </summary>
    ''' <typeparam name="T">Generischer Typ</typeparam>
    ''' <param name="sSeparator">Das Separator-Zeichen für den CSV-Export</param>
    Public Shared Function ConvertListToCSV_MultipleObjectTypes(Of T)(ByVal sSeparator As String, ieObjects As IEnumerable(Of T), typConnection As IConnectionVars) As String
        ConvertListToCSV_MultipleObjectTypes = ""

        Try
            Dim result As New Text.StringBuilder()
            For Each obj As Object In ieObjects
                Dim sSep As String = ""
                ' Uses each object's runtime type, so rows can differ in column count and order.
                ' No header is written. A Nothing value leaves an empty cell.
                For Each pInfo As System.Reflection.PropertyInfo In obj.GetType().GetProperties()
                    result.Append(sSep)
                    result.Append(pInfo.GetValue(obj))
                    sSep = sSeparator
                Next
                result.AppendLine("")
            Next

            Return result.ToString()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Erstellt eine CSV Zeile für die Daten für ein einzelnes Objekt
    ''' </summary>
    ''' <param name="sSeparator">Das Separator-Zeichen für den CSV-Export</param>
    Private Shared Function ConvertListToCSV_FieldsProperties(ByVal sSeparator As String, lstMemberInfo As List(Of System.Reflection.MemberInfo), obj As Object) As String
        Dim sbResult As New Text.StringBuilder()

        For Each pi As System.Reflection.MemberInfo In lstMemberInfo.Where(Function(f) Not f.Name.StartsWith("_"))
            If sbResult.Length > 0 Then
                sbResult.Append(sSeparator)
            End If

            ' Fields and properties are read through their own reflection types. A Nothing value
            ' adds no text.
            Dim value As Object = If(pi.MemberType = System.Reflection.MemberTypes.Field, DirectCast(pi, System.Reflection.FieldInfo).GetValue(obj), DirectCast(pi, System.Reflection.PropertyInfo).GetValue(obj))

            If value IsNot Nothing Then
                sbResult.Append(value.ToString())
            End If
        Next

        Return sbResult.ToString()
    End Function

    ''' <summary>
    '''Wandelt ein generisches Objekt in ein Datatable um
    ''' </summary>
    ''' <param name="lst">das zu wandelnde Objekt</param>
    ''' <typeparam name="T">der Typ eines Elementes der Liste</typeparam>
    Public Shared Function ConvertListToDataTable(Of T)(lst As IList(Of T), typConnection As IConnectionVars) As DataTable
        ' Returns Nothing on error.
        ConvertListToDataTable = Nothing

        Try
            Dim dtResult As New DataTable()
            'Spalten erstellen
            Dim aryFields = GetType(T).GetFields()
            For Each field In aryFields
                dtResult.Columns.Add(field.Name, field.FieldType)
            Next

            'Jedes Element in Datenzeile wandeln
            For Each parm In lst
                Dim rowParam = dtResult.NewRow()
                For Each fld In aryFields
                    rowParam(fld.Name) = fld.GetValue(parm)
                Next
                dtResult.Rows.Add(rowParam)
            Next

            Return dtResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Lädt einen definierten Pfad in einen Datatable
    ''' </summary>
    ''' <param name="sFilename">Das Ausgabeformat definiert durch die Objekte</param>
    ''' <param name="sDelimiter">Der Delimiter der das Format trennt</param>
    ''' <typeparam name="T">Die Klasse die aus der CSV-Datei geladen werden soll</typeparam>
    ''' <returns>Gefüllte Liste mit den Objekten</returns>
    Public Shared Function ConvertCSVToList(Of T)(sDelimiter As String, sFilename As String, typConnection As IConnectionVars) As List(Of T)
        ConvertCSVToList = New List(Of T)
        Try
            ' On error an empty list is returned, not Nothing.
            Return ConvertDataTableToList(Of T)(LoadFileIntoDataTable(sFilename, sDelimiter, typConnection), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return New List(Of T)
        End Try
    End Function

    ''' <summary>
    ''' Lädt einen definierten Pfad in einen Datatable (keinn Header vorhanden)
    ''' </summary>
    ''' <param name="sFilename">Das Ausgabeformat definiert durch die Objekte</param>
    ''' <param name="sDelimiter">Der Delimiter der das Format trennt</param>
    ''' <typeparam name="T">Die Klasse die aus der CSV-Datei geladen werden soll</typeparam>
    ''' <returns>Gefüllte Liste mit den Objekten</returns>
    Public Shared Function ConvertCSVToList_NoHeader(Of T)(sDelimiter As String, sFilename As String, typConnection As IConnectionVars) As List(Of T)
        ' Unlike ConvertCSVToList, this returns Nothing on error.
        ConvertCSVToList_NoHeader = Nothing
        Try
            Dim lst As New List(Of T)
            Dim dt As DataTable = LoadFileIntoDataTable_NoHeader(Of T)(sFilename, sDelimiter, typConnection)
            For Each drow As DataRow In dt.Rows
                Dim itmObjectItem = ConvertDataRowToType(Of T)(drow, typConnection)
                lst.Add(itmObjectItem)
            Next
            Return lst
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Konvertiert eine Datatableinhalt in eine Liste von Objekten
    ''' </summary>
    Private Shared Function ConvertDataRowToType(Of T)(dr As DataRow, typConnection As IConnectionVars) As T
        ConvertDataRowToType = Nothing
        Try
            ' T needs a public parameterless constructor.
            Dim parm As T = Activator.CreateInstance(Of T)()
            For Each dc As DataColumn In dr.Table.Columns
                For Each pr As Reflection.PropertyInfo In GetType(T).GetProperties()
                    ' Matching ignores case and the spaces in the column name. For example, column
                    ' "Order No" fills property "OrderNo". Empty cells are skipped, so the
                    ' property keeps its default. When two columns match the same property, the
                    ' later column wins.
                    If pr.Name.ToLower() = dc.ColumnName.ToLower.Replace(" ", "") AndAlso dr(dc.ColumnName).ToString <> "" Then
                        Select Case pr.PropertyType.Name
                            Case "Int16"
                                pr.SetValue(parm, Convert.ToInt16(gcmlFunction.GetValue(dr(dc.ColumnName).ToString, 0)))
                            Case "Int32"
                                pr.SetValue(parm, Convert.ToInt32(gcmlFunction.GetValue(dr(dc.ColumnName).ToString, 0)))
                            Case "Int64"
                                pr.SetValue(parm, Convert.ToInt64(gcmlFunction.GetValue(dr(dc.ColumnName).ToString, 0)))
                            Case "Decimal"
                                pr.SetValue(parm, gcmlFunction.GetValue(dr(dc.ColumnName).ToString, 6))
                            Case "Double", "Single"
                                pr.SetValue(parm, Convert.ChangeType(gcmlFunction.GetValue(dr(dc.ColumnName).ToString, 6), pr.PropertyType))
                            Case "DateTime"
                                Dim dtParse As Date = Nothing
                                ' Parsed with the current culture. A value that cannot be parsed
                                ' leaves the property at its default.
                                If Date.TryParse(dr(dc.ColumnName), dtParse) Then
                                    pr.SetValue(parm, dtParse)
                                End If
                            Case Else
                                ' Any other type gets the raw cell value, so the cell type must be
                                ' assignable to the property.
                                pr.SetValue(parm, dr(dc.ColumnName))
                        End Select

                    End If
                Next
            Next
            Return parm
        Catch ex As Exception
            ' On error the result is the default of T, which is Nothing for reference types.
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
