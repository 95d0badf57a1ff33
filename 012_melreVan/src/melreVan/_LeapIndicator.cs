namespace melreVan
{
    /// <summary>
    /// 时间服务器闰秒指示枚举
    /// </summary>
    public enum _LeapIndicator
    {
        /// <summary>
        /// 无告警
        /// </summary>
        NoWarning = 0,
        /// <summary>
        /// 此分钟最后一分钟有61秒
        /// </summary>
        LastMinute61 = 1,
        /// <summary>
        /// 此分钟最后一分钟有59秒
        /// </summary>
        LastMinute59 = 2,
        /// <summary>
        /// 告警条件（时钟未同步）
        /// </summary>
        Alarm = 3
    };
}
