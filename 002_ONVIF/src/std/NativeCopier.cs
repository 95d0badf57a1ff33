/*
 * Gives a native-layout struct an assignment entry point that passes the destination and then the
 * source pointer to Module1.mm.
 */
using Microsoft.VisualC;
using System.Runtime.CompilerServices;

namespace std
{
    [DebugInfoInPDB]
    [MiscellaneousBits(64)]
    [NativeCppClass]
    internal struct NativeCopier
    {
        [SpecialName]
        public static unsafe void AssignFrom(NativeCopier* destination, NativeCopier* source)
        {
            Module1.mm(destination, source);
        }
    }
}
