/*
 * Decodes two 12-bit samples from an eight-byte frame; any other length leaves both at 0.
 */
namespace TeldaLor.BLE_PcLink.Meter.Record
{
    public class Spo2Wave
    {
        private  int iWave_0;
        public int Wave0
        {
            get { return iWave_0; }
        }
        private int iWave_1;
        public int Wave1
        {
            get { return iWave_1; }
        }

       

        public Spo2Wave(byte[] DataBytes)
        {
            //高位Wave 0, 低位Wave 1
            if (DataBytes.Length == 8)
            {
                // Only the low four bits of the high byte are kept: bytes 5 = 0x1F and 4 = 0x20
                // give 0xF20 = 3872.
                iWave_1 = shift_L( DataBytes[3]&15 , 8 ) + DataBytes[2];
                iWave_0 = shift_L( DataBytes[5]&15, 8 ) + DataBytes[4];
            }

           
        }
        private static int shift_L(int shift, int count)
        {
            return shift << count;
        }
    }
}
