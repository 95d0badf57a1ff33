namespace AlneNix
{
    /// <summary>
    /// System monitor data (CGlobal.SYSTEM_MONITOR); nothing in the NVR stores any yet.
    /// </summary>
    public class CSystemData
    {
    }
}
