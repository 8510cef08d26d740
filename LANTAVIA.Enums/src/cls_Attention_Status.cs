/// <summary>
/// Two attention states; Open is 0 and therefore the default value.
/// </summary>
public enum cls_Attention_Status
{
    Open = 0,
    Closed = 1,
}
