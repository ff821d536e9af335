namespace ValraRen.Helpers;

public static class DebugHelpers
{
    public static bool IsDebug()
    {
#if DEBUG
        return true;
#else
        return false;
#endif
    }
}
