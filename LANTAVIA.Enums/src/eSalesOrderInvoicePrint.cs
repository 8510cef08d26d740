/// <summary>
/// Invoice printing choice: print without a prompt, prompt first, or do not print.
/// </summary>
public enum eSalesOrderInvoicePrint
{
    PrintNoPrompt   = 1,
    PromptForPrint  = 2,
    DoNoPrint       = 3   
}
