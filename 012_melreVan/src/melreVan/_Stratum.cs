namespace melreVan
{
    /// <summary>
    /// 时间服务器层级枚举
    /// </summary>
    public enum _Stratum
    {
        /// <summary>
        /// 未指定。
        /// </summary>
        Unspecified = 0,
        /// <summary>
        /// 基本参考时钟
        /// </summary>
        PrimaryReference = 1,
        /// <summary>
        /// 第二参考时钟
        /// </summary>
        SecondaryReference = 2,
        /// <summary>
        /// 保留
        /// </summary>
        Reserved = 3
    };
}
