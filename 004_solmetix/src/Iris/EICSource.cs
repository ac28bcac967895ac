namespace solmetix.Iris
{
    public enum EICSource
    {
        Local = 0,
        /// <summary>
        /// Backend is 1 and BackendTemporary is 2.
        /// </summary>
        Backend,

        /// <summary>
        /// 一時的にバックエンドに設定リストを投げるだけ、ローカルEICリストは変わらない。
        /// </summary>
        BackendTemporary,

        /// <summary>
        /// Given on the command line; wins over the backend in EICSetting.GetV4Setting.
        /// </summary>
        CLI,

        /// <summary>
        /// The count of sources; EICSetting sizes its slots by it, so it stays last.
        /// </summary>
        Max
    };
}
