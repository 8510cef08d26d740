''' <summary>
''' The parse states of one data map instruction (clsDataMapField.PoplulateInstruction): the
''' part of "DestTable.DestField = Source..." that the characters read next belong to.
''' </summary>
Public Enum MapInstructionMode
    DestinationTable = 0
    DestinationField = 1
    Command = 2
    SourceTable = 3
    SourceField = 4
    ConstantValue = 5
    Replace = 6
    MapFormatCode = 7
    Complete = 8
End Enum
