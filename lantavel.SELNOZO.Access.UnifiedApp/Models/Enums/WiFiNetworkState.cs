namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Enums
{
    /// <summary>
    /// Defines constants for the different states of a wifi network.
    /// </summary>
    public enum WiFiNetworkState
    {
        /// <summary>
        ///  The state of the connection is not known.
        /// </summary>
        Unknown = 0x01,

        /// <summary>
        ///  A connection has been established.
        /// </summary>
        Connected = 0x02,               //      CONNECTED    A connection has been established.

        /// <summary>
        ///  A connection is being established.
        /// </summary>
        Connecting = 0x04,              //      CONNECTING   A connection is being established.

        /// <summary>
        ///  There is no connection.
        /// </summary>
        Disconnected = 0x08,            //      DISCONNECTED There is no connection.

        /// <summary>
        ///  A connection is being terminated.
        /// </summary>
        Disconnecting = 0x10,           //      DISCONNECTING    A connection is being terminated.

        /// <summary>
        ///  No network connectivity has been established.
        /// </summary>
        Suspended = 0x20,               //      SUSPENDED    No network connectivity has been established.

        /// <summary>
        ///  The network was not found.
        /// </summary>
        NotFound = 0x40,

        /// <summary>
        ///  No connection was established in time.
        /// </summary>
        TimedOut = 0x80
    }
}
