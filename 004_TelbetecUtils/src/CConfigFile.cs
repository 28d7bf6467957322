/*
 * Reads named text blocks out of one packed configuration file that sits next to the executing
 * assembly with the extension bdc. The stream, the reader and the block directory are static and
 * shared by all instances. SOpenConfigFile opens them once, and TestConfigFile checks the 16-byte
 * header, the checksum and the trailing directory. After that, block "#" must carry a supported
 * FileVersion line. Each instance keeps only the offset and length of one block, which OpenFile
 * finds and ReadWholeStr reads; bytes after the header are XORed with a constant, and an opening
 * failure stays in a static error code.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Diagnostics;
using System.Reflection;
using System.IO;

namespace Telbetec.Utils
{
    /// <summary>
    /// Result codes used both per instance (m_ErrCode) and by the static opening path
    /// (s_GlobalError); AllOk is the zero value, so an unset s_GlobalError means no error yet.
    /// </summary>
    internal enum eFileRetVal : int
    {
        AllOk,
        ErrorOpeningFile,

        ConfigFileNotFound,
        ConfigDataError,
        ConfigFileVersionError_OldVersion,
        ConfigFileVersionError_NewerVersion,
        ConfigFileVersionError_DataMismatch,

        FileNotFound,
        FileNotOpen,
        NoData,
        EndOfFile
    }


    /// <summary>
    /// Configuration file class
    /// </summary>
    [DebuggerDisplay("ConfigFile: File = \"{m_FileName}\", \nLast Error = {m_ErrCode}")]
    internal class CConfigFile : CAbstractDataFile
    {
        /// <summary>
        /// Exception whose message is derived from a result code; the parameterless form uses the
        /// current static CfgFileError.
        /// </summary>
        public sealed class DataException : Exception
        {
            public DataException()
                : base(MakeMessage(CConfigFile.CfgFileError))
            {
            }

            public DataException(eFileRetVal f_Error)
                : base(MakeMessage(f_Error))
            {
            }

            private static string MakeMessage(eFileRetVal f_Error)
            {
                switch (f_Error)
            {
                // Null makes the base Exception fall back to its default message.
                case eFileRetVal.AllOk:
                        return null;
                case eFileRetVal.ConfigDataError:
                        return "Configuration file contains wrong data.";
                case eFileRetVal.ConfigFileNotFound:
                        return "Configuration file not found.";
                case eFileRetVal.ConfigFileVersionError_DataMismatch:
                        return "Configuration file data are not correct.";
                case eFileRetVal.ConfigFileVersionError_NewerVersion:
                        return "Newer configuration file. Please update FiStore.";
                case eFileRetVal.ConfigFileVersionError_OldVersion:
                        return "Old configuration file found. This version is no longer supported. Update server package.";
                // Low-level read failures all share one message about missing or incomplete
                // definitions.
                case eFileRetVal.ErrorOpeningFile:
                case eFileRetVal.FileNotFound:
                case eFileRetVal.FileNotOpen:
                case eFileRetVal.NoData:
                case eFileRetVal.EndOfFile:
                        return "Configuration file is wrong or incomplette. Missing neccessary data definitions";
            default:
                        return "Unknown configuration file error: " + f_Error.ToString();
            }
        }
        }


        public static void SDispose()
        {
            CloseCfgFile();
        }

        /// <summary>
        /// Mask XORed onto every byte ReadBytes returns while s_FileVersion is non-zero.
        /// </summary>
        private const byte c_ConstXor = 0x55;

        /// <summary>
        /// Shared by all instances; each read first sets s_FileStream.Position, so reads from
        /// different instances must not interleave.
        /// </summary>
        protected static BinaryReader s_BinaryFile = null;
        protected static FileStream s_FileStream = null;

        /// <summary>
        /// Directory lines of the form name|length, in the same order as the blocks stored after
        /// the header; null means the directory is not loaded.
        /// </summary>
        protected static string[] s_FileListArray;
        /// <summary>
        /// Header version word; it is 0 while the header itself is read, so those bytes are not
        /// unmasked.
        /// </summary>
        protected static ushort s_FileVersion;

        /// <summary>
        /// Once this holds an error it stays, and SOpenConfigFile returns it at once instead of
        /// trying again.
        /// </summary>
        protected static eFileRetVal s_GlobalError;

        public static eFileRetVal CfgFileError
        {
            get { return s_GlobalError; }
        }


        /// <summary>
        /// Absolute offset of the opened block; 0 means no block is open, because real blocks start
        /// at 16 or later.
        /// </summary>
        protected int m_CurrentFileStart = 0;
        protected int m_CurrentFileLength = 0;

        protected string m_FileName = null;
        protected eFileRetVal m_ErrCode;

        /// <summary>
        /// Records the code as this instance's last error and returns it.
        /// </summary>
        protected eFileRetVal ExitFnct(eFileRetVal f_ErrCode)
        {
            return m_ErrCode = f_ErrCode;
        }

        /// <summary>
        /// Records the code and returns false, for the bool-returning read methods.
        /// </summary>
        protected bool ExitFnctBool(eFileRetVal f_ErrCode)
        {
            m_ErrCode = f_ErrCode;
            return false;
        }


        /// <summary>
        /// Finds the named block in the directory, opening the shared file first if needed, and
        /// stores its offset and length in this instance.
        /// </summary>
        public override eFileRetVal OpenFile(string f_FileName)
        {
            if (!string.IsNullOrEmpty(m_FileName))
                Close();

            m_FileName = f_FileName;

            // Zero the real position in the file
            m_CurrentFileStart = 0;
            m_CurrentFileLength = 0;

            // Open config file
            if ((s_FileListArray == null) && (SOpenConfigFile() != eFileRetVal.AllOk))
                return s_GlobalError;

            // Try to find the proper file
            try
            {
                // Blok header is 16 bytes long
                m_CurrentFileStart = 16;

                // Blocks are stored back to back after the 16-byte header, so a block starts at 16
                // plus the lengths of all earlier entries; with entries #|20 and a.cfg|100, a.cfg
                // starts at 36 with length 100.
                foreach (string strFile in s_FileListArray)
                {
                    string[] parts = strFile.Split('|');
                    int length = int.Parse(parts[1]);

                    // Names are compared exactly, ordinal and case-sensitive.
                    if (parts[0].Equals(f_FileName))
                    {
                        m_CurrentFileLength = length;
                        break;
                    }
                    else
                        m_CurrentFileStart += length;
                }
            }
            catch
            {
                // A directory line with no separator or a non-numeric length throws, and the
                // search ends as not found.
                m_CurrentFileStart = 0;
                m_CurrentFileLength = 0;
            }

            // A matching entry with length 0 is treated the same as a missing one.
            if (m_CurrentFileLength != 0)
                return ExitFnct(eFileRetVal.AllOk);

            // nothing has been found, return an error
            m_CurrentFileStart = 0;
            return ExitFnct(eFileRetVal.FileNotFound);
        }


        /// <summary>
        /// Replaces the last three characters of the assembly path, so Lib.dll becomes Lib.bdc.
        /// </summary>
        protected static string GetConfigFileName()
        {
            string Name;
            Name = Assembly.GetExecutingAssembly().Location;
            Name = Name.Substring(0, Name.Length - 3) + "bdc";
            return Name;
        }


        /// <summary>
        /// On an error, closes the shared reader and stream and drops the directory; in every case,
        /// stores the code in s_GlobalError and returns it.
        /// </summary>
        protected static eFileRetVal SFileOpeningError(eFileRetVal f_ErrorCode)
        {
            if (f_ErrorCode != eFileRetVal.AllOk)
            {
                if (null != s_BinaryFile)
                    try { s_BinaryFile.Close(); }
                    catch { }
                if (null != s_FileStream)
                    try { s_FileStream.Close(); s_FileStream.Dispose(); }
                    catch { }

                s_FileListArray = null;
            }
            s_GlobalError = f_ErrorCode;
            return f_ErrorCode;
        }

        /// <summary>
        /// Opens the shared file once, validates it and checks the FileVersion line of block "#";
        /// each exit goes through SFileOpeningError.
        /// </summary>
        protected static eFileRetVal SOpenConfigFile()
        {
            if (CfgFileError != eFileRetVal.AllOk)
                return CfgFileError;

            if (null == s_FileStream) // create it if not exists
                try
                {
                    // get file name
                    string Path = GetConfigFileName();
                    s_FileStream = new FileStream
                        (
                            path: Path,
                            mode: FileMode.Open,
                            access: FileAccess.Read,
                            share: FileShare.Read
                        );
                }
                catch { return SFileOpeningError(eFileRetVal.ConfigFileNotFound); }

            if (null == s_BinaryFile)
                try
                {
                    s_BinaryFile = new BinaryReader(s_FileStream);
                }
                catch { SFileOpeningError(eFileRetVal.ConfigFileNotFound); }

            // TestConfigFile also loads s_FileListArray, which the OpenFile call below needs so
            // that it does not call back into this method.
            eFileRetVal rVal = TestConfigFile();
            if (rVal != eFileRetVal.AllOk)
                return SFileOpeningError(rVal);

            // OK, we are going to read file list
            CConfigFile PoorFile = new CConfigFile();
            // Block "#" holds the version text; if it is absent, the file is reported as an old
            // version.
            rVal = PoorFile.OpenFile("#");
            if (rVal != eFileRetVal.AllOk)
                return SFileOpeningError(eFileRetVal.ConfigFileVersionError_OldVersion);

            string[] strConfigList;
            if (!PoorFile.ReadWholeArray(out strConfigList))
                return SFileOpeningError(eFileRetVal.ConfigFileVersionError_DataMismatch);

            // config file must contain FileVersion indication, it must be on the first line
            if (strConfigList == null || strConfigList.Length == 0)
                return SFileOpeningError(eFileRetVal.ConfigFileVersionError_DataMismatch);

            try
            {
                string line = strConfigList[0];
                if (line == null || !line.StartsWith("FileVersion="))
                    return SFileOpeningError(eFileRetVal.ConfigFileVersionError_DataMismatch);
                // Skips the 12 characters of FileVersion= and parses the rest; text that is not a
                // number lands in the catch.
                int version = int.Parse(line.Remove(0, 12));

                // The version must lie between the minimum and the current supported value, both
                // inclusive.
                if (version > s_CUR_CONFIG_VERSION)
                    return SFileOpeningError(eFileRetVal.ConfigFileVersionError_NewerVersion);
                if (version < s_MIN_CONFIG_VERSION)
                    return SFileOpeningError(eFileRetVal.ConfigFileVersionError_OldVersion);
            }
            catch { return SFileOpeningError(eFileRetVal.ConfigFileVersionError_DataMismatch); }

            // rVal is AllOk here, which clears s_GlobalError and leaves the file open.
            return SFileOpeningError(rVal);
        }

        /// <summary>
        /// Close configuration file
        /// </summary>
        public static eFileRetVal CloseCfgFile()
        {
            // If the file was never opened, the null access throws and ErrorOpeningFile is
            // returned; the fields are reset only after both closes succeed.
            try
            {
                s_FileStream.Close();
                s_BinaryFile.Close();

                s_FileStream = null;
                s_BinaryFile = null;
                s_FileListArray = null;
            }
            catch { return eFileRetVal.ErrorOpeningFile; }

            return eFileRetVal.AllOk;
        }


        /// <summary>
        /// Forgets only this instance's block; the shared file stays open.
        /// </summary>
        public override eFileRetVal Close()
        {
            m_CurrentFileStart = 0;
            m_CurrentFileLength = 0;
            m_FileName = null;

            return ExitFnct(eFileRetVal.AllOk);
        }



        /// <summary>
        /// Test configuration file consistency
        /// </summary>
        protected static eFileRetVal TestConfigFile()
        {
            // The result becomes ConfigDataError once seeking works and AllOk only after every
            // check passes; any exception returns the last value set.
            eFileRetVal RetVal = eFileRetVal.ErrorOpeningFile;

            try
            {
                s_FileStream.Seek(0, SeekOrigin.Begin);

                s_FileStream.Position = 0;
                RetVal = eFileRetVal.ConfigDataError;

                byte[] Data;
                uint Crc32, Crc32Calc, FileSize;

                s_FileVersion = 0;
                // The header holds 6 tag bytes, a 2-byte version, a 4-byte CRC and a 4-byte data
                // size, all little-endian; the tag is read while s_FileVersion is 0, so it is not
                // unmasked.
                Data = ReadBytes(6);

                s_FileVersion = s_BinaryFile.ReadUInt16();
                Crc32 = s_BinaryFile.ReadUInt32();
                FileSize = s_BinaryFile.ReadUInt32();
                // The CRC is computed after the version is known, so it covers the unmasked bytes
                // from offset 16 to the end of the file.
                Crc32Calc = CalculateCRC32();

                // Check the file CRC
                if (Crc32Calc != Crc32)
                    return RetVal;

                Encoding Ascii = Encoding.ASCII;
                string tmpString = Ascii.GetString(Data);
                if (!tmpString.Equals("E50cfg"))
                    return RetVal;

                // Check the file version
                if (s_FileVersion != 1)
                    return eFileRetVal.ConfigFileVersionError_NewerVersion;

                // Check if file size matches
                if (FileSize >= s_FileStream.Length)
                    return RetVal;

                // The directory text follows the data area and runs to the end of the file, which
                // is why the data size must be smaller than the file length.
                s_FileStream.Position = 16 + FileSize;
                Data = ReadBytes((int)(s_FileStream.Length - 16 - FileSize));
                s_FileListArray = SplitStringToLines(Ascii.GetString(Data));

                // now we will test the size of all files

                int FileListSize = 0;
                foreach (string strFile in s_FileListArray)
                {
                    string[] parts = strFile.Split('|');
                    int length = int.Parse(parts[1]);
                    FileListSize += length;
                }
                // The directory lengths must add up exactly to the header's data size; a bad
                // directory line throws and leaves ConfigDataError.
                if (FileListSize == FileSize)
                    RetVal = eFileRetVal.AllOk;
            }
            catch { }

            return RetVal;
        }


        /// <summary>
        /// Feeds the stream from offset 16 to its end into the CRC in 10 KiB blocks; a short block
        /// ends the loop, so 25000 bytes are read as 10240, 10240 and 4520, and an exact multiple
        /// ends with an empty read.
        /// </summary>
        protected static uint CalculateCRC32()
        {
            CCRC32 Crc32Calculator = new CCRC32();

            int BufferSize = 10 * 1024;
            s_FileStream.Position = 16;

            byte[] Bytes;
            do
            {
                Bytes = ReadBytes(BufferSize); // Read one block
                Crc32Calculator.CalculateDataBlock(Bytes);
            } while(Bytes.Length == BufferSize);

            return Crc32Calculator.GetCRC32Value();
        }


        /// <summary>
        /// Read the whole content of the current file as text
        /// </summary>
        /// <returns>False for failure, true for all OK</returns>
        public override bool ReadWholeStr(out string f_Data)
        {
            f_Data = null;
            // A start of 0 means OpenFile has not found a block.
            if (m_CurrentFileStart == 0)
                return ExitFnctBool(eFileRetVal.FileNotOpen);

            if (m_CurrentFileLength == 0)
                return ExitFnctBool(eFileRetVal.NoData);

            try
            {
                Encoding Uni = Encoding.UTF8;

                s_FileStream.Position = m_CurrentFileStart;
                int Count = m_CurrentFileLength;
                byte[] Bytes = ReadBytes(Count);
                // Block bytes are decoded as UTF-8 after unmasking.
                f_Data = Uni.GetString(Bytes);

                if (f_Data == null)
                    return ExitFnctBool(eFileRetVal.NoData);

                m_ErrCode = eFileRetVal.AllOk;
                return true;
            }
            catch { return false; }
        }


        /// <summary>
        /// Reads up to the given count from the current position, fewer at the end of the stream,
        /// and unmasks the bytes unless s_FileVersion is 0.
        /// </summary>
        protected static byte[] ReadBytes(int f_BytesToRead)
        {
            byte[] buff = s_BinaryFile.ReadBytes(f_BytesToRead);
            switch (s_FileVersion)
            {
                case 0: break;
                default:
                    for (int I=0; I<buff.Length; I++)
                        buff[I] ^= c_ConstXor;
                    break;
            }
            return buff;
        }

    }
}
