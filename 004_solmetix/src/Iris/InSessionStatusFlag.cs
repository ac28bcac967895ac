namespace solmetix.Iris
{
    // Package Serverのセッション ログのステートメスとフラグ
    public enum InSessionStatusFlag
    {
        /// <summary>
        /// These are sequential indexes from 0 to 14, not bit masks. Use them as positions, not OR
        /// them together.
        /// </summary>
        UACAlertOn = 0, // UACがOnなの場合はOnになる
        MMIReceived = 1, // ReceivedされるとOnになる
        WaitPermissionAlertOn = 2, // Waitダイアログ出でOn
        InputDialogExisting = 3, // 入力ダイアクがあると
        IsViewOnlyAnnotationTriggeredByUser = 4, // 先に ROで、途中にユーザーがポインタ、RCで、「妥協」すると
        SessionHasBeenEstablishedSuccessfully = 5, // セッション接続で
        FileDragging = 6, // ファイル ドラグ ドロプ の途中で
        FirstFrameRendered = 7, // リモート 表示した途中で
        RemoteMicCamEnabledAtLeastOnce = 8, // 一度でも「Mic、カメラ」リモート変更、常時 保存
        Audio2FmtInitialized = 9, // 抗母一度でもOn
        TerminalDisconnectOn = 10,
        LoggingOut = 11,
        TerminalRequestPermissionMsgOn = 12,
        SrsSettingsArrived = 13,

        DisableRemtoeCameraUntilEndOfSession = 14, // SRSから受けた、コーデックSettingを「0」と一緒に6.2以降のSRSに、安全確認中だけ60が保存され、

        /// <summary>
        /// Not in the tree by number: the callers' names after DisableRemtoeCameraUntilEndOfSession.
        /// </summary>
        IS_READY,
        UAC_EXIST,
        InAnOsDialog,
        Pausing,
        DragFileJsonInfoSynced,
    };
}
