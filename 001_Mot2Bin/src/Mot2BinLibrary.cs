using System;

namespace Mot2Bin
{
    /// <summary>
    /// Facade over MotFile; every call forwards to the instance made by the last Analyze, so reads
    /// before any Analyze see an empty default instance.
    /// </summary>
    public class Mot2BinLibrary
    {
        private MotFile motFile = new MotFile();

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
            // A fresh MotFile per analysis drops the buffer, data bounds and read position of any
            // earlier file.
            motFile = new MotFile();
            motFile.Analyze(path, top, bottom);
        }

        /// <summary>
        /// 取得したデータをバイナリー形式で読み出す
        /// </summary>
        /// <param name="size">読み出すサイズ</param>
        public byte[] Read(int size)
        {
            return motFile.Read(size);
        }

        /// <summary>
        /// 読み出し位置を頭出しする
        /// </summary>
        public void ReadRewind()
        {
            motFile.ReadRewind();
        }

        /// <summary>
        /// 読み出し位置が終端がどうか
        /// </summary>
        /// <returns>終端なら true</returns>
        public bool EndOfData()
        {
            return motFile.EndOfData();
        }

        /// <summary>
        /// 取得したデータの先頭アドレスを返却する
        /// </summary>
        /// <returns>指定範囲内で最も上位アドレス</returns>
        public UInt64 GetDataTopAddress()
        {
            return motFile.GetDataTopAddress();
        }

        /// <summary>
        /// 取得したデータのサイズを返却する
        /// </summary>
        /// <returns>データサイズ。先頭から最終までのアドレス差です。</returns>
        /// <remarks>
        /// データサイズは実際に含まれるデータ数とは異なる場合があります(指定範囲内の先頭アドレスか終端アドレスが抜けている場合)。
        /// </remarks>
        public UInt64 GetDataLength()
        {
            return motFile.GetDataLength();
        }

        /// <summary>
        /// user_app先頭アドレスに置かれるデータの使用範囲を求める
        /// </summary>
        /// <param name="path">対象ファイルのパス名</param>
        /// <param name="top">解析するエリアの先頭アドレス</param>
        /// <param name="bottom">解析するエリアの最終アドレス</param>
        public UInt64 GetBottomAddrInUserApp(string path, UInt64 top, UInt64 bottom)
        {
            // Uses its own file pass and does not touch the image built by Analyze.
            return motFile.GetBottomAddrInUserApp(path, top, bottom);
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
            // Same reset as the three-argument overload; only the record filtering differs.
            motFile = new MotFile();
            motFile.Analyze(path, top, bottom, isBreak);
        }

        /// <summary>
        /// 取得したデータのサイズを返却する
        /// </summary>
        /// <returns>データサイズ。先頭から最終までのアドレス差です。</returns>
        /// <remarks>
        /// データサイズは実際に含まれるデータ数とは異なる場合があります(指定範囲内の先頭アドレスか終端アドレスが抜けている場合)。
        /// </remarks>
        public UInt64 GetDataLength(bool isHosei)
        {
            // With isHosei true the length is padded up to the next multiple of 256.
            return motFile.GetDataLength(isHosei);
        }
    }
}
