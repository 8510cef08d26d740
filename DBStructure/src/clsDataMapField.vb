' Parses a text mapping instruction into the parts of a field mapping and keeps them as
' properties, together with the rows and values they apply to. Populate walks MapInstruction one
' character at a time and passes each one to PoplulateInstruction. That method advances a state
' machine whose text, mode and counters live in a WorkingMapInstruction created for that call.
' When the string ends, Populate trims the collected parts into the properties, so MapInstruction
' must be set first. For example, "Dest.Field@Get(Src.Fld)" yields DestinationTable Dest,
' DestinationField Field, Command Get, SourceTable Src and SourceField Fld.
Imports System.Reflection

Public Class clsDataMapField
    ' ------------------------------------------------------------------
    ' Constructor 
    ' ------------------------------------------------------------------
    Public Sub New()
        _SourceTable = ""
        _SourceFieldName = ""
        _SourceFieldValue = ""
        _ConstantFieldValue = ""
        _SourceSegmentNumber = 0
        _SourceRowIdentifier = ""
        _DestinationTable = ""
        _DestinationFieldName = ""
        _DestinationFieldValue = ""
        _DestinationError = ""
        _MapFormatCode = ""
        _DestinationSegmentNumber = 0
        _DestinationRowIdentifier = ""
        _DestinationParentRow = Nothing
        _ReplaceOldCharacter = ""
        _ReplaceNewCharacter = ""

    End Sub


    ' ------------------------------------------------------------------
    ' SourceTable - Source Table field name
    ' ------------------------------------------------------------------
    Private _SourceTable As String
    Public Property SourceTable() As String
        Get
            Return _SourceTable
        End Get
        Set(ByVal value As String)
            _SourceTable = value
        End Set
    End Property

    ' ------------------------------------------------------------------
    ' SourceField - Source field name
    ' ------------------------------------------------------------------
    Private _SourceField As String
    Public Property SourceField() As String
        Get
            Return _SourceField
        End Get
        Set(ByVal value As String)
            _SourceField = value
        End Set
    End Property

    ' ------------------------------------------------------------------
    ' SourceFieldName - fullname source field name (segment ,table, Field)
    ' ------------------------------------------------------------------
    Private _SourceFieldName As String
    ''' <summary>
    ''' Populate does not write this property; it keeps whatever the caller sets, "" by default.
    ''' </summary>
    Public Property SourceFieldName() As String
        Get
            Return _SourceFieldName
        End Get
        Set(ByVal value As String)
            _SourceFieldName = value
        End Set
    End Property

    ' ------------------------------------------------------------------
    ' SourceFieldValue - Value in reality
    ' ------------------------------------------------------------------
    Private _SourceFieldValue As String
    Public Property SourceFieldValue() As String
        Get
            Return _SourceFieldValue
        End Get
        Set(ByVal value As String)
            _SourceFieldValue = value
        End Set
    End Property
    ' ------------------------------------------------------------------
    ' ConstantFieldValue - Constant in reality
    ' ------------------------------------------------------------------
    Private _ConstantFieldValue As String
    Public Property ConstantFieldValue() As String
        Get
            Return _ConstantFieldValue
        End Get
        Set(ByVal value As String)
            _ConstantFieldValue = value
        End Set
    End Property
    ' ------------------------------------------------------------------
    ' SourceError - Source error
    ' ------------------------------------------------------------------
    Private _SourceError As String
    Public Property SourceError() As String
        Get
            Return _SourceError
        End Get
        Set(ByVal value As String)
            _SourceError = value
        End Set
    End Property
    ' ------------------------------------------------------------------
    ' Segment number for a multiple file segment
    ' ------------------------------------------------------------------
    Private _SourceSegmentNumber As Int32
    Public Property SourceSegmentNumber() As Int32
        Get
            Return _SourceSegmentNumber
        End Get
        Set(ByVal value As Int32)
            _SourceSegmentNumber = value
        End Set
    End Property
    ' ------------------------------------------------------------------
    ' Row number for a multiple file  
    ' ------------------------------------------------------------------
    Private _SourceRowIdentifier As String
    Public Property SourceRowIdentifier() As String
        Get
            Return _SourceRowIdentifier
        End Get
        Set(ByVal value As String)
            _SourceRowIdentifier = value
        End Set
    End Property
    ' ------------------------------------------------------------------
    ' Destination Table
    ' ------------------------------------------------------------------
    Private _DestinationTable As String
    ''' <summary>
    ''' Populate sets it to the text before the first '.' of the instruction, e.g. Dest from
    ''' Dest.Field@Get(X).
    ''' </summary>
    Public Property DestinationTable() As String
        Get
            Return _DestinationTable
        End Get
        Set(ByVal value As String)
            _DestinationTable = value
        End Set
    End Property

    ' ------------------------------------------------------------------
    ' Destination Field 
    ' ------------------------------------------------------------------
    Private _DestinationField As String
    Public Property DestinationField() As String
        Get
            Return _DestinationField
        End Get
        Set(ByVal value As String)
            _DestinationField = value
        End Set
    End Property
    ' ------------------------------------------------------------------
    ' Destination Field Name
    ' ------------------------------------------------------------------
    Private _DestinationFieldName As String
    Public Property DestinationFieldName() As String
        Get
            Return _DestinationFieldName
        End Get
        Set(ByVal value As String)
            _DestinationFieldName = value
        End Set
    End Property
    ' ------------------------------------------------------------------
    ' Destination Field Value
    ' ------------------------------------------------------------------
    Private _DestinationFieldValue As String
    Public Property DestinationFieldValue() As String
        Get
            Return _DestinationFieldValue
        End Get
        Set(ByVal value As String)
            _DestinationFieldValue = value
        End Set
    End Property
    ' ------------------------------------------------------------------
    ' DestinationError - Destination error
    ' ------------------------------------------------------------------
    Private _DestinationError As String
    Public Property DestinationError() As String
        Get
            Return _DestinationError
        End Get
        Set(ByVal value As String)
            _DestinationError = value
        End Set
    End Property
    ' ------------------------------------------------------------------
    ' Mapping transform code
    ' ------------------------------------------------------------------
    Private _MapInstruction As String
    ''' <summary>
    ''' Input for Populate, which reads it but never changes it; the constructor leaves it Nothing.
    ''' </summary>
    Public Property MapInstruction() As String
        Get
            Return _MapInstruction
        End Get
        Set(ByVal value As String)
            _MapInstruction = value

        End Set
    End Property
    ' ------------------------------------------------------------------
    '  Map Format Code
    '  ------------------------------------------------------------------
    Private _MapFormatCode As String
    Public Property MapFormatCode() As String
        Get
            Return _MapFormatCode
        End Get
        Set(ByVal value As String)
            _MapFormatCode = value
        End Set
    End Property

    ' ------------------------------------------------------------------
    ' Segment number for a multiple file segment
    ' ------------------------------------------------------------------
    Private _DestinationSegmentNumber As Int32
    Public Property DestinationSegmentNumber() As Int32
        Get
            Return _DestinationSegmentNumber
        End Get
        Set(ByVal value As Int32)
            _DestinationSegmentNumber = value
        End Set
    End Property
    ' ------------------------------------------------------------------
    ' Row number for a multiple file  
    ' ------------------------------------------------------------------
    Private _DestinationRowIdentifier As String
    Public Property DestinationRowIdentifier() As String
        Get
            Return _DestinationRowIdentifier
        End Get
        Set(ByVal value As String)
            _DestinationRowIdentifier = value
        End Set
    End Property
    ' ------------------------------------------------------------------
    ' Parent Row number for a multiple file  
    ' ------------------------------------------------------------------
    Private _DestinationParentRow As Data.DataRow
    Public Property DestinationParentRow() As Data.DataRow
        Get
            Return _DestinationParentRow
        End Get
        Set(ByVal value As Data.DataRow)
            _DestinationParentRow = value
        End Set
    End Property
    ' ------------------------------------------------------------------
    ' Command (Substring)
    ' ------------------------------------------------------------------
    Private _Command As String
    Public Property Command() As String
        Get
            Return _Command
        End Get
        Set(ByVal value As String)
            _Command = value
        End Set
    End Property
    ' ------------------------------------------------------------------
    ' Source Row For update
    ' ------------------------------------------------------------------
    Private _SourceRow As Data.DataRow
    Public Property SourceRow() As Data.DataRow
        Get
            Return _SourceRow
        End Get
        Set(ByVal value As Data.DataRow)
            _SourceRow = value
        End Set
    End Property
    ' ------------------------------------------------------------------
    ' Destination Row For update
    ' ------------------------------------------------------------------
    Private _DestinationRow As Data.DataRow
    Public Property DestinationRow() As Data.DataRow
        Get
            Return _DestinationRow
        End Get
        Set(ByVal value As Data.DataRow)
            _DestinationRow = value
        End Set
    End Property
    ' ------------------------------------------------------------------
    ' Replace old value
    ' ------------------------------------------------------------------
    Private _ReplaceOldCharacter As String
    Public Property ReplaceOldCharacter() As String
        Get
            Return _ReplaceOldCharacter
        End Get
        Set(ByVal value As String)
            _ReplaceOldCharacter = value
        End Set
    End Property
    ' ------------------------------------------------------------------
    ' Replace new value
    ' ------------------------------------------------------------------
    Private _ReplaceNewCharacter As String
    ''' <summary>
    ''' Filled from the text between the second comma and ')' only when exactly two commas have been
    ''' seen; a third comma makes CommaCount 3 and leaves it empty.
    ''' </summary>
    Public Property ReplaceNewCharacter() As String
        Get
            Return _ReplaceNewCharacter
        End Get
        Set(ByVal value As String)
            _ReplaceNewCharacter = value
        End Set
    End Property

    ' ------------------------------------------------------------------
    ' PopulateDataField 'Populate DataField'
    ' ------------------------------------------------------------------
    Public Function Populate() As String
        Try

            Dim sInstruction As String
            Dim chThisChar As Char
            Dim intSplitPosition As Integer
            Dim sCurrentInstruction As String

            sInstruction = Me.MapInstruction
            ' A new state object per call starts in DestinationTable mode with CommaCount 0, so
            ' nothing from an earlier call reaches this parse.
            Dim WorkingMapInstruction As New WorkingMapInstruction
            sCurrentInstruction = ""
            ' If MapInstruction is Nothing, sInstruction.Length throws, the empty Catch absorbs
            ' it, and no property is changed.
            For i As Int32 = 0 To sInstruction.Length - 1
                chThisChar = sInstruction.Substring(i, 1)
                ' At each '@', the text from '@' up to the next '(' becomes sCurrentInstruction,
                ' e.g. "@Replace". PoplulateInstruction compares it with "@value" and "@replace"
                ' when it reaches that '('. If no '(' follows, IndexOf gives -1 and the previous
                ' name stays. A space before '(', as in "@Value (", is kept and prevents a match.
                If chThisChar = "@" Then
                    intSplitPosition = sInstruction.IndexOf("(", i)
                    If intSplitPosition > i Then
                        sCurrentInstruction = sInstruction.Substring(i, intSplitPosition - i)
                    End If
                End If
                Call PoplulateInstruction(chThisChar, WorkingMapInstruction, sCurrentInstruction)
            Next i
            ' One more call follows the last character, with an empty argument.
            ' PoplulateInstruction has a Case "" branch that stores pending text as the command
            ' when the mode is still Command.
            Call PoplulateInstruction("", WorkingMapInstruction, sCurrentInstruction)
            ' Every part is trimmed here, so spaces around separators, as in "Dest . Field", do
            ' not reach the properties.
            SourceTable = WorkingMapInstruction.WorkingSourceTable.Trim()
            SourceField = WorkingMapInstruction.WorkingSourceField.Trim()
            DestinationField = WorkingMapInstruction.WorkingDestinationField.Trim()
            DestinationTable = WorkingMapInstruction.WorkingDestinationTable.Trim()
            ' Replace("""", "") removes every double quote in the value, not only the outer pair;
            ' only the two value parts get this treatment here.
            SourceFieldValue = WorkingMapInstruction.WorkingSourceValue.Trim().Replace("""", "")
            ConstantFieldValue = WorkingMapInstruction.WorkingConstantValue.Trim().Replace("""", "")
            MapFormatCode = WorkingMapInstruction.WorkingMapFormatCode.Trim()
            ReplaceOldCharacter = WorkingMapInstruction.WorkingMapReplaceOldCharacter.Trim()
            ReplaceNewCharacter = WorkingMapInstruction.WorkingMapReplaceNewCharacter.Trim()
            Command = WorkingMapInstruction.WorkingCommand.Trim()

        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Feeds one character into a state machine held in WorkingMapInstruction. Text builds up in
    ''' WorkingString until a separator (. @ ( ) ,) stores it in the field for the current mode and
    ''' moves to the next mode. The separators themselves are never added to the text, except a '.'
    ''' in a constant, a format code or a replace character, and errors are swallowed here.
    ''' </summary>
    Private Function PoplulateInstruction(ByVal c As Char, ByRef WorkingMapInstruction As WorkingMapInstruction, ByRef sCurrentInstruction As String)
        Try
            With WorkingMapInstruction
                Select Case c
                    ' A '.' separates table and field. In a constant, a format code and the
                    ' Replace characters it is text, so "dd.MM.yyyy" stays as it is.
                    Case "."
                        ' In modes not listed here (DestinationField, SourceField, Command) the
                        ' '.' is dropped, so "Src.A.B" reads as table Src and field AB.
                        Select Case WorkingMapInstruction.MapInstructionMode
                            Case MapInstructionMode.DestinationTable
                                WorkingMapInstruction.WorkingDestinationTable = WorkingMapInstruction.WorkingString
                                WorkingMapInstruction.WorkingString = ""
                                WorkingMapInstruction.MapInstructionMode = MapInstructionMode.DestinationField
                            Case MapInstructionMode.SourceTable
                                WorkingMapInstruction.WorkingSourceTable = WorkingMapInstruction.WorkingString
                                WorkingMapInstruction.WorkingString = ""
                                WorkingMapInstruction.MapInstructionMode = MapInstructionMode.SourceField
                            ' In Replace mode CommaCount gives the position: 0 is the source table,
                            ' 1 the old and 2 the new character. CommaCount counts every comma
                            ' since the start of the instruction, so any comma before '(' shifts
                            ' these positions.
                            Case MapInstructionMode.Replace
                                If WorkingMapInstruction.CommaCount = 0 Then
                                    WorkingMapInstruction.WorkingSourceTable = WorkingMapInstruction.WorkingString
                                    WorkingMapInstruction.MapInstructionMode = MapInstructionMode.SourceField
                                    WorkingMapInstruction.WorkingString = ""
                                Else
                                    WorkingMapInstruction.WorkingString &= c
                                End If
                            Case MapInstructionMode.ConstantValue, MapInstructionMode.MapFormatCode
                                WorkingMapInstruction.WorkingString &= c

                        End Select
                    ' Any '@' enters Command mode. Only in DestinationField mode is the pending
                    ' text kept as the destination field; otherwise it is thrown away, so an
                    ' instruction that starts with '@' has no destination.
                    Case "@"
                        Select Case WorkingMapInstruction.MapInstructionMode
                            Case MapInstructionMode.DestinationField
                                WorkingMapInstruction.WorkingDestinationField = WorkingMapInstruction.WorkingString
                                WorkingMapInstruction.WorkingString = ""
                                WorkingMapInstruction.MapInstructionMode = MapInstructionMode.Command
                            Case Else
                                WorkingMapInstruction.WorkingString = ""
                                WorkingMapInstruction.MapInstructionMode = MapInstructionMode.Command
                        End Select
                    ' Only in Command mode does '(' end the command name and open the arguments,
                    ' defaulting to SourceTable mode. Elsewhere, as inside a constant, the '(' is
                    ' dropped and only the count changes, so "@Value(a(b)" stores ab.
                    Case "("
                        Select Case WorkingMapInstruction.MapInstructionMode
                            Case MapInstructionMode.Command
                                WorkingMapInstruction.WorkingCommand = WorkingMapInstruction.WorkingString
                                WorkingMapInstruction.WorkingString = ""
                                WorkingMapInstruction.MapInstructionMode = MapInstructionMode.SourceTable
                                ' sCurrentInstruction includes the '@', hence "@value"; both sides
                                ' are lowered, so @VALUE and @value match.
                                If sCurrentInstruction.ToLower = "@value".ToLower Then
                                    WorkingMapInstruction.MapInstructionMode = MapInstructionMode.ConstantValue
                                ElseIf sCurrentInstruction.ToLower = "@Replace".ToLower Then
                                    WorkingMapInstruction.MapInstructionMode = MapInstructionMode.Replace
                                    WorkingMapInstruction.WorkingString = ""  ' just in case 
                                End If
                        End Select
                        WorkingMapInstruction.ParenthsisCount += 1

                    ' ')' stores the pending text into the part chosen by the mode but never
                    ' changes the mode, so any text after it keeps building until the next
                    ' separator.
                    Case ")"
                        Select Case WorkingMapInstruction.MapInstructionMode

                            Case MapInstructionMode.ConstantValue
                                WorkingMapInstruction.WorkingConstantValue = WorkingMapInstruction.WorkingString
                                WorkingMapInstruction.WorkingSourceValue = WorkingMapInstruction.WorkingConstantValue
                                WorkingMapInstruction.WorkingString = ""
                            ' In SourceTable mode no '.' has been seen, so the whole argument is a
                            ' value, e.g. 42 from @Get(42).
                            Case MapInstructionMode.SourceTable
                                WorkingMapInstruction.WorkingSourceValue = WorkingMapInstruction.WorkingString
                                WorkingMapInstruction.WorkingString = ""
                            Case MapInstructionMode.SourceField
                                WorkingMapInstruction.WorkingSourceField = WorkingMapInstruction.WorkingString
                                WorkingMapInstruction.WorkingString = ""
                            Case MapInstructionMode.MapFormatCode
                                WorkingMapInstruction.WorkingMapFormatCode = WorkingMapInstruction.WorkingString
                                WorkingMapInstruction.WorkingString = ""
                            Case MapInstructionMode.Replace
                                ' Two commas must have passed: the one after the source field and
                                ' the one after the old character.
                                If WorkingMapInstruction.CommaCount = 2 Then
                                    WorkingMapInstruction.WorkingMapReplaceNewCharacter = WorkingMapInstruction.WorkingString.Trim().Replace("""", String.Empty)
                                End If
                                WorkingMapInstruction.WorkingString = ""
                        End Select

                        WorkingMapInstruction.ParenthsisCount -= 1
                        ' Any non-blank text compares greater than "" here, so the debug line is
                        ' written once a source value has been collected.
                        If WorkingMapInstruction.WorkingSourceValue.Trim() > "" Then
                            clsCommonFunctions.DebugWriteline(MethodBase.GetCurrentMethod().Name & WorkingMapInstruction.WorkingDestinationField & " = " & WorkingMapInstruction.WorkingSourceValue)
                        End If
                    ' A ',' after the first argument stores it and moves to MapFormatCode mode for
                    ' the rest, or to Replace mode for a Replace command. CommaCount rises on
                    ' every comma, whatever the mode.
                    Case ","
                        Select Case WorkingMapInstruction.MapInstructionMode
                            Case MapInstructionMode.SourceTable
                                WorkingMapInstruction.WorkingSourceValue = WorkingMapInstruction.WorkingString

                                WorkingMapInstruction.WorkingString = ""
                                WorkingMapInstruction.MapInstructionMode = MapInstructionMode.MapFormatCode
                            ' So @Value(X,fmt) gives both a constant X and a format code fmt.
                            Case MapInstructionMode.ConstantValue
                                WorkingMapInstruction.WorkingConstantValue = WorkingMapInstruction.WorkingString.Trim()
                                WorkingMapInstruction.WorkingSourceValue = WorkingMapInstruction.WorkingConstantValue
                                WorkingMapInstruction.WorkingString = ""
                                WorkingMapInstruction.MapInstructionMode = MapInstructionMode.MapFormatCode
                            Case MapInstructionMode.SourceField
                                WorkingMapInstruction.WorkingSourceField = WorkingMapInstruction.WorkingString.Trim
                                ' WorkingCommand holds the name without '@', and both sides are
                                ' uppercased, so replace in any letter case matches.
                                If WorkingMapInstruction.WorkingCommand.ToUpper() = "REPLACE".ToUpper Then
                                    WorkingMapInstruction.MapInstructionMode = MapInstructionMode.Replace
                                Else
                                    WorkingMapInstruction.WorkingSourceField = WorkingMapInstruction.WorkingString.Trim
                                    WorkingMapInstruction.MapInstructionMode = MapInstructionMode.MapFormatCode
                                End If

                                WorkingMapInstruction.WorkingString = ""

                            ' Replace mode is reached either at '(' for @Replace or here after the
                            ' source field. With no '.' in the source, the first comma arrives
                            ' with CommaCount 0 and its text is cleared without being stored.
                            Case MapInstructionMode.Replace
                                If WorkingMapInstruction.CommaCount = 1 Then
                                    WorkingMapInstruction.WorkingMapReplaceOldCharacter = WorkingMapInstruction.WorkingString.Trim().Replace("""", String.Empty)
                                End If
                                WorkingMapInstruction.WorkingString = ""
                        End Select

                        WorkingMapInstruction.CommaCount += 1
                    ' Stores text still pending in Command mode as the command and marks the parse
                    ' Complete; in any other mode nothing happens.
                    Case ""
                        Select Case WorkingMapInstruction.MapInstructionMode
                            Case MapInstructionMode.Command
                                WorkingMapInstruction.WorkingCommand = WorkingMapInstruction.WorkingString
                                WorkingMapInstruction.MapInstructionMode = MapInstructionMode.Complete
                        End Select
                    ' '=' is skipped in every mode, so it never reaches a stored part, even inside
                    ' a constant: @Value(a=b) stores ab.
                    Case "="

                    ' Every other character, spaces included, is appended; spaces are removed
                    ' later, at the ends only, by Trim in Populate.
                    Case Else
                        WorkingMapInstruction.WorkingString &= c
                End Select
            End With
            ' Debug output runs after every character once a source field or value exists, showing
            ' the text still being built.
            If WorkingMapInstruction.WorkingSourceField <> "" _
                Or WorkingMapInstruction.WorkingSourceValue <> "" Then

                clsCommonFunctions.DebugWriteline("PopulateInstruction(222) : " &
                                                  WorkingMapInstruction.WorkingDestinationField & " src:" &
                                                  WorkingMapInstruction.WorkingSourceValue & " " &
                                                  WorkingMapInstruction.WorkingString)
            End If

        Catch ex As Exception

        End Try
    End Function

End Class


''' <summary>
''' Holds the mutable state for one parse: the current mode, the comma and bracket counts, the text
''' collected since the last separator, and one finished string per instruction part. Every string
''' starts as "", so Populate can Trim them without a null check.
''' </summary>
Public Class WorkingMapInstruction

    ' WorkingMapInstruction Class for populating data field
    ' ------------------------------------------------------------------
    Public MapInstructionMode As MapInstructionMode = MapInstructionMode.DestinationTable
    Public CommaCount As Integer = 0
    Public ParenthsisCount As Integer = 0
    Public CommandSource As String = ""
    ''' <summary>
    ''' Text collected since the last separator that stored or cleared it.
    ''' </summary>
    Public WorkingString As String = ""
    Public WorkingCommand As String = ""
    Public WorkingSourceTable As String = ""
    Public WorkingDestinationTable As String = ""
    Public WorkingSourceField As String = ""
    Public WorkingDestinationField As String = ""
    Public WorkingSourceValue As String = ""
    Public WorkingConstantValue As String = ""
    Public WorkingMapFormatCode As String = ""
    Public WorkingMapReplaceOldCharacter As String = ""
    Public WorkingMapReplaceNewCharacter As String = ""

End Class
