/*
 * Mutable record of one lap: its number, the elapsed time where the lap begins and the lap's
 * duration, both in seconds, since the writer turns their sum into the lap's end time in 100 ns
 * ticks.
 */
namespace BeldeVel.DataFileAccess.Pi
{
    class PiLapTimeItem
    {
        private int lapNumber;

        public int LapNumber
        {
            get { return lapNumber; }
            set { lapNumber = value; }
        }

        private double elapsedTime;

        public double ElapsedTime
        {
            get { return elapsedTime; }
            set { elapsedTime = value; }
        }

        private double lapTime;

        public double LapTime
        {
            get { return lapTime; }
            set { lapTime = value; }
        }

        public PiLapTimeItem(int lapNumber, double elapsedTime, double lapTime)
        {
            this.LapNumber = lapNumber;
            this.ElapsedTime = elapsedTime;
            this.LapTime = lapTime;
        }
    }
}
