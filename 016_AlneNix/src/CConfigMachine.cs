namespace AlneNix
{
    /// <summary>
    /// Fixed limits of this NVR model.
    /// </summary>
    public class CConfigMachine
    {
        /// <summary>
        /// A recording file is closed after this many minutes; zero or less keeps files open
        /// until they reach CConfig.BaseFileSize, which is then reserved on disk at once.
        /// </summary>
        public int CLOSE_AVI_BY_MIN = 10;
        public int MAX_REC_CHANNEL = 16;
        public int MAX_HDD_SLOT_NUM = 4;
        public bool DisableAudioIn = false;
    }
}
