/*
 * Measures time with the Windows high-resolution performance counter and derives a
 * frames-per-second figure. The constructor reads the counter frequency once. Start records the
 * reference count that GetElapsedTime measures from, and it resets the window that GetFPS keeps
 * between calls, so Start should come first.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;

namespace AlneNix
{
    public class CAdvanceTimer
    {
        [DllImport("winmm.dll", EntryPoint = "timeBeginPeriod", SetLastError = true)]
        public static extern uint TimeBeginPeriod(uint uMilliseconds);

        [DllImport("winmm.dll", EntryPoint = "timeEndPeriod", SetLastError = true)]
        public static extern uint TimeEndPeriod(uint uMilliseconds);

        [DllImport("kernel32", EntryPoint = "QueryPerformanceFrequency")]
        [SuppressUnmanagedCodeSecurity]
        public static extern bool QueryPerformanceFrequency(ref long PerformanceFrequency);
        [DllImport("kernel32", EntryPoint = "QueryPerformanceCounter")]
        [SuppressUnmanagedCodeSecurity]
        public static extern bool QueryPerformanceCounter(ref long PerformanceCount);


        /// <summary>
        /// Counter ticks per second from QueryPerformanceFrequency; every conversion to seconds
        /// divides by it.
        /// </summary>
        private long _TicksPerSecond = 0;
        private bool _IsUsingQPF;
        private long _StartTime;
        private long _LastElapsedTime = 0;
        private int _FPSCount = 0;
        private float _FPS = 0;
        private long _StopTime;

        public CAdvanceTimer()
        {
            _TicksPerSecond = 0;
            _FPSCount = 0;
            _LastElapsedTime = 0;
            _FPS = 0;

            _IsUsingQPF = QueryPerformanceFrequency(ref _TicksPerSecond);
        }
        public void Start()
        {
            _FPSCount = 0;
            _LastElapsedTime = 0;
            _FPS = 0;
            QueryPerformanceCounter(ref _StartTime);
        }
        /// <summary>
        /// The code multiplies before it divides so that small units keep their precision. For
        /// example, with 10,000,000 ticks per second, a 25,000,000-tick gap and iBase 1000, the
        /// result is 2500 (milliseconds).
        /// </summary>
        public Int64 GetElapsedTime(int iBase)
        {
            QueryPerformanceCounter(ref _StopTime);

            return ((_StopTime - _StartTime) * iBase / _TicksPerSecond);
        }
        /// <summary>
        /// Call this once per frame. A zero in _LastElapsedTime marks an unseeded window, so the
        /// first call after Start only records the counter and returns 0. Each later call counts
        /// one frame. Once a second or more has passed, the rate is the count divided by the
        /// seconds, e.g. the 75th call at 1.25 s gives 60.
        /// </summary>
        public float GetFPS()
        {
            if (_LastElapsedTime == 0) QueryPerformanceCounter(ref _LastElapsedTime);

            else
            {
                long lnTimeCount = 0;

                //FPS 갱신 횟수 증가
                _FPSCount++;

                if (QueryPerformanceCounter(ref lnTimeCount))
                {
                    //경과 시간 계산(단위: 초)
                    float fTimeDuration = (float)(lnTimeCount - _LastElapsedTime) / (float)_TicksPerSecond;

                    //1초 마다 FPS 갱신
                    if (fTimeDuration >= 1)
                    {
                        _FPS = _FPSCount / fTimeDuration;

                        //변수 리셋
                        _FPSCount = 0;
                        _LastElapsedTime = lnTimeCount;
                    }
                }
            }

            //결과 리턴
            return _FPS;
        }


    }

}
