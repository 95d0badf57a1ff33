namespace PTZInterface
{
    /// <summary>
    /// Pan, tilt, zoom, focus, iris and preset control of a camera. A bStart of true starts the
    /// motion at Speed; false stops it.
    /// </summary>
    public interface IPTZControl
    {
        void PanLeft(bool bStart, int Speed);
        void PanRight(bool bStart, int Speed);
        void TiltUp(bool bStart, int Speed);
        void TiltDown(bool bStart, int Speed);
        void ZoomIn(bool bStart, int Speed);
        void ZoomOut(bool bStart, int Speed);
        void FocusNear(bool bStart, int Speed);
        void FocusFar(bool bStart, int Speed);
        void IrisClose(bool bStart, int Speed);
        void IrisOpen(bool bStart, int Speed);
        void SetPreset(int PresetID);
        void GoPreset(int PresetID);
        void AutoFocus(bool bEnabled);
        void AutoIris(bool bEnabled);
    }
}
