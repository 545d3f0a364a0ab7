/*
 * Parses a Motorola S-record text file into an in-memory image of a caller-given address window,
 * then serves that image as sequential binary reads. Analyze allocates a buffer for the window,
 * widened to an even start and an odd end, and fills it with 0xff. It then passes each S1, S2 or
 * S3 line to DecodeDataRecord, which checks the length and checksum, copies the bytes at their
 * address offset and widens DataTop and DataBottom to cover them. Analyze must run before Read,
 * ReadRewind, EndOfData or the length getters, which use the buffer, the data bounds and the read
 * cursor it sets. GetBottomAddrInUserApp rescans a file by itself and uses none of that state.
 */
using System;
using System.IO;

namespace Mot2Bin
{
    /// <summary>
    /// Holds one parsed image at a time; each Analyze call replaces the buffer and resets the data
    /// bounds and the read cursor.
    /// </summary>
    public class MotFile
    {
        /// <summary>
        /// 解析した結果は、この変数に格納されます : メモリイメージ
        /// </summary>
        private byte[] MemoryBuffer;

        /// <summary>
        /// MemoryBuffer の先頭アドレス
        /// </summary>
        private UInt64 MemoryTop;

        /// <summary>
        /// MemoryBuffer の終端アドレス
        /// </summary>
        private UInt64 MemoryBottom;

        /// <summary>
        /// 解析した結果、データの先頭となるアドレス
        /// </summary>
        private UInt64 DataTop;

        /// <summary>
        /// 解析した結果、データの終端となるアドレス
        /// </summary>
        private UInt64 DataBottom;


        //
        // 読み出し時に必要となるメンバ
        //

        /// <summary>
        /// 次の Read メソッド実行時に読み出すデータの位置
        /// </summary>
        private UInt64 ReadPos;

        /// <summary>
        /// これ以上データが存在しない位置
        /// </summary>
        private UInt64 BlockEnd;


        /// <summary>
        /// Motorola フォーマットの mot ファイルを解析する
        /// </summary>
        /// <param name="path">対象ファイルのパス名</param>
        /// <param name="top">解析するエリアの先頭アドレス</param>
        /// <param name="bottom">解析するエリアの最終アドレス</param>
        /// <exception cref="System.Exception">Thrown when invalid mot file</exception> 
        /// <exception cref="System.IO.FileNotFoundException">Thrown when file does not exist</exception> 
        /// <exception cref="System.IO.IOException">Thrown when open failed</exception> 
        /// <exception cref="System.ArgumentException">Thrown when value of top and bottom is invalid</exception> 
        public void Analyze(string path, UInt64 top, UInt64 bottom)
        {
            // Rejecting top greater than bottom first keeps the unsigned difference from wrapping;
            // the window may span at most 0x100000000 bytes.
            if ((top > bottom) || (bottom - top > 0xffffffff))
            {
                throw new System.ArgumentException("value must be top <= bottom");
            }

            // Widens the window to an even start and an odd end so the buffer holds whole byte
            // pairs; the mask also keeps only the low 32 bits, the width record addresses are
            // parsed at. Example: top 0x1001 and bottom 0x1FFE give 0x1000 and 0x1FFF, a
            // 0x1000-byte buffer.
            MemoryTop = top & 0xfffffffe;
            MemoryBottom = bottom | 0x00000001;

            // メモリバッファ確保
            UInt64 size = MemoryBottom - MemoryTop + 1;
            MemoryBuffer = new byte[size];

            // データ検出用変数初期化
            DataTop = MemoryBottom;
            // The bounds start inverted so the first stored record's comparisons set both. If
            // nothing is stored they stay inverted, which puts ReadPos at or past BlockEnd, so
            // Read returns only 0xff padding.
            DataBottom = MemoryTop;

            // bin 格納エリア初期化
            for (int j = 0; j < MemoryBuffer.Length; j++)
            {
                // 0xff marks every address no record wrote; Read returns these bytes for gaps
                // between records.
                MemoryBuffer[j] = 0xff;
            }

            // ファイル解析ループ
            using (StreamReader sr = new StreamReader(path))
            {
                string line;
                while ((line = sr.ReadLine()) != null)
                {
                    // Lines of six characters or fewer, such as blank lines, are skipped without
                    // any check.
                    if (line.Length > 6)
                    {
                        // デコード処理
                        try
                        {
                            // 先頭二文字をアドレス長データとして取り出す
                            String addr_len_str = line.Substring(0, 2);

                            // データ長とアドレスの長さを取り出す
                            switch (addr_len_str)
                            {
                                // Only data records are stored; the argument is the address width
                                // in bytes. Other record types, such as header, count or
                                // termination records, fall to default and are ignored.
                                case "S1":
                                    DecodeDataRecord(line, 2);
                                    break;
                                case "S2":
                                    DecodeDataRecord(line, 3);
                                    break;
                                case "S3":
                                    DecodeDataRecord(line, 4);
                                    break;
                                default:
                                    break;
                            }
                        }
                        catch
                        {
                            // Any failure while decoding (bad hex, a short line, a length or
                            // checksum mismatch, a record outside the window) becomes one generic
                            // exception, and the original is dropped. In this overload a single
                            // data record outside the window therefore rejects the whole file.
                            throw new Exception("Invalid mot file");
                        }
                    }
                }
            }

            // 読み出し用変数初期化
            ReadPos = DataTop - MemoryTop;
            // ReadPos and BlockEnd are buffer offsets, and BlockEnd is exclusive. Example:
            // MemoryTop 0x0F00, DataTop 0x1000 and DataBottom 0x10FF give ReadPos 0x100 and
            // BlockEnd 0x200.
            BlockEnd = DataBottom - MemoryTop + 1;
        }

        /// <summary>
        /// データレコードを取込む
        /// </summary>
        /// <param name="line">一行文字列</param>
        private void DecodeDataRecord(string line, int addrsize)
        {
            // データ長取り出し
            int len = Convert.ToInt32(line.Substring(2, 2), 16);
            // The count byte covers the address, data and checksum bytes, so a valid line is "Sn",
            // two count digits and 2*count digits, giving 4 + 2*len = (len+2)*2 characters.
            // Example: count 0x13 needs 42 characters; trailing spaces fail this test.
            if ((len + 2) * 2 != line.Length)
            {
                throw (new Exception());
            }

            // チェックサム算出用
            Byte chksum = (Byte)len;

            // 格納アドレス取り出し
            UInt64 addr;
            // chksum already holds the count byte, where the S-record sum begins; this subtraction
            // leaves len as the number of data bytes. Example: S1 with count 0x13 gives 0x13 - 3 =
            // 16.
            len -= addrsize + 1;
            // Parsed as 32 bits, so the high bytes of S1 and S2 addresses are zero. The following
            // byte cast keeps the low 8 bits of the shifted sum, which equals the sum of the four
            // address bytes modulo 256.
            addr = Convert.ToUInt32(line.Substring(4, addrsize * 2), 16);
            
            // バイト単位に直して加算
            chksum += (Byte)((addr >> 24) + (addr >> 16) + (addr >> 8) + addr);

            // 解析用データバッファの外ならアウト
            if ((addr < MemoryTop) || (addr > MemoryBottom) || (len >(int)( MemoryBottom - addr + 1)))
            {
                // A record must lie wholly inside the aligned window; the bound on len also keeps
                // the copy loop inside MemoryBuffer.
                throw new Exception();
            }

            // 見つけました！
            if (DataTop > addr)
            {
                // DataTop tracks the lowest record start, rounded down to even. Example: a record
                // at 0x1003 makes it 0x1002.
                DataTop = addr;
                DataTop &= 0xfffffffe;
            }
            if (DataBottom < addr + (UInt32)len - 1)
            {
                // DataBottom tracks the highest last data byte, rounded up to odd. Example: 5
                // bytes at 0x1000 end at 0x1004, which becomes 0x1005.
                DataBottom = addr + (UInt32)len - 1;
                DataBottom |= 0x00000001;
            }
            // From here addr is an index into MemoryBuffer, not an address.
            addr -= MemoryTop;

            // データを写す
            String data = line.Substring((addrsize + 2) * 2);
            // i outlives the loop because i*2 then points at the checksum digits that follow the
            // data.
            int i;
            for (i = 0; i < len; i++)
            {
                // A later record overwrites an earlier one at the same address; each stored byte
                // also joins the checksum.
                MemoryBuffer[addr] = Convert.ToByte(data.Substring(i * 2, 2), 16);
                chksum += MemoryBuffer[addr];
                addr++;
            }

            // チェックサムを取り出し
            chksum += Convert.ToByte(data.Substring(i * 2, 2), 16);
            // An S-record checksum is the ones' complement of the sum of the count, address and
            // data bytes, so adding it must give 0xff modulo 256. The data is already in
            // MemoryBuffer when this test fails.
            if (chksum != 0xff)
            {
                throw (new Exception());
            }
        }

        /// <summary>
        /// 取得したデータをバイナリー形式で読み出す
        /// </summary>
        /// <param name="size">読み出すサイズ</param>
        public byte[] Read(int size)
        {
            int pos;
            // Returns exactly size bytes: it copies from the cursor up to BlockEnd, then fills the
            // rest with 0xff. Example: BlockEnd 0x200, ReadPos 0x1F0 and Read(0x20) give 0x10 data
            // bytes, then 0x10 bytes of 0xff, leaving ReadPos at 0x200.
            byte[] buffer = new byte[size];

            pos = 0;
            for (; size != 0; size--)
            {
                // ReadPos persists between calls, so successive Reads walk through the data in
                // order.
                if (ReadPos < BlockEnd)
                {
                    buffer[pos] = MemoryBuffer[ReadPos];
                    ReadPos++;
                    pos++;
                }
                else
                {
                    // Padding does not move ReadPos; break then leaves the outer loop, whose count
                    // is already spent.
                    for (; size != 0; size--)
                    {
                        buffer[pos] = 0xff;
                        pos++;
                    }
                    break;
                }
            }
            return (buffer);
        }

        /// <summary>
        /// 読み出し位置を頭出しする
        /// </summary>
        public void ReadRewind()
        {
            // Returns the cursor to the first data byte; BlockEnd stays as Analyze set it.
            ReadPos = DataTop - MemoryTop;
        }

        /// <summary>
        /// 読み出し位置が終端がどうか
        /// </summary>
        /// <returns>終端なら true</returns>
        public bool EndOfData()
        {
            // Equivalent to ReadPos >= BlockEnd, since BlockEnd is DataBottom - MemoryTop + 1.
            return (ReadPos > DataBottom - MemoryTop);
        }

        /// <summary>
        /// 取得したデータの先頭アドレスを返却する
        /// </summary>
        public UInt64 GetDataTopAddress()
        {
            return (DataTop);
        }

        /// <summary>
        /// 取得したデータのサイズを返却する
        /// </summary>
        public UInt64 GetDataLength()
        {
            // End minus start, both inclusive, so one less than the byte span. Example: DataTop
            // 0x1000 and DataBottom 0x10FF return 0xFF.
            return (DataBottom - DataTop);
        }

        /// <summary>
        /// user_app先頭アドレスに置かれるデータの使用範囲を求める
        /// </summary>
        /// <param name="path">対象ファイルのパス名</param>
        /// <param name="top">解析するエリアの先頭アドレス</param>
        /// <param name="bottom">解析するエリアの最終アドレス</param>
        public UInt64 GetBottomAddrInUserApp(string path, UInt64 top, UInt64 bottom)
        {
            // Returns one past the last data byte of the last record in the first unbroken run, in
            // file order, of data records whose start address lies in [top, bottom], or 0 if none
            // does. Only start addresses are tested, so a record may extend past bottom; records
            // are neither checked nor stored.
            UInt64 bottomAddr = 0;
            // ファイル解析ループ
            using (StreamReader sr = new StreamReader(path))
            {
                string line;
                string addr_len_str;
                Int32 skip_len = 0;
                UInt64 addr;
                bool readingFlag = false;
                while ((line = sr.ReadLine()) != null)
                {
                    if (line.Length > 6)
                    {
                        // デコード処理
                        try
                        {
                            // The reset makes non-data records leave skip_len at 0, so the test
                            // below passes them over.
                            skip_len = 0;
                            // 先頭二文字をアドレス長データとして取り出す
                            addr_len_str = line.Substring(0, 2);

                            // データ長とアドレスの長さを取り出す
                            switch (addr_len_str)
                            {
                                case "S1":
                                    skip_len = 2;
                                    break;
                                case "S2":
                                    skip_len = 3;
                                    break;
                                case "S3":
                                    skip_len = 4;
                                    break;
                                default:
                                    break;
                            }

                            if (skip_len != 0)
                            {
                                // 格納アドレス取り出し
                                addr = Convert.ToUInt32(line.Substring(4, skip_len * 2), 16);

                                // user_app 中にあるデータであったかどうか
                                if ((top <= addr) && (addr <= bottom))
                                {
                                    // user_app データ開始までの調整
                                    if (readingFlag == false)
                                    {
                                        readingFlag = true;
                                    }
                                    // The end of the latest in-range record, one past its last
                                    // data byte: its count less the address and checksum bytes.
                                    bottomAddr = addr + (UInt64)(Convert.ToInt32(line.Substring(2, 2), 16) - skip_len - 1);
                                }
                                else
                                {
                                    // The first out-of-window data record after the run has begun
                                    // ends the scan, so later in-window records are ignored.
                                    if (readingFlag == true)
                                    {
                                        break;
                                    }
                                }
                            }
                        }
                        catch
                        {
                            throw new Exception("Invalid mot file");
                        }
                    }
                }
            }
            return bottomAddr;
        }

        /// <summary>
        /// Motorola フォーマットの mot ファイルを解析する
        /// </summary>
        /// <param name="path">対象ファイルのパス名</param>
        /// <param name="top">解析するエリアの先頭アドレス</param>
        /// <param name="bottom">解析するエリアの最終アドレス</param>
        /// <param name="isBreak">アドレスが滑らかか離散的か</param>
        /// <exception cref="System.Exception">Thrown when invalid mot file</exception> 
        /// <exception cref="System.IO.FileNotFoundException">Thrown when file does not exist</exception> 
        /// <exception cref="System.IO.IOException">Thrown when open failed</exception> 
        /// <exception cref="System.ArgumentException">Thrown when value of top and bottom is invalid</exception> 
        public void Analyze(string path, UInt64 top, UInt64 bottom, bool isBreak)
        {
            // The window setup matches the three-argument Analyze; only the record loop below
            // differs.
            if ((top > bottom) || (bottom - top > 0xffffffff))
            {
                throw new System.ArgumentException("value must be top <= bottom");
            }

            MemoryTop = top & 0xfffffffe;
            MemoryBottom = bottom | 0x00000001;

            // メモリバッファ確保
            UInt64 size = MemoryBottom - MemoryTop + 1;
            MemoryBuffer = new byte[size];

            // データ検出用変数初期化
            DataTop = MemoryBottom;
            DataBottom = MemoryTop;

            // bin 格納エリア初期化
            for (int j = 0; j < MemoryBuffer.Length; j++)
            {
                MemoryBuffer[j] = 0xff;
            }

            UInt64 addr = 0;
            // ファイル解析ループ
            using (StreamReader sr = new StreamReader(path))
            {
                string line;
                string addr_len_str;
                Int32 skip_len;
                bool stopLoop = false;
                // startDecode turns true at the first data record whose start lies in [top,
                // bottom]; until then out-of-window records are skipped instead of rejecting the
                // file.
                bool startDecode = false;

                while ((line = sr.ReadLine()) != null)
                {
                    if (line.Length > 6)
                    {
                        // デコード処理
                        try
                        {
                            skip_len = 0;

                            // 先頭二文字をアドレス長データとして取り出す
                            addr_len_str = line.Substring(0, 2);

                            // データ長とアドレスの長さを取り出す
                            switch (addr_len_str)
                            {
                                case "S1":
                                    skip_len = 2;
                                    // The address is read before decoding to choose whether to
                                    // decode. This test uses the unaligned top and bottom, while
                                    // DecodeDataRecord still rejects a record that runs past the
                                    // aligned end.
                                    addr = Convert.ToUInt32(line.Substring(4,skip_len*2),16);
                                    if((addr >= top)&&(addr <= bottom))
                                    {
                                        if (!startDecode)
                                        {
                                            startDecode = true;
                                        }
                                        DecodeDataRecord(line, skip_len);
                                    }
                                    else if (startDecode)
                                    {
                                        // A break here would only leave the switch, so a flag
                                        // carries the stop out to the while loop.
                                        stopLoop = true;
                                    }
                                    break;
                                case "S2":
                                    skip_len = 3;
                                    addr = Convert.ToUInt32(line.Substring(4, skip_len * 2), 16);
                                    if ((addr >= top) && (addr <= bottom))
                                    {
                                        if (!startDecode)
                                        {
                                            startDecode = true;
                                        }
                                        DecodeDataRecord(line, skip_len);
                                    }
                                    else if (startDecode)
                                    {
                                        stopLoop = true;
                                    }
                                    break;
                                case "S3":
                                    skip_len = 4;
                                    addr = Convert.ToUInt32(line.Substring(4, skip_len * 2), 16);
                                    if ((addr >= top) && (addr <= bottom))
                                    {
                                        if (!startDecode)
                                        {
                                            startDecode = true;
                                        }
                                        DecodeDataRecord(line, skip_len);
                                    }
                                    else if (startDecode)
                                    {
                                        stopLoop = true;
                                    }
                                    break;
                                    
                                default:
                                    break;
                            }
                        }
                        catch
                        {
                            throw new Exception("Invalid mot file");
                        }
                        // No record after the first in-window run is decoded, whether or not it
                        // lies in the window.
                        if (stopLoop)
                        {
                            break; 
                        }
                    }
                }
            }
            // 読み出し用変数初期化
            ReadPos = DataTop - MemoryTop;
            BlockEnd = DataBottom - MemoryTop + 1;
        }

        /// <summary>
        /// 取得したデータのサイズを返却する
        /// </summary>
        public UInt64 GetDataLength(bool isHosei)
        {
            if (isHosei)
            {
                // Rounds up to the next multiple of 256 strictly above the difference. With data
                // stored, DataTop is even and DataBottom is odd, so the difference is odd; the
                // result is then the byte span rounded up to 256. Example: 0x1000 to 0x1105 gives
                // 0x105 + 0xFB = 0x200.
                return (DataBottom - DataTop) + (256 - ((DataBottom - DataTop) % 256));
            }
            else
            {
                // Same result as GetDataLength().
                return (DataBottom - DataTop);
            }
        }

    }
}
