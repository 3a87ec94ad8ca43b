/*
 * Holds an integer range, Start and Stop, set together by the constructor and changeable later
 * through public setters.
 */
namespace VALMEBEX.IceLink.Ice
{
    internal class PreferenceSpeedBlock
    {
        public int Start
        {
            get; set;
        }
        public int Stop
        {
            get; set;
        }

        

        public PreferenceSpeedBlock(int start, int stop)
        {
            Start = start;
            Stop = stop;
        }
    
    }
}
