using System;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Enums
{
    /// <summary>
    /// State of a scan engine. States are combined with |; the working states of a device reader
    /// (Ready, Scanning, Pausing, Paused, Resuming) include the Initialized bit, so
    /// HasFlag(Initialized) holds for each of them.
    /// </summary>
    [Flags]
    public enum ScannerStatus
    {
        NotInitialized = 0,
        Initializing = 1 << 0,
        Initialized = 1 << 1,
        Ready = Initialized | 1 << 2,
        Scanning = Initialized | 1 << 3,
        Pausing = Initialized | 1 << 4,
        Paused = Initialized | 1 << 5,
        Resuming = Initialized | 1 << 6,
        ShuttingDown = 1 << 7,
        Error = 1 << 8,

        // camera engines
        Starting = 1 << 9,
        Running = 1 << 10,
        Working = 1 << 11,
        Prepared = 1 << 12,
        Failed = 1 << 13,
        // a camera engine that processes frames is running: pause and shutdown test HasFlag(Running)
        Processing = Running | 1 << 16,
        StartedProcessing = Processing,
        StoppedProcessing = 1 << 15,
        EngineAction = 1 << 17,
        UnableToStart = 1 << 18,

        // Chainway reader
        chainway_unavailable = 1 << 19,
        chainway_ready = 1 << 20,
        chainway_restarting = 1 << 21,
        chainway_is_scanning = 1 << 22,
        chainway_soft_read = 1 << 23,
        chainway_suspending = 1 << 24,
        chainway_suspended = 1 << 25,
        chainway_shutdown = 1 << 26
    }
}
