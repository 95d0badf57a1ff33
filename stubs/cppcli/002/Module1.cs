// Stand-in: the native half of 002_ONVIF (a decompiled C++/CLI assembly). mm is the native copy
// assignment that std.NativeCopier.AssignFrom calls: it copies the source's bytes into the destination.
internal static unsafe class Module1
{
    internal static void mm(std.NativeCopier* destination, std.NativeCopier* source)
    {
        *destination = *source;
    }
}
