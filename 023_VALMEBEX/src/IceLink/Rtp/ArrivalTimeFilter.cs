namespace VALMEBEX.IceLink.Rtp
{
    internal class ArrivalTimeFilter
    {
        private double _TimeToSendOffset; // estimated send offset of link in milliseconds
        private int _PacketGroupSize; // size of the most previous packet group in bytes
        private double _E11; // estimate error covariance matrix
        private double _E12;
        private double _E21;
        private double _E22;
        private long[] _InterdepartureTimes; // keep track of the inter-departure times of the last K 
        private long _Observation; // keep track of total number of inter-departure time observations; start at 0
        private double _Variance; // variance estimate (used to normalize inter-departure time)
        private double _Bitrate = 1; // estimated bitrate of link in bytes/millisecond 

        // process covariance matrix of the system state (assume both measurements and state evolution are uncorrelated)
        static double _Q11 = MathAssistant.Pow(10, -13);
        static double _Q12 = 0.0;
        static double _Q21 = 0.0;
        static double _Q22 = MathAssistant.Pow(10, -3);

        static double _Chi = 0.05;  // exponential filter constant used in variance estimation
        static int _K = 5; // number of previous inter-departure times to keep track of in order to estimate the variance

        public ArrivalTimeFilter()
        {
            _InterdepartureTimes = new long[_K];
        }

        public Pair<long, long> Smooth(int interDepartureTime, int interArrivalTime, int packetGroupSize)
        {
            // The ring buffer slot cycles through 0.._K-1, so only the last _K inter-departure
            // times are kept.
            int index = (int) (_Observation % _K);
            _InterdepartureTimes[index] = interDepartureTime;

            // k_{i,lambda} = T_i,lambda - T_{i-1,lambda} is the difference in arrival times between two packet groups
            int interArrivalTimeDiff = interArrivalTime - interDepartureTime;

            // L_{i-1} = (L_i - L_{i-1})/C_i is the propagation delay across two packet groups. Here we approximate: 
            // L_{i-1} = (L_i - L_{i-1}) where L is measured in bytes.
            int propagationDelay = packetGroupSize - _PacketGroupSize;

            // d(i) = k_{i,lambda} - L_{i-1}/C_i measures the difference between 
            // inter-departure time and the propagation delay across two packet groups.
            double tau = interArrivalTimeDiff - propagationDelay/_Bitrate - _TimeToSendOffset;

            // q(i) estimated variance of d(i) from most recent C packet groups
            long max = 0;
            int i;
            // Before _K observations only the filled slots are scanned; after that all _K are.
            for (i = 0; i <= _Observation && i < _K; i++)
            {
                max = MathAssistant.Max(_InterdepartureTimes[i], max);
            }
            // The exponent uses floating-point division; a max of 0 gives an infinite exponent,
            // making A equal 0.
            double A = MathAssistant.Pow(1.0 - _Chi, 30.0 / (1000.0 * max)); // care: arrival time on packetized packet is at the end, so inter-departure time need to be reduced by the size of a packetgroup
            double normD = tau;
            // After the first few observations, outliers above three standard deviations are
            // clipped before they feed the variance.
            if (3 * MathAssistant.Sqrt(_Variance) < tau && _Observation > 2)
            {
                normD = 3 * MathAssistant.Sqrt(_Variance);
            }
            // The variance never drops below 1, which keeps the square root used for clipping
            // positive.
            _Variance = MathAssistant.Max(A * _Variance + (1 - A) * normD * normD, 1);
                
            double H0 = (_E11 + _Q11) * propagationDelay + _E12 + _Q12;
            double H1 = (_E21 + _Q21) * propagationDelay + _E22 + _Q22;

            double inv = (propagationDelay * (_E11 + _Q11) + (_E21 + _Q21)) * propagationDelay + propagationDelay * (_E12 + _Q12) + _E22 + _Q22 + _Variance;
            double Ke0 = H0 / inv;
            double Ke1 = H1 / inv;

            // E(i) = (I - K(i) h(i)^T) (E(i-1) + Q)
            _E11 = _E11 + _Q11 - Ke0 * H0;
            _E12 = _E12 + _Q12 - Ke0 * H1;
            _E21 = _E21 + _Q21 - Ke1 * H0;
            _E22 = _E22 + _Q22 - Ke1 * H1;
                
            // The filter state is 1/C, so the gain updates the inverse of the bitrate.
            double scalingFactor = 1 / _Bitrate + tau * Ke0;
            // An exact zero would make 1 / scalingFactor infinite, so it is replaced with a small
            // value.
            if (scalingFactor == 0)
            {
                scalingFactor = 0.001; // make sure we don't divide by zero.
            }
            double tempBitrate = 1 / scalingFactor;
            // Updates that would leave the bitrate zero or negative are discarded and the previous
            // estimate is kept.
            if(tempBitrate > 0)
            {
                _Bitrate = tempBitrate;
            }
            

            double tempTimeToSendOffset = _TimeToSendOffset + tau * Ke1;
            // The offset only ever takes positive values; a non-positive update is dropped.
            if (tempTimeToSendOffset > 0)
            {
                _TimeToSendOffset = tempTimeToSendOffset;
            }
            

            // The group size is stored last because the next call measures its size change against
            // it.
            _PacketGroupSize = packetGroupSize;
            _Observation++;
            // Both results are truncated toward zero when cast to long.
            return new Pair<long, long>((long)_Bitrate, (long)_TimeToSendOffset);
        }

    }
}
