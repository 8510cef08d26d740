/// <summary>
/// Loading mode; LoadAndUnload is zero and so the default, and Empty is three.
/// </summary>
public enum e_RSLoading
{
    LoadAndUnload   = 0,
    PreLoaded       = 1,
    LoadOnly        = 2,
    Empty           = 3
}
