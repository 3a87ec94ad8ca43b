namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a combination of one local and one remote audio track
    /// sharing a common session description.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public interface IAudioStream : IMediaStream
    {
        /// <summary>
        /// True to disable OPUS negotiation, false to leave enabled. The default value is false.
        /// </summary>
        bool OpusDisabled
        {
            // Each flag only removes its own codec from negotiation. Setting all four flags to
            // true leaves none of these codecs to negotiate.
            get;
            set;
        }

        /// <summary>
        /// True to disable G722 negotiation, false to leave enabled. The default value is false.
        /// </summary>
        bool G722Disabled
        {
            // Like the other codec flags, this is a plain settable property. The contract does not
            // say whether a change after negotiation takes effect.
            get;
            set;
        }

        /// <summary>
        /// True to disable PCMU negotiation, false to leave enabled. The default value is false.
        /// </summary>
        bool PcmuDisabled
        {
            // Independent of the other three flags. Disabling PCMU says nothing about PCMA, G722
            // or OPUS.
            get;
            set;
        }

        /// <summary>
        /// True to disable PCMA negotiation, false to leave enabled. The default value is false.
        /// </summary>
        bool PcmaDisabled
        {
            // Defaults to false like the others, so with no flags set all four codecs stay open to
            // negotiation.
            get;
            set;
        }

        /// <summary>
        /// Triggered when a DTMF tone is received.
        /// </summary>
        event Action1<VALMEBEX.IceLink.Dtmf.Tone> OnReceiveDtmfTone;

        /// <summary>
        /// Triggered when the received DTMF tone changes.
        /// </summary>
        event Action1<VALMEBEX.IceLink.Dtmf.Tone> OnReceiveDtmfToneChange;

        /// <summary>
        /// Triggered when a DTMF tone is sent.
        /// </summary>
        event Action1<VALMEBEX.IceLink.Dtmf.Tone> OnSendDtmfTone;

        /// <summary>
        /// Triggered when the sent DTMF tone changes.
        /// </summary>
        event Action1<VALMEBEX.IceLink.Dtmf.Tone> OnSendDtmfToneChange;

        /// <summary>
        /// Insert a DTMF tone.
        /// </summary>
        /// <param name="dtmfTone">The tone.</param>
        /// <returns>True if the tone was inserted successfully, false otherwise.</returns>
        bool InsertDtmfTone(VALMEBEX.IceLink.Dtmf.Tone dtmfTone);

        /// <summary>
        /// Insert an array of DTMF tones.
        /// </summary>
        /// <param name="dtmfTones">The array of tones.</param>
        /// <returns>True if the tone was inserted successfully, false otherwise.</returns>
        bool InsertDtmfTones(VALMEBEX.IceLink.Dtmf.Tone[] dtmfTones);
    }
}
