namespace VALMEBEX.IceLink.Virtual
{
    internal class PacketDeliveredArgs
    {
        #region Properties

        public int Port { get; set; }

        public ProtocolType ProtocolType { get; set; }
        
        #endregion
    }
}
