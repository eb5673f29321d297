using System.Collections.Generic;

namespace libPrivifen
{
    /// <summary>
    /// Cuts the bytes received from the console into SOH…EOT frames, however they arrive; bytes
    /// outside a frame are dropped.
    /// </summary>
    internal class cPacketFramer
    {
        private List<byte> _frame;

        public List<List<byte>> Add(byte[] data, int count)
        {
            List<List<byte>> frames = new List<List<byte>>();
            for (int i = 0; i < count; i++)
            {
                if (data[i] == 1) { _frame = new List<byte>(); }
                if (_frame == null) { continue; }
                _frame.Add(data[i]);
                if (data[i] == 4)
                {
                    frames.Add(_frame);
                    _frame = null;
                }
            }
            return frames;
        }
    }
}
