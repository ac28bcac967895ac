/*
 * Shared constants for the client. ERROR_RESULT is one wide error-code enum: zero means success
 * under several names, and each subsystem owns its own band of negative numbers. The other enums
 * cover connection kind, clipboard direction, print-screen choice, subscription and team data,
 * resolutions, frame-rate levels and tool-session message types. None of these types has
 * behaviour; they only tie names to numbers, so any number that is stored, sent or compared must
 * keep its value when members are added or moved. IToolSessionListener is the one interface here,
 * and its callbacks carry ERROR_RESULT and ToolSessionMsgSubType values from this file.
 */
using System;
using System.Collections.Generic;
using solmetix.Communication;
using solmetix.Flows;
using solmetix.Iris;
using solmetix.ViewModel;

namespace solmetix.Common
{
    /// <summary>
    /// Every member is an int. The codes fall into bands: -1 to -8 common, the -100s probe, the
    /// -200s socket, -300 to -312 auth, -320 to -397 session, -400 to -411 password request and RDP
    /// switch, the -500s remote print, the -700s and -1008 backend API, the -1600s file manager and
    /// transfer, the -1700s terminal, and -2400 to -2393 shortcut. Because each value is explicit,
    /// declaration order means nothing, and a new member must take a number no other member uses
    /// unless it is meant as an alias.
    /// </summary>
    public enum ERROR_RESULT
    {
        /**
         * ERROR_SUCCESS 0
         * ERROR_UNKNOWN -1
         * 
         * ERROR_COMMON_INVALID_PARAMETERS      -2:入力不正
         * ERROR_COMMON_INVALID_INFO            -3:情報不正
         * ERROR_COMMON_INVALID_LISTENER_OJBECT -4:Listenerの初期化エラー
         * ERROR_COMMON_CLOUD_API_ERROR         -5
         * ERROR_COMMON_INVALID_OBJECT          -6
         * ERROR_COMMON_THREAD_ABORTED          -7
         * 
         * ERROR_PROBE_UNKNOWN      -100
         * ERROR_PROBE_INVALID_INFO -101
         * ERROR_PROBE_NON_ACITVE_SRS   -102:Wakeup後、専用線が不通でProbeに失敗する
         * ERROR_PROBE_CONNECTED_SRC    -103
         * 
         * ERROR_SOCKET_UNKNOWN                     -200
         * ERROR_SOCKET_INVALID_OBJECT              -201
         * ERROR_SOCKET_INVALID_PARAMETERS          -202
         * ERROR_SOCKET_CREATE_OBJECT_FAIL          -203
         * ERROR_SOCKET_CONNECT_FAIL                -204
         * ERROR_SOCKET_CONNECT_RELAY_FAIL          -205
         * ERROR_SOCKET_INVALID_HOST                -206
         * ERROR_SOCKET_SEND_DATA                   -207
         * ERROR_SOCKET_RECV_DATA                   -208
         * ERROR_SOCKET_SRS_NOT_CONNECTED           -209     :User側が切り忘れた場合
         * ERROR_SOCKET_SRS_HAS_BEEN_CONNECTED      -210
         * ERROR_SOCKET_SRS_DISCONNECTED            -211     :支援社側の回線切断
         * ERROR_SOCKET_SRS_UNKONWN_ACK             -212     :User側が予期せぬMSG_TYPE_ACK
         * ERROR_SOCKET_SSL_CREATE_TUNNEL           -213
         * ERROR_SOCKET_LOST_CONNECT                -214
         * 
         * ERROR_AUTH_UNKNOWN       -300
         * ERROR_AUTH_INVALID_OBJECT    -301
         * ERROR_AUTH_INVALID_PARAMETERS    -302
         * ERROR_AUTH_SEND_DATA -303
         * ERROR_AUTH_RECV_DATA -304
         * ERROR_AUTH_INVALID_INFO      -305
         * ERROR_AUTH_INVALID_ACK_TYPE      -306
         * ERROR_AUTH_NOT_ACCEPT            -307    :SOSのみの時Remote Sessionにログイン
         * ERROR_AUTH_JSON_ERR_PP_INCOMPATIBLE_ACCEPT   -308    :messageは"pp_incompatible"の時
         * ERROR_AUTH_JSON_ERR_UNDEFINED                -309
         * ERROR_AUTH_WAIT_PERMISSION                   -310
         * ERROR_AUTH_SRS_BUSY                          -311    :接続先もう他のユーザが接続済み
         * ERROR_AUTH_SRS_FEAT_NOT_SUPPORT              -312    :Auth後、ToastMessageを送る
         * 
         * Session
         * 
         * ERROR_SESSION_SUCCESS                -0
         * ERROR_SESSION_PRECONNECT_WAKEUP_SRS      -320    :WakeUp送信開始
         * ERROR_SESSION_PRECONNECT_WAKEUP_SRS_FAILED   -321    :WakeUp送信失敗
         * ERROR_SESSION_PRECONNECT_WAKEUP_SRS_SUCCEEDED    -322    :WakeUp送信成功
         * ERROR_SESSION_SOCKET_CREATE_OBJ_FAILED   -323
         * ERROR_SESSION_SOCKET_SEND_DATA_FAILED    -326
         * ERROR_SESSION_SOCKET_RECEIVE_DATA_FAILED -327
         * ERROR_SESSION_SOCKET_DATACH_NOT_EXIST    -333
         * ERROR_SESSION_SOCKET_SUCCESS_DATACH_NEW_FILE_RECEIVED        -334
         * ERROR_SESSION_SOCKET_SUCCESS_DATACH_NEW_COMMAND              -335
         * ERROR_SESSION_SOCKET_SUCCESS_DATACH_NEW_CMPT                 -336
         * ERROR_SESSION_SOCKET_SUCCESS_DATACH_NEW_MEM_RECEIVED         -337
         * ERROR_SESSION_SOCKET_DATACH_FILEIO_FAILED                    -338
         * ERROR_SESSION_SOCKET_DATACH_FILE_NAME_ERR                    -339
         * ERROR_SESSION_SOCKET_DATACH_CREATE_OBJ_FAILED                -340
         * ERROR_SESSION_SOCKET_DATACH_CHECKSUM_ERR                     -341
         * ERROR_SESSION_SOCKET_DATACH_PKT_SIZE_ERR                     -342
         * ERROR_SESSION_SOCKET_SESSION_ABORTED                         -343
         * ERROR_SESSION_SOCKET_INVALID_RELAY_RESPONSE                  -344
         * ERROR_SESSION_SOCKET_CREATE_SSL_TUNNEL_FAILED                -345
         * ERROR_SESSION_EMPTY_OBJECT                                   -346
         * ERROR_SESSION_WRONG_PARAMETER                                -347
         * ERROR_SESSION_INIT_ALLSOCKET                                 -350
         * 
         * ERROR_SESSION_MULTI_SESSIONS_SRS_UNSUPPORTED                 -351
         * ERROR_SESSION_MULTI_SESSIONS_COMMAND_CHECK_FAILED            -352
         * ERROR_SESSION_MULTI_SESSIONS_COMMAND_NOT_ACCEPT              -353
         * ERROR_SESSION_MULTI_SESSIONS_COMMAND_NOT_ACCEPT_CHAT_PRELOGIN -354
         * ERROR_SESSION_MULTI_SESSIONS_COMMAND_CONNECTION_REPEATED      -355
         *                                                              -356 : PpSessionMgrの方で使用
         * ERROR_SESSION_MULTI_SESSIONS_OFFLINE_TYPE_ACCEPT              -357
         * 
         * 
         * ERROR_SESSION_MULTI_SESSIONS_FEATURE_CHECK_FAILED             -358
         * ERROR_SESSION_AUTH_GET_SHA1_HASH_FAILED                       -359
         * ERROR_SESSION_AUTH_HELLOCHECK_FAILED                          -360
         * ERROR_SESSION_AUTH_AUTHCHECK_FAILED                           -361
         * ERROR_SESSION_AUTH_WRONG_PWD                                  -362
         * ERROR_SESSION_AUTH_WRONG_OSC                                  -363
         * ERROR_SESSION_AUTH_WRONG_PSC                                  -364
         * ERROR_SESSION_AUTH_WRONG_OSC_SOS                              -365
         * ERROR_SESSION_AUTH_SOS_ELEVATE_FAIL                           -366
         * ERROR_SESSION_AUTH_SOS_ELEVATE_FAIL_DISPNAME                  -367
         * ERROR_SESSION_AUTH_SOS_ELEVATE_FAIL_OLD_SRS                   -368
         * ERROR_SESSION_AUTH_CONNECTION_REPEATED                        -369
         * ERROR_SESSION_AUTH_USER_CANCEL                                -370
         * ERROR_SESSION_AUTH_USER_TIMEOUT                               -371
         * ERROR_SESSION_AUTH_FEAT_NOT_SUPPORT                           -372
         * ERROR_SESSION_AUTH_SESSION_RESTART                            -373
         * ERROR_SESSION_AUTH_WAIT_PERMISSION                            -374
         * ERROR_SESSION_AUTH_JSON_ERR_PP_INCOMPATIBLE                   -375
         * ERROR_SESSION_AUTH_JSON_ERR_UNDEFINED                         -376
         * ERROR_SESSION_AUTH_JSON_ERR_REJECT_WITH_MSG                   -377
         * 
         * ERROR_SESSION_CLOSE_ABORT                                     -395
         * ERROR_SESSION_FORCED_DISCONNECTED                             -396
         * ERROR_SESSION_TIME_LIMITED_EXPIRED                            -397
         * 
         */

        ERROR_SUCCESS = 0,
        // The session code's name for a call that succeeded (RemoteTask's ErrorCode).
        SESSION_CONNECTED_SUCCESS = ERROR_SUCCESS,
        /// <summary>
        /// Any int converts to ERROR_RESULT by a cast, with no check. For example,
        /// (ERROR_RESULT)(-9) is a value with no name: Enum.IsDefined returns false for it and
        /// ToString prints "-9". Code that reads a code from outside should therefore test
        /// IsDefined before relying on a name.
        /// </summary>
        ERROR_UNKNOWN = -1,
        ERROR_COMMON_INVALID_PARAMETERS = -2,
        ERROR_COMMON_INVALID_INFO = -3,
        ERROR_COMMON_INVALID_LISTENER_OJBECT = -4,
        ERROR_COMMON_CLOUD_API_ERROR = -5,
        ERROR_COMMON_INVALID_OBJECT = -6,
        ERROR_COMMON_THREAD_ABORTED = -7,
        /// <summary>
        /// The numbers of ERROR_NULL_OBJECT, ERROR_SOCKET_SEND and the ERROR_FM_ / ERROR_FT_ names
        /// from -1610 on are not in the tree; they take the next free slot of their range.
        /// </summary>
        ERROR_NULL_OBJECT = -8,

        /// <summary>
        /// The probe band uses only -100 to -103; -104 to -199 have no names.
        /// </summary>
        ERROR_PROBE_UNKNOWN = -100,
        ERROR_PROBE_INVALID_INFO = -101,
        ERROR_PROBE_NON_ACITVE_SRS = -102,
        ERROR_PROBE_CONNECTED_SRC = -103,

        /// <summary>
        /// The socket band runs without gaps from -200 to -215.
        /// </summary>
        ERROR_SOCKET_UNKNOWN = -200,
        ERROR_SOCKET_INVALID_OBJECT = -201,
        ERROR_SOCKET_INVALID_PARAMETERS = -202,
        ERROR_SOCKET_CREATE_OBJECT_FAIL = -203,
        ERROR_SOCKET_CONNECT_FAIL = -204,
        ERROR_SOCKET_CONNECT_RELAY_FAIL = -205,
        ERROR_SOCKET_INVALID_HOST = -206,
        ERROR_SOCKET_SEND_DATA = -207,
        ERROR_SOCKET_RECV_DATA = -208,
        ERROR_SOCKET_SRS_NOT_CONNECTED = -209,
        ERROR_SOCKET_SRS_HAS_BEEN_CONNECTED = -210,
        ERROR_SOCKET_SRS_DISCONNECTED = -211,
        ERROR_SOCKET_SRS_UNKONWN_ACK = -212,
        ERROR_SOCKET_SSL_CREATE_TUNNEL = -213,
        ERROR_SOCKET_LOST_CONNECT = -214,
        /// <summary>
        /// ERROR_SOCKET_SEND (-215) and ERROR_SOCKET_SEND_DATA (-207) are separate values, so a
        /// test against one does not match the other.
        /// </summary>
        ERROR_SOCKET_SEND = -215,

        /// <summary>
        /// The auth band stops at -312 and the session band starts at -320, so -313 to -319 have no
        /// names.
        /// </summary>
        ERROR_AUTH_UNKNOWN = -300,
        ERROR_AUTH_INVALID_OBJECT = -301,
        ERROR_AUTH_INVALID_PARAMETERS = -302,
        ERROR_AUTH_SEND_DATA = -303,
        ERROR_AUTH_RECV_DATA = -304,
        ERROR_AUTH_INVALID_INFO = -305,
        ERROR_AUTH_INVALID_ACK_TYPE = -306,
        ERROR_AUTH_NOT_ACCEPT = -307,
        ERROR_AUTH_JSON_ERR_PP_INCOMPATIBLE_ACCEPT = -308,
        ERROR_AUTH_JSON_ERR_UNDEFINED = -309,
        ERROR_AUTH_WAIT_PERMISSION = -310,
        ERROR_AUTH_SRS_BUSY = -311,
        ERROR_AUTH_SRS_FEAT_NOT_SUPPORT = -312,

        /// <summary>
        /// ERROR_SESSION_SUCCESS, ERROR_SUCCESS, SESSION_CONNECTED_SUCCESS, ERROR_FM_SUCCESS and
        /// ERROR_TS_SUCCESS are all 0, so they are one value at run time. A switch cannot hold case
        /// labels for two of them. ToString on 0 returns just one of the names, with no promise
        /// which, so a log may show a name from another band.
        /// </summary>
        ERROR_SESSION_SUCCESS = 0,
        ERROR_SESSION_PRECONNECT_WAKEUP_SRS = -320,
        ERROR_SESSION_PRECONNECT_WAKEUP_SRS_FAILED = -321,
        ERROR_SESSION_PRECONNECT_WAKEUP_SRS_SUCCEEDED = -322,
        ERROR_SESSION_SOCKET_CREATE_OBJ_FAILED = -323,
        /// <summary>
        /// No member is -324 or -325, so the session band has holes here, and a loop or range test
        /// over it meets numbers that have no name.
        /// </summary>
        ERROR_SESSION_SOCKET_SEND_DATA_FAILED = -326,
        ERROR_SESSION_SOCKET_RECEIVE_DATA_FAILED = -327,
        /// <summary>
        /// The virtual channel errors run from SET_FAILED down to ENABLE_H264 (callers test the
        /// range). Their numbers are not in the tree; they take the free slots -328 to -332.
        /// </summary>
        ERROR_VIRTUAL_CHANNEL_SET_FAILED = -328,
        /// <summary>
        /// A range test on this block (value &lt;= -328 and value &gt;= -332) accepts five numbers,
        /// but only the two ends have names. For example, -330 passes the test while Enum.IsDefined
        /// reports it as undefined.
        /// </summary>
        ERROR_VIRTUAL_CHANNEL_ENABLE_H264 = -332,
        ERROR_SESSION_SOCKET_DATACH_NOT_EXIST = -333,
        /// <summary>
        /// Though negative, -334 to -337, like -322 above, name successful outcomes. A check of
        /// result &lt; 0 alone therefore puts them with the failures; test for these names before
        /// treating a negative value as an error.
        /// </summary>
        ERROR_SESSION_SOCKET_SUCCESS_DATACH_NEW_FILE_RECEIVED = -334,
        ERROR_SESSION_SOCKET_SUCCESS_DATACH_NEW_COMMAND = -335,
        ERROR_SESSION_SOCKET_SUCCESS_DATACH_NEW_CMPT = -336,
        ERROR_SESSION_SOCKET_SUCCESS_DATACH_NEW_MEM_RECEIVED = -337,
        ERROR_SESSION_SOCKET_DATACH_FILEIO_FAILED = -338,
        ERROR_SESSION_SOCKET_DATACH_FILE_NAME_ERR = -339,
        ERROR_SESSION_SOCKET_DATACH_CREATE_OBJ_FAILED = -340,
        ERROR_SESSION_SOCKET_DATACH_CHECKSUM_ERR = -341,
        ERROR_SESSION_SOCKET_DATACH_PKT_SIZE_ERR = -342,
        ERROR_SESSION_SOCKET_SESSION_ABORTED = -343,
        ERROR_SESSION_SOCKET_INVALID_RELAY_RESPONSE = -344,
        ERROR_SESSION_SOCKET_CREATE_SSL_TUNNEL_FAILED = -345,
        ERROR_SESSION_EMPTY_OBJECT = -346,
        ERROR_SESSION_WRONG_PARAMETER = -347,
        /// <summary>
        /// -348 and -349 have no names; the next code after -347 is -350.
        /// </summary>
        ERROR_SESSION_INIT_ALLSOCKET = -350,
        ERROR_SESSION_MULTI_SESSIONS_SRS_UNSUPPORTED = -351,
        ERROR_SESSION_MULTI_SESSIONS_COMMAND_CHECK_FAILED = -352,
        ERROR_SESSION_MULTI_SESSIONS_COMMAND_NOT_ACCEPT = -353,
        ERROR_SESSION_MULTI_SESSIONS_COMMAND_NOT_ACCEPT_CHAT_PRELOGIN = -354,
        ERROR_SESSION_MULTI_SESSIONS_COMMAND_CONNECTION_REPEATED = -355,
        /// <summary>
        /// -356 fills the place between -355 and -357, so the run from -350 continues unbroken down
        /// to -377.
        /// </summary>
        ERROR_SESSION_MULTI_SESSIONS_COMMAND_PARSE_DATA_FAILED = -356,
        ERROR_SESSION_MULTI_SESSIONS_OFFLINE_TYPE_ACCEPT = -357,
        ERROR_SESSION_MULTI_SESSIONS_FEATURE_CHECK_FAILED = -358,
        ERROR_SESSION_AUTH_GET_SHA1_HASH_FAILED = -359,
        ERROR_SESSION_AUTH_HELLOCHECK_FAILED = -360,
        ERROR_SESSION_AUTH_AUTHCHECK_FAILED = -361,
        ERROR_SESSION_AUTH_WRONG_PWD = -362,
        ERROR_SESSION_AUTH_WRONG_OSC = -363,
        ERROR_SESSION_AUTH_WRONG_PSC = -364,
        ERROR_SESSION_AUTH_WRONG_OSC_SOS = -365,
        ERROR_SESSION_AUTH_SOS_ELEVATE_FAIL = -366,
        ERROR_SESSION_AUTH_SOS_ELEVATE_FAIL_DISPNAME = -367,
        ERROR_SESSION_AUTH_SOS_ELEVATE_FAIL_OLD_SRS = -368,
        ERROR_SESSION_AUTH_CONNECTION_REPEATED = -369,
        ERROR_SESSION_AUTH_USER_CANCEL = -370,
        ERROR_SESSION_AUTH_USER_TIMEOUT = -371,
        ERROR_SESSION_AUTH_FEAT_NOT_SUPPORT = -372,
        ERROR_SESSION_AUTH_SESSION_RESTART = -373,
        ERROR_SESSION_AUTH_WAIT_PERMISSION = -374,
        ERROR_SESSION_AUTH_JSON_ERR_PP_INCOMPATIBLE = -375,
        ERROR_SESSION_AUTH_JSON_ERR_UNDEFINED = -376,
        ERROR_SESSION_AUTH_JSON_ERR_REJECT_WITH_MSG = -377,
        /// <summary>
        /// -378 to -394 have no names. The close and disconnect codes take -395 to -397, the lowest
        /// numbers of the session band.
        /// </summary>
        ERROR_SESSION_CLOSE_ABORT = -395,
        ERROR_SESSION_FORCED_DISCONNECTED = -396,
        ERROR_SESSION_TIME_LIMITED_EXPIRED = -397,

        /// <summary>
        /// The password-request names take -400 to -404 and -407, while -405 and -406 below are
        /// session names. Sorted by number, the two prefixes interleave, so a prefix alone does not
        /// tell which band a number is in.
        /// </summary>
        ERROR_REQPWD_UNKNOWN = -400,
        ERROR_REQPWD_ABORT = -401,
        ERROR_REQPWD_WRONG_PWD = -402,
        ERROR_REQPWD_WRONG_SPID_PWD = -403,
        ERROR_REQPWD_EMPTY_CREDENTIAL = -404,
        // this build's number
        ERROR_REQPWD_WRONG_SECURITY_CODE = -407,

        /// <summary>
        /// Declared after -407 but numbered -405 and -406. Only the number counts, so -404, -405,
        /// -406, -407 is the true order.
        /// </summary>
        ERROR_SESSION_MULTI_SESSIONS_OSC_EXPIRED = -405,
        ERROR_SESSION_MULTI_SESSIONS_OSC_ACCOUNT_LOCKED_OUT = -406,
        /// <summary>
        /// The RDP switch codes take -410 and -411; -408 and -409 have no names.
        /// </summary>
        ERROR_RDP_SWITCH_ALL_IN_ONE = -410,
        ERROR_RDP_SWITCH_TMM = -411,
        /// <summary>
        /// Remote print uses -500 to -505 without gaps.
        /// </summary>
        ERROR_RMPRINT_PRINT_TYPE_NOT_SUPPORT = -500,
        ERROR_RMPRINT_INCORRECT_DATA = -501,
        ERROR_RMPRINT_ADOBE_EXE_NOT_FOUND = -502,
        ERROR_RMPRINT_XPS_EXE_NOT_FOUND = -503,
        // this build's numbers
        ERROR_RMPRINT_ADOBE_JOB_SPACE_FULL = -504,
        ERROR_RMPRINT_ADOBE_JOB_FULL = -505,


        // 2017/08/08 -600~ -650辺りは安心メッセージのため使用しない
        ERROR_BEAPI_SET_HTTP_TIMEOUT = -700,
        /// <summary>
        /// Backend API codes sit at -700 to -707, -711 to -714, -725, -726, -730 and -731, and the
        /// holes between them have no names. ERROR_BEAPI_NOT_ACCESSIBLE stands apart at -1008.
        /// </summary>
        ERROR_BEAPI_WRONG_PASSWORD = -701,
        ERROR_BEAPI_USER_NOT_EXIST = -702,
        ERROR_BEAPI_2SV_NEEDED = -703,
        ERROR_BEAPI_ACCESS_TOKEN_INVALID = -704,
        ERROR_BEAPI_NO_NETWORK = -705,
        ERROR_BEAPI_NETWORK_ERROR = -706,
        ERROR_BEAPI_PROXY_AUTH = -707,

        /// <summary>
        /// -708 to -710 have no names.
        /// </summary>
        ERROR_BEAPI_ACCOUNT_DISABLED = -711,
        ERROR_BEAPI_ACCOUNT_CONFILICT = -712,
        ERROR_BEAPI_SSO_ACCOUNT_INVALID = -713,
        ERROR_BEAPI_SERVER_MAINTENANCE = -714,

        // see RemoteCallAPIErrorCode()
        ERROR_BEAPI_SOS_NOT_EXIST = -725,
        /// <summary>
        /// ERROR_BEAPI_ACCOUNT_CONFLICT (-726) and ERROR_BEAPI_ACCOUNT_CONFILICT (-712) are two
        /// distinct values, so code that handles one does not see the other.
        /// </summary>
        ERROR_BEAPI_ACCOUNT_CONFLICT = -726,
        ERROR_BEAPI_SOS_AR_NOT_GRANTED = -730,
        ERROR_BEAPI_INSUFFICIENT_CONCURRENT_LICENSE = -731,

        // bnet error
        ERROR_BEAPI_NOT_ACCESSIBLE = -1008,


        // File Manager
        // 正常
        ERROR_FM_SUCCESS = 0,
        //  -10分類
        ERROR_FM_FILEOPERATION = -1600,    //ファイルオペレーション失敗一般
        /// <summary>
        /// The file manager and file transfer names share one unbroken run from -1600 to -1616,
        /// with the ERROR_FT_ names at its end. The prefix changes inside the run, but the band
        /// does not.
        /// </summary>
        ERROR_FM_FILEOPERATION_INUSED = -1601,    //ファイルオペレーションエラー（掴みで使用）リトライ=>NG=>キャンセル
        ERROR_FM_ERROR_PARAMETER = -1602,    // 誤った情報だからファイル操作できない
        ERROR_FM_UPLOAD_FILE_EXIST = -1603,    // Uploadする時、Serverで同じファイル名が既に存在する（to解析）
        ERROR_FM_PATHFILE_NOT_EXIST = -1604,    // Pathかファイルはない（to解析）
        ERROR_FM_INFO_NULLPATH = -1605,    // root path且つ選択しない入力フォルダはありません（to解析）
        ERROR_FM_TRANSFER_IOERR = -1606,    // 通信の異常
        ERROR_FM_UNPACK_ICON = -1607,    // アイコン読込故障す（FileDragWrapperDLL）
        ERROR_FM_FILEOP_INUSED = -1608, // recursive copy & move中Fileがロックされた
        ERROR_FM_UNKNOWN = -1609,    // 不明エラー
        ERROR_FM_PATH = -1610,
        ERROR_FM_USING = -1611,
        ERROR_FM_NEWFOLDER_FOLDER_EXIST = -1612,
        ERROR_FM_ERROR_CHANGE_PATH = -1613,
        ERROR_FT_FILE_NOT_EXIST = -1614,
        ERROR_FT_CANCELED = -1615,
        ERROR_FT_NOT_READY = -1616,

        // Terminal Inf
        // 正常
        ERROR_TS_SUCCESS = 0,
        //  -10分類
        ERROR_TS_NO_RESULT = -1700,    //switch to largeがないand autoたくクリック
        /// <summary>
        /// The terminal band has only -1700 and -1701; its success name is the shared 0.
        /// </summary>
        ERROR_TS_INCORRECT_RESULT = -1701,    //switch to largeと{0}のキーワードがないand autoたくクリック


        //判定エラーがないUACは、Warning

        //# ShortCut
        ERROR_SHORTCUT_INVALID_PARAMETER = -2400,	//不当な入力パラメータ
        /// <summary>
        /// Unlike the other bands, the shortcut codes climb as declared, from -2400 to -2393.
        /// ERROR_SHORTCUT_UNKNOWN is therefore the highest number of its band, not its first. A
        /// range test over them is value &gt;= -2400 and value &lt;= -2393, which covers eight
        /// codes.
        /// </summary>
        ERROR_SHORTCUT_PREVIOUS_HANDLING = -2399,	//前回処理が残っている
        ERROR_SHORTCUT_FAILED_TO_CREATE_THREAD = -2398,	//Thread作成に失敗
        ERROR_SHORTCUT_FAILED_TO_CREATE_LINK = -2397,	//Shortcut作成に失敗
        ERROR_SHORTCUT_FAILED_TO_ALLOCATE_MEMORY = -2396,	//メモリ割り当て失敗
        ERROR_SHORTCUT_QUERY_ID_EXISTED = -2395,	//QueryIDが存在するエラー
        ERROR_SHORTCUT_INVALID_PARENT_LISTENER = -2394,	//ParenetListenerが存在しない
        ERROR_SHORTCUT_UNKNOWN = -2393,	//Unknownエラー
    };

    /// <summary>
    /// default(SessionPPConnectionType) and a zero-filled field are Lan, not Unknown, because
    /// Unknown is -1. Code that needs "not set" has to assign Unknown explicitly.
    /// </summary>
    public enum SessionPPConnectionType
    {
        Unknown   = -1,
        Lan       = 0,
        Relay     = 1,
        Quic      = 2,
        WssRelay  = 3,
    };

    /// <summary>
    /// Implicit values run from 0 to 3, so a zero default is BothOff. The enum has no Flags
    /// attribute, yet BothOn (3) equals R2L (1) | L2R (2) bitwise.
    /// </summary>
    public enum PPClipboardSyncDirection
    {
        BothOff,
        R2L,
        L2R,
        BothOn,
    };

    /// <summary>
    /// Values are explicit, and a zero default is AskEverytime.
    /// </summary>
    public enum PrintScreenBehaviors
    {
        AskEverytime = 0,
        PrintOnLocal = 1,
        PrintOnRemote = 2
    }




    /// <summary>
    /// IToolSessionListener
    /// =>ToolSessionWindowがセッションのHbを処理するためにListenerから抜ける。
    /// abstract classToolSessionMsgHandlerとInterface IToolSessionListenerはListenerとしてToolSessionWindowに接続情報を送信する。
    /// </summary>
    public interface IToolSessionListener
    {
        void OnSocketHandlerClosed();
        /// <summary>
        /// The send and receive error callbacks take a raw int rather than ERROR_RESULT, while
        /// OnSocketHandlerRecvServerInfo takes the enum. A cast turns the int into ERROR_RESULT,
        /// and a number with no name stays unnamed.
        /// </summary>
        void OnSocketHandlerSendErr(int nErrorCode);
        void OnSocketHandlerRecvErr(int nErrorCode);
        void OnSocketHandlerAuthSuccess(string strJsonAck);
        /// <summary>
        /// Each list element is its own byte array, so several payloads arrive apart rather than
        /// joined into one buffer.
        /// </summary>
        void OnSocketHandlerRecvCmdAPI(List<byte[]> btJson);
        void OnSocketHandlerRecvServerInfo(string strJson, ERROR_RESULT result);
        /// <summary>
        /// subType is a ToolSessionMsgSubType from this file, whose implicit numbers shift if a
        /// member is inserted before the one sent.
        /// </summary>
        void OnSocketHandlerHeartbeatPushData(ToolSessionMsgSubType subType, string[] strAck);
    }


    /// <summary>
    /// Every value is explicit and runs without gaps from -1 to 21, so new kinds can follow
    /// RemoteSupportFree without moving any number. A zero default is StbAccessWithoutLimit, not
    /// Unknown.
    /// </summary>
    public enum SrsStbType
    {
        Unknown = -1,
        StbAccessWithoutLimit = 0,
        StbAccessWithLimit = 1,
        StbRemoteSupport = 2,
        RemoteSupportBasic = 3,
        RemoteSupportPlus = 4,
        Sos = 5,
        SbaSolo = 6,
        SbaPro = 7,
        Premier = 8,
        SosEnterprise = 9,
        SrsEnterprise = 10,
        SrsPlus = 11,
        SbaPerformance = 12,
        NewSos = 13,
        NewSosPlus = 14,
        UnifyAccessSolo = 15,
        UnifyAccessPro = 16,
        /// <summary>
        /// Business team types for which session notes are off. The backend's numbers for them
        /// are not in the tree; they follow UnifyAccessPro.
        /// </summary>
        Base = 17,
        ManagedSecurity = 18,
        // Other team kinds the trial and promotion checks name (this build's numbers).
        UnifyAccess = 19,
        RemoteSupportTopping = 20,
        RemoteSupportFree = 21,

    };

    /// <summary>
    /// A [Flags] set whose named bits combine; for example, Normal | AsAdminOscBySrs is 0x05. None
    /// is 0, so HasFlag(SosConnectType.None) is true for every value; test for None with ==
    /// instead.
    /// </summary>
    [Flags]
    public enum SosConnectType
    {
        None = 0x00,
        Normal = 0x01,
        AsAdminOscBySrc = 0x02,
        AsAdminOscBySrs = 0x04,

    }

    /// <summary>
    /// Only Sos is given a number; the rest follow by one each, so SosPlus is 1 and CommandPrompt
    /// is 6. Inserting a member moves every later number.
    /// </summary>
    public enum SubscriptionFeatureAuthority
    {
        Sos = 0,
        SosPlus,
        StbPlusAdmin,
        OfflineChat,
        OfflineFile,
        SosReboot,
        CommandPrompt,
        ShowPremiumPromo,
        /// <summary>
        /// The last implicit value, 8.
        /// </summary>
        SshSession
    }

    /// <summary>
    /// Explicit 0 to 3; a zero default is Unsupported.
    /// </summary>
    public enum TrialStatusType
    {
        Unsupported = 0,
        Triable = 1,
        InTrial = 2,
        Expired = 3,
    }

    // For client side
    public enum TeamTypeCode
    {
        /// <summary>
        /// Here a zero default is Unknown, unlike SrsStbType, where Unknown is -1.
        /// </summary>
        Unknown = 0,
        STB = 1,
        SOS = 2,
        RMM = 3,
        Classroom = 4,
        /// <summary>
        /// Max is one past Classroom (4), so a loop from STB up to but not including Max visits
        /// each real kind once.
        /// </summary>
        Max = 5,
    }

    /// <summary>
    /// Explicit 0 to 6; Unknown is the zero default.
    /// </summary>
    public enum TeamFeatureKind
    {
        Unknown = 0,
        Purchase = 1,
        Subscription = 2,
        Trial = 3,
        AutoUpgraded = 4,
        Given = 5,
        Resold = 6,
    }

    /// <summary>
    /// None (0) and NeverExpired (1) differ: a zero-filled value is None, not a feature that never
    /// expires.
    /// </summary>
    public enum TeamFeatureExpiration
    {
        None = 0,
        NeverExpired = 1,
        Expired = 2,
        NotExpiredYet = 3,
    }

    /// <summary>
    /// Explicit 0 to 6. Max is one past PlusMember (5), and Unknown is the zero default.
    /// </summary>
    public enum TeamUserRole
    {
        Unknown = 0,
        Owner = 1,
        Admin = 2,
        Member = 3,
        PlusAdmin = 4,
        PlusMember = 5,
        Max = 6,
    }

    /// <summary>
    /// Normal is the zero default.
    /// </summary>
    public enum UILoginMode
    {
        Normal = 0,
        SSO = 1,
    }

    /// <summary>
    /// Implicit values: ARGB32 is 0, YUY2 is 1 and NV12 is 2.
    /// </summary>
    public enum VideoDecodeOutputFormat
    {
        ARGB32 = 0,
        YUY2,
        NV12,
    }

    /// <summary>
    /// Remote SCREEN RESOLUTION for using in CHomeDlgViewModel / CAccoutViewModel, development convenience
    /// </summary>
    public enum EnumResolutions
    {
        /// <summary>
        /// Only the first member is numbered; the six fixed sizes take 0 to 5.
        /// </summary>
        RES_800x600 = 0,
        RES_1024x768,
        RES_1280x800,
        RES_1366x768,
        RES_1600x900,
        RES_1920x1080,
        /// <summary>
        /// RES_NATIVE is 6, and the implicit count goes on to RES_MAX at 10, which equals the
        /// number of members above it.
        /// </summary>
        RES_NATIVE,
        RES_BESTFIT,
        RES_RDP_USE_ALL_MONITORS,
        RES_RDP_DYNAMIC,
        RES_MAX
    };

    /// <summary>
    /// Explicit 0 to 6; a zero default is Trial.
    /// </summary>
    public enum SosTeamType
    {
        Trial = 0,
        Legacy = 1,
        BasicConcurrent = 2,
        WithComputers = 3,
        Enterprise = 4,
        BasicNamedUser = 5,
        Teams = 6
    }

    /// <summary>
    /// Backed by Int16, so each value fits in two bytes and a cast from a short keeps the number.
    /// Implicit values run from Unknown (0) to WriteLog (5).
    /// </summary>
    public enum ToolSessionMsgType : Int16
    {
        Unknown = 0,
        /// <summary>
        /// ToolSession双方向のテキスト交信用
        /// </summary>
        Auth,
        ConnectInfo,
        Command,
        Heartbeat,
        WriteLog,
    };
    /// <summary>
    /// Also Int16. Only Common is numbered; the rest count up by one, so AuthAck is 6 and
    /// CommandNotifyConfig is 16, and inserting a member moves every later number. The sub types
    /// form one list shared by all ToolSessionMsgType values, not one list per type.
    /// </summary>
    public enum ToolSessionMsgSubType : Int16
    {
        Common = 0,
        CommandClipboard,
        CommandActivate,
        CaptionChanged,
        CommandAPI,
        CommandShowSendDebugLog,
        AuthAck,
        ConnectInfoUrl,
        WriteLogInfo,
        CommandLaunchRemoteUsbServer,
        CommandLaunchDiagnosticTool,
        CommandLaunchServiceDesk,
        CommandSpidLogout,
        HeartbeatSendKibana,
        CommandConnectWebSocket,
        HeartbeatSendNotification,
        CommandNotifyConfig,
    };



    /// <summary>
    /// IP Remote O、FPS、codec settingなどを利用する時は、
    /// ManageressionSettings.csのIrisPerformanceConfig.SettingsとVideoCodec.Settingsを利用する。
    /// 
    /// 
    /// *_LEGACYキー4.8.3の外見と同じである、profileはLOW、DEFAULTとULTRA。
    /// 
    /// *_BALANCEキー5.3から追加された機能、profile以外は同じ
    /// </summary>
    public enum PerformanceFpsSetting
    {
        /// <summary>
        /// FpsLow to FpsUltraHigh take 0 to 3. FpsWarp and FpsMax jump to 10 and 11, leaving 4 to 9
        /// unnamed, so an order test such as value &gt;= FpsHigh also takes in FpsWarp and FpsMax.
        /// </summary>
        FpsLow = 0,
        FpsMid,
        FpsHigh,
        FpsUltraHigh,

        // new java/js naming
        FpsWarp = 10,
        /// <summary>
        /// One past FpsWarp.
        /// </summary>
        FpsMax = 11,
    };

    // SessionTerminateWindow
    public enum NotSupportChatType
    {
        /// <summary>
        /// Explicit 0 to 2; None is the zero default.
        /// </summary>
        None = 0,
        FeatureSet = 1,
        SRS = 2,
    }
}
