namespace melreVan
{
    /// <summary>
    /// 时间服务器工作模式枚举
    /// </summary>
    public enum _Mode
    {
        /// <summary>
        /// 对称主动。
        /// </summary>
        SymmetricActive = 0,
        /// <summary>
        /// 对称被动。
        /// </summary>
        SymmetricPassive = 1,
        /// <summary>
        /// 客户端
        /// </summary>
        Client = 2,
        /// <summary>
        /// 服务器
        /// </summary>
        Server = 3,
        /// <summary>
        /// 广播
        /// </summary>
        Broadcast = 4,
        /// <summary>
        /// 未知
        /// </summary>
        Unknown = 5
    }
}
