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
        BackendTemporary
    };
}
