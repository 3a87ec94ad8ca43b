/*
 * Wraps the single profile-iop byte of a profile-level-id so that its constraint flags can be read
 * and set in place. Each ConstraintSet property reads or writes one bit of that byte through
 * DataBuffer.Read1 and Write1, and ProfileLevelId.ToString reads the whole byte back.
 */
namespace VALMEBEX.IceLink.H264
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class ProfileIop
    {
        public bool ConstraintSet0
        {
            get { return DataBuffer.Read1(0, 0); }
            set { DataBuffer.Write1(value, 0, 0); }
        }

        public bool ConstraintSet1
        {
            get { return DataBuffer.Read1(0, 1); }
            set { DataBuffer.Write1(value, 0, 1); }
        }

        public bool ConstraintSet2
        {
            get { return DataBuffer.Read1(0, 2); }
            set { DataBuffer.Write1(value, 0, 2); }
        }

        public DataBuffer DataBuffer { get; private set; }

        public ProfileIop(byte profileIop)
        {
            DataBuffer = DataBuffer.Wrap(new byte[1] { profileIop });
        }
    }
}
