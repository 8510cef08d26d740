''' <summary>The outcome of a processing step: Success, or Warning when it finished with remarks.</summary>
Public Enum CTPResultErrorType
    Success = 0
    Warning = 1
End Enum
