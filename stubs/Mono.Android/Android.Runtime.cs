// Stand-in for Mono.Android's Android.Runtime (binding attributes, handle ownership, resource ids).
using System;

namespace Android.Runtime
{
    public enum JniHandleOwnership
    {
        DoNotTransfer = 0,
        TransferLocalRef = 1,
        TransferGlobalRef = 2,
        DoNotRegister = 16,
    }

    /// <summary>Marks an int that the binding generator turned into an enum.</summary>
    [AttributeUsage(AttributeTargets.Parameter | AttributeTargets.ReturnValue | AttributeTargets.Property)]
    public sealed class GeneratedEnumAttribute : Attribute { }


    /// <summary>On a device this fixes up library resource ids; there are no libraries to fix up here.</summary>
    public static class ResourceIdManager
    {
        public static void UpdateIdValues() { }
    }
}
