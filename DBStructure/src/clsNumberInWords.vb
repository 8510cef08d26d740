' Converts whole numbers and money amounts into English words. Words_Number splits a number into
' three-digit groups from the right, spells each group with Words_Hundreds and adds that group's
' scale word. Words_Money rounds the amount to cents and joins a dollars phrase and an optional
' cents phrase.
Imports LANTAVIA.Interfaces

''' <summary>
''' Amounts written out in English words, as on receipts and cheques.
''' </summary>
Public Class clsNumberInWords

    ''' <summary>
    ''' Indexed 0 to 19. Index 0 is empty, so a zero remainder adds nothing, and the teens come from
    ''' here instead of from _sTens.
    ''' </summary>
    Private Shared ReadOnly _sOnes() As String = {"", "One", "Two", "Three", "Four", "Five", "Six", "Seven", "Eight", "Nine", "Ten",
                                                  "Eleven", "Twelve", "Thirteen", "Fourteen", "Fifteen", "Sixteen", "Seventeen", "Eighteen", "Nineteen"}
    ''' <summary>
    ''' Indexes 0 and 1 are empty because values below 20 are spelled with _sOnes.
    ''' </summary>
    Private Shared ReadOnly _sTens() As String = {"", "", "Twenty", "Thirty", "Forty", "Fifty", "Sixty", "Seventy", "Eighty", "Ninety"}
    ''' <summary>
    ''' Each entry covers one power of 1000. The loop stops after these five groups, so digits from
    ''' 10^15 upward are not written.
    ''' </summary>
    Private Shared ReadOnly _sScales() As String = {"", " Thousand", " Million", " Billion", " Trillion"}

    ''' <summary>A whole number below 1000 in words ("" for 0).</summary>
    Private Shared Function Words_Hundreds(ByVal iNumber As Integer) As String
        Dim sWords As String = ""
        ' For example, 342 gives "Three Hundred", then " and " because 42 remains, then
        ' "Forty-Two".
        If iNumber >= 100 Then
            sWords = _sOnes(iNumber \ 100) & " Hundred"
            iNumber = iNumber Mod 100
            If iNumber > 0 Then sWords &= " and "
        End If
        If iNumber >= 20 Then
            sWords &= _sTens(iNumber \ 10)
            If iNumber Mod 10 > 0 Then sWords &= "-" & _sOnes(iNumber Mod 10)
        ElseIf iNumber > 0 Then
            sWords &= _sOnes(iNumber)
        End If
        Return sWords
    End Function

    ''' <summary>A whole number in words ("Zero" for 0).</summary>
    Public Shared Function Words_Number(ByVal lNumber As Long) As String
        If lNumber = 0 Then Return "Zero"
        ' A negative number is spelled as its positive value with "Minus" in front.
        If lNumber < 0 Then Return "Minus " & Words_Number(-lNumber)
        Dim lstParts As New List(Of String)
        Dim iScale As Integer = 0
        ' For example, 1005020 gives the groups 20, 5 and 1, which produce "Twenty", "Five
        ' Thousand" and "One Million". Each is inserted at the front, and zero groups are skipped,
        ' giving "One Million Five Thousand Twenty".
        While lNumber > 0 AndAlso iScale < _sScales.Length
            Dim iChunk As Integer = CInt(lNumber Mod 1000)
            If iChunk > 0 Then lstParts.Insert(0, Words_Hundreds(iChunk) & _sScales(iScale))
            lNumber \= 1000
            iScale += 1
        End While
        Return String.Join(" ", lstParts)
    End Function

    ''' <summary>
    ''' The amount as "One Hundred and Five Dollars and Twenty Cents" (cents rounded); with
    ''' bUpperCase all in capitals.
    ''' </summary>
    Public Shared Function Words_Money(ByVal dAmount As Decimal, ByVal typConnection As IConnectionVars, Optional ByVal bUpperCase As Boolean = False) As String
        Dim sWords As String = ""
        Try
            ' For example, -12.345 becomes 12.35, which splits into 12 dollars and 35 cents:
            ' "Minus Twelve Dollars and Thirty-Five Cents". When the cents are zero, the cents
            ' phrase is left out.
            Dim dRounded As Decimal = Math.Round(Math.Abs(dAmount), 2, MidpointRounding.AwayFromZero)
            Dim lDollars As Long = CLng(Math.Truncate(dRounded))
            Dim iCents As Integer = CInt((dRounded - lDollars) * 100)
            sWords = Words_Number(lDollars) & If(lDollars = 1, " Dollar", " Dollars")
            If iCents > 0 Then sWords &= " and " & Words_Number(iCents) & If(iCents = 1, " Cent", " Cents")
            If dAmount < 0 Then sWords = "Minus " & sWords
            If bUpperCase Then sWords = sWords.ToUpper
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' An empty string means an exception was logged.
        Return sWords
    End Function

End Class
