namespace solmetix.SRRemoteOP
{
    /// <summary>
    /// Handshake message types of a TLV operation socket (SRRemoteOPBase.GetHandshakeAuthType): the
    /// numbers SRClipboardOPCtrl sends for the same request and its answer.
    /// </summary>
    public enum TLVS_MSGTYPE
    {
        TLVS_MSGTYPE_AUTH = 43,
        TLVS_MSGTYPE_AUTH_ACK = 44,
    }
}
