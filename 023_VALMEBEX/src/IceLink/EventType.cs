namespace VALMEBEX.IceLink
{
    /// <summary>
    /// An enumeration that stores TURN event types.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public enum EventType
    {
        /// <summary>
        /// An event that occurred before executing a binding.
        /// </summary>
        BeforeBinding = 1,

        /// <summary>
        /// An event that occurred before executing an allocation.
        /// </summary>
        BeforeAllocate = 2,

        /// <summary>
        /// An event that occurred before executing a refresh.
        /// </summary>
        BeforeRefresh = 3,

        /// <summary>
        /// An event that occurred before executing a create permission.
        /// </summary>
        BeforeCreatePermission = 4,

        /// <summary>
        /// An event that occurred before executing a send.
        /// </summary>
        BeforeSend = 5,

        /// <summary>
        /// An event that occurred before executing a receive.
        /// </summary>
        BeforeReceive = 6,

        /// <summary>
        /// An event that occurred before executing a connect.
        /// </summary>
        BeforeConnect = 7,

        /// <summary>
        /// An event that occurred before executing a connection bind.
        /// </summary>
        BeforeConnectionBind = 8,

        /// <summary>
        /// An event that occurred before executing a channel bind.
        /// </summary>
        BeforeChannelBind = 9,

        /// <summary>
        /// An event that occurred after executing a binding.
        /// </summary>
        AfterBinding = 11,

        /// <summary>
        /// An event that occurred after executing an allocation.
        /// </summary>
        AfterAllocate = 12,

        /// <summary>
        /// An event that occurred after executing a refresh.
        /// </summary>
        AfterRefresh = 13,

        /// <summary>
        /// An event that occurred after executing a create permission.
        /// </summary>
        AfterCreatePermission = 14,

        /// <summary>
        /// An event that occurred after executing a send.
        /// </summary>
        AfterSend = 15,

        /// <summary>
        /// An event that occurred after executing a receive.
        /// </summary>
        AfterReceive = 16,

        /// <summary>
        /// An event that occurred after executing a connect.
        /// </summary>
        AfterConnect = 17,

        /// <summary>
        /// An event that occurred after executing a connection bind.
        /// </summary>
        AfterConnectionBind = 18,

        /// <summary>
        /// An event that occurred after executing a channel bind.
        /// </summary>
        AfterChannelBind = 19
    }
}
