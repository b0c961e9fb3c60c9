/*
 * Holds a Timer reference, set by the constructor or the public field.
 */
using System.Threading;

namespace FenbeRex.Gps
{
    internal class TimerState
    {
        public Timer Timer;
        public TimerState()
        {
        }
        public TimerState(Timer timer)
        {
            this.Timer = timer;
        }
    }
}
