namespace AlbeNix
{
	/** Interface definition for a callback to be invoked when encoded video is available. */
	public interface ICameraSourceListener
	{
		void OnSourceEncodedData(
			object caller, byte[] data
			, long captorStartTime, long encodeStartTime, int qp);
		
		void OnSourceError(object caller, int result);
	}

	public enum MediaSourceType
	{
		Undefined	= 0
		, Camera		= 1
	}

    /// <summary>
    /// Values from NotSupport to Ready are ordered states. Negative values are pending states and
    /// values from 10000 up are failures.
    /// </summary>
    public enum RemoteCameraStateType
    {
		NoSubscription = -2
		, WaitingResponse = -1
		, NotSupport = 0
        , AdmDisabled = 1
        , Enabled = 2
        , Ready = 3
		, RemoteCamDropped = 10000
		, RemoteCamInOtherSession = 10001
		, InitLocalWebCamFailed = 10002
		, InitSrsCamFailed = 10003
    }
}
