using System;

namespace FileHandling
{
    public interface IUABusConnection : IDisposable
    {
        void Connect(string commString);

        void Disconnect();

        /// <returns>40 byte esatti</returns>
        byte[] SafeDataRead();

        /// <param name="data">la len delk buffer passato dovrà essere 40 byte</param>
        void SafeDataWrite(byte[] data);

        UInt32 ObjectRead_Unsafe(UInt16 index, byte subindex);

        bool IsConnected { get; }
    }
}
