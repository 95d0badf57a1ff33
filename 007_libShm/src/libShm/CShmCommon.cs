namespace libShm
{
    ///<summary>
    ///Read/Write status for SHM operation
    ///</summary>
    internal enum ShmStatus : byte 
    { 
        /// <summary>
        /// Stored as one byte per slot in the status map. Zero means writable, so the reader frees
        /// a slot by writing 0.
        /// </summary>
        CanWrite = 0,
        CanRead = 1,
    }

    public enum ShmModes : int 
    {
        SHM_NONE = 0,
        SHM_READ = 0x01,
        SHM_WRITE = 0x02,
        /// <summary>
        /// Bit flags, so SHM_ALL is 3.
        /// </summary>
        SHM_ALL = (SHM_READ | SHM_WRITE),
    }

    public enum VsvcModes: byte
    {
        Decode_Host = 0,//Host buffer read data to decode --> bmp to shm
        Decode_Client = 1,//Client buffer write data (read from file) -->  file to shm(each time only one image file content per loop)
        Encode_Host = 2,//Host buffer write data to encode --> bmp to shm
        Encode_Client = 3,//Client buffer read data --> shm to file(each time only one image file content per loop)
    }
}
