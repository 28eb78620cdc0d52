// Stand-in for the handheld's unit ID, which the device platform reads from its hardware.
// Here the ID is 8 bytes derived from this machine's name: stable on this machine.
using System;
using System.Security.Cryptography;
using System.Text;

namespace UnitId
{
    public static class DeviceUnitId
    {
        public static byte[] Get()
        {
            using (SHA1 clsSha1 = SHA1.Create())
            {
                byte[] abyHash = clsSha1.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName));
                byte[] abyId = new byte[8];
                Array.Copy(abyHash, abyId, abyId.Length);
                return abyId;
            }
        }
    }
}
