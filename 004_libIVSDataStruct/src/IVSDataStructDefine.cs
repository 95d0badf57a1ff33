namespace libIVSDataStruct
{
    /// <summary>
    ///     Motion Enhanced 报警类型
    /// </summary>
    public enum IVSTypes : byte
    {
        /// <summary>
        ///     入侵检测
        /// </summary>
        DetectionZone = 0x00,

        /// <summary>
        ///     遗弃
        /// </summary>
        Abandon = 0x01,

        /// <summary>
        ///     失窃
        /// </summary>
        Removal = 0x02,

        /// <summary>
        ///     人脸/口罩
        /// </summary>
        Face = 0x03,

        /// <summary>
        ///     视频异常
        /// </summary>
        Tampering = 0x04,

        /// <summary>
        ///     车牌识别
        /// </summary>
        LPR = 0x05,

        /// <summary>
        ///     火焰
        /// </summary>
        Flame = 0x06,

        /// <summary>
        ///     禁止区
        /// </summary>
        ForbiddenZone = 0x07,

        /// <summary>
        ///     越界
        /// </summary>
        Tripwire = 0x08,

        /// <summary>
        ///     失去目标
        /// </summary>
        Lost = 0x09,

        /// <summary>
        ///     人群
        /// </summary>
        Crowd = 0x0A,

        /// <summary>
        ///     人数计算
        /// </summary>
        PeopleCounting = 0x0B,

        /// <summary>
        ///     打架
        /// </summary>
        Fighting = 0x0C,

        /// <summary>
        ///     跌倒
        /// </summary>
        Fall = 0x0D,

        /// <summary>
        ///     区域滞留 (徘徊)
        /// </summary>
        Loitering = 0x0E,

        /// <summary>
        ///     拥挤区
        /// </summary>
        Occupied = 0x0F,

        /// <summary>
        ///     目标检测
        /// </summary>
        ObjectDetect = 0x10,

        /// <summary>
        /// Sits apart from the contiguous analytics codes at the top of the byte range.
        /// </summary>
        Motion = 0xFF // 移动侦测
    }

    /// <summary>
    ///     厂商类型
    /// </summary>
    public enum IVSVendors : byte
    {
        /// <summary>
        ///     TX
        /// </summary>
        TX = 0x00,

        /// <summary>
        ///     TDV
        /// </summary>
        TDV = 0x01,

        /// <summary>
        ///     CYUT
        /// </summary>
        CYUT = 0x02
    }

    /// <summary>
    /// Names the flame detection method and how two detectors combine; nothing here reads it.
    /// </summary>
    public enum FlameRules : byte
    {
        /// <summary>
        ///     离散小波算法 TX/CYUT
        /// </summary>
        DWT = 0,

        /// <summary>
        ///     CNN神经网络算法 TX
        /// </summary>
        DNN,

        /// <summary>
        ///     DNN与DWT 同时报警
        /// </summary>
        AND,

        /// <summary>
        ///     DNN或DWT报警
        /// </summary>
        OR
    }
}
