/*
 * Hands out integer file handles counting up from 11, with each call getting the next value.
 */
namespace DSSIO
{
    internal static class FileHandler
    {
      
        private static int _handle = 11;
        private static object HandleLock = new object();
        internal static int GetFileHandle()
        {
            int pos = 0;
            // Reading and incrementing under one lock stops two concurrent callers from getting
            // the same handle.
            lock (HandleLock)
            {
                pos = _handle;
                _handle++;
            }
            return pos;
        }
    }


}
